/*
 * Looks up one mesh vertex by index and outputs its position, the positions of the vertices
 * sharing an edge with it, and its stored normal. The neighbour search runs on the mesh topology,
 * where coincident vertices are merged into one. SolveInstance therefore maps the index into
 * topology space and collects the connected topology vertices. It then maps each one back to a
 * single mesh vertex before reading its position.
 */
using System;
using System.Collections.Generic;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;

using Rhino.Geometry;

namespace GhKangaroo
{
    public class VertexNeighbours : GH_Component
    {
        public VertexNeighbours()
            : base("VertexNeighbours", "VN",
            "Returns the positions of the vertices connected the given vertex by an edge",
            "Kangaroo", "Mesh")
        {
        }
        public override GH_Exposure Exposure
        {
            get { return GH_Exposure.tertiary; }
        }
        public override Guid ComponentGuid
        {
            get { return  new Guid("CAEA5C55-F628-4378-8297-32C304E0A2EE"); }
        }
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {

            pManager.Register_MeshParam("Mesh", "M", "Mesh", GH_ParamAccess.item);
            pManager[0].Optional = false;
            pManager.Register_IntegerParam("Vertex number", "V", "The integer of the central vertex to get neighbours for", GH_ParamAccess.item);
            pManager[1].Optional = false;
        }

        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.Register_PointParam("Vertex", "C", "The position of the central vertex");
            pManager.Register_PointParam("Neighbours", "N", "Positions of neighbouring vertices");
            pManager.Register_VectorParam("Normal", "V","The mesh normal at the central vertex");
        }
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            int CentralNo=new int();
            DA.GetData(1, ref CentralNo);
            Mesh M = null;
            DA.GetData(0, ref M);

            int[] NeighbourTops = new int[0];
            // TopologyVertexIndex turns the mesh vertex index into its topology vertex, and
            // passing true asks for the connected vertices sorted around it.
            NeighbourTops=M.TopologyVertices.ConnectedTopologyVertices(M.TopologyVertices.TopologyVertexIndex(CentralNo), true);

            int[] NeighbourInds = new int[NeighbourTops.Length];
            for (int i = 0; i < NeighbourTops.Length; i++)
                NeighbourInds[i] = M.TopologyVertices.MeshVertexIndices(NeighbourTops[i])[0];



            List<Point3d> Neighbours=new List<Point3d>();

            // Neighbours keep the order returned above, and any whose chosen mesh index equals the
            // input index is skipped.
            for (int i = 0; i < NeighbourInds.Length; i++)
                if (NeighbourInds[i] != CentralNo)
                    Neighbours.Add(M.Vertices[NeighbourInds[i]]);


            // Reads the normal already stored on the mesh at the input index rather than computing
            // one.
            Vector3d Normal = M.Normals[CentralNo];
            DA.SetData(0, M.Vertices[CentralNo]);
            DA.SetDataList(1, Neighbours);
            DA.SetData(2, Normal);


        }
        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Properties.Resources.neighbours;
            }
        }
    }
}
