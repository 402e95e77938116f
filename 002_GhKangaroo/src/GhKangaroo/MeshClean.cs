/*
 * Merges every mesh on the input list into one mesh, then tidies it: vertices at identical
 * positions are combined, vertices no face refers to are removed, all edges are welded, face
 * orientations are made consistent, and normals are recomputed before the single result is output.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Grasshopper.Kernel;
using Rhino.Geometry;
using Grasshopper;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Types;
using Kangaroo;
using System.Drawing;

namespace GhKangaroo
{
    public class MeshClean : GH_Component
    {

        
        public MeshClean()
            : base("Combine&Clean", "Clean", "Combine and Clean a list of meshes, removing unused and duplicate vertices", "Kangaroo", "Mesh")
        {
        }



        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {

            pManager.AddMeshParameter("Meshes", "M", "Meshes to combine", GH_ParamAccess.list);
        }


        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {


            pManager.Register_MeshParam("Mesh", "M", "Cleaned and combined mesh", GH_ParamAccess.item);
        }



        protected override void SolveInstance(IGH_DataAccess DA)
        {
            List<Mesh> ms = new List<Mesh>();
            DA.GetDataList(0, ms);

            Mesh m = new Mesh();
            for (int i = 0; i < ms.Count; i++)
            {
                // Appending offsets each later mesh's vertex indices past the earlier ones, so
                // vertices that coincide across inputs stay duplicated until the combine step
                // below.
                m.Append(ms[i]);
            }

            // With both flags true, position alone decides whether two vertices are the same;
            // normals and other per-vertex data are ignored.
            m.Vertices.CombineIdentical(true, true);
            m.Vertices.CullUnused();
            // An angle tolerance of pi welds every edge, so shared vertices are not split at
            // creases.
            m.Weld(Math.PI);
            m.UnifyNormals();
            // Normals are recomputed after UnifyNormals because flipped faces would leave any
            // earlier normals pointing the wrong way.
            m.FaceNormals.ComputeFaceNormals();
            m.Normals.ComputeNormals();

            DA.SetData(0, m);
        }
        protected override Bitmap Icon
        {
            get { return GhKangaroo.Properties.Resources.broom; }
        }
        public override Guid ComponentGuid
        {
            get { return new Guid("{3ec0b1a3-d39a-4a47-abe2-96f68d5053c8}"); }
        }
    }
}
