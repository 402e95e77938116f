/*
 * Splits a mesh's vertices into two groups: those on a naked edge, meaning an edge with only one
 * adjoining face, and all the others. For each group it outputs the vertex indexes and the
 * matching positions. SolveInstance walks the vertices once and fills four lists in step, so each
 * index output lines up one for one with its point output.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;

using Rhino.Geometry;

namespace GhKangaroo
{
    public class NakedVertices : GH_Component
    {
        public NakedVertices()
            : base("NakedVertices", "NV",
            "Sorts the vertices of a mesh into 2 lists according to whether or not they are surrounded by faces",
            "Kangaroo", "Mesh")
        {
        }
        public override GH_Exposure Exposure
        {
            get { return GH_Exposure.tertiary; }
        }
        public override Guid ComponentGuid
        {
            // Grasshopper finds this component in saved definitions by this fixed id, so changing
            // it breaks existing files that use it.
            get { return  new Guid("f792e9d1-1f8d-4f79-a4a2-91b9474858be"); }
        }
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {

            pManager.Register_MeshParam("Mesh", "M", "Mesh", GH_ParamAccess.item);
            pManager[0].Optional = false;
        }

        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.Register_IntegerParam("ClothedIndex", "ClothedI","Indexes of vertices surrounded by faces");
            pManager.Register_IntegerParam("NakedIndex", "NakedI","Indexes of vertices not surrounded by faces");
            pManager.AddPointParameter("ClothedPts", "ClothedPts","Point locations of vertices surrounded by faces", GH_ParamAccess.item);
            pManager.AddPointParameter("NakedPts", "NakedPts","Point locations of vertices not surrounded by faces", GH_ParamAccess.item);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            Mesh M = null;
            DA.GetData(0, ref M);
            // Holds one flag per vertex, in vertex order, set where the vertex lies on a naked
            // edge; the loop below indexes it with the vertex index.
            bool[] NakedEdges = M.GetNakedEdgePointStatus();
            List<int> NakedI=new List<int>();
            List<int> ClothedI=new List<int>();

            List<Point3d> NakedPts = new List<Point3d>();
            List<Point3d> ClothedPts = new List<Point3d>();
 

            // Each vertex lands in exactly one pair of lists. For example, a 2 by 2 grid of quads
            // has 9 vertices: the 8 on the border go to the naked lists and the middle one to the
            // clothed lists.
            for (int i = 0; i < (M.Vertices.Count); i++)
            {
                if (NakedEdges[i])
                {
                    NakedI.Add(i);
                    NakedPts.Add(M.Vertices[i]);
                }
                else
                {
                    ClothedI.Add(i);
                    ClothedPts.Add(M.Vertices[i]);
                }

            }


            // Slots follow registration order: 0 and 1 are the index lists and 2 and 3 the point
            // lists, with clothed before naked in each pair.
            DA.SetDataList(0, ClothedI);
            DA.SetDataList(1, NakedI);
            DA.SetDataList(2,ClothedPts);
            DA.SetDataList(3, NakedPts);

        }
        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Properties.Resources.naked;
            }
        }
    }
}
