/*
 * Grasshopper component that rebuilds a mesh with the corner order of each quad face shifted by
 * one position, then stitches the separately built faces back into one connected mesh and
 * recomputes its normals; triangle faces are not carried into the output.
 */
using System;
using System.Linq;
using Grasshopper.Kernel;
using Rhino.Geometry;
using System.Drawing;

namespace GhKangaroo
{
    public class MeshTurn : GH_Component
    {
        public MeshTurn()
            : base("MeshTurn", "Turn", "Rotate the vertex order of each face", "Kangaroo", "Mesh")
        { }

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddMeshParameter("Mesh", "M", "Mesh to turn faces", GH_ParamAccess.item);
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.Register_MeshParam("SortedMesh", "M", "Mesh with faces turned");
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            Mesh M = null;
            DA.GetData<Mesh>(0, ref M);
            if (M != null)
            {

                // Each quad is copied into its own small mesh, so its four corners get local
                // indices 0 to 3 in A, B, C, D order.
                Mesh M1 = M;
                Mesh M2 = new Mesh();
                for (int i = 0; i < M1.Faces.Count; i++)
                {
                    Mesh MSub = new Mesh();
                    MeshFace MF = M1.Faces[i];
                    if (MF.IsQuad)
                    {
                        MSub.Vertices.Add(M1.Vertices[(M1.Faces[i]).A]);
                        MSub.Vertices.Add(M1.Vertices[(M1.Faces[i]).B]);
                        MSub.Vertices.Add(M1.Vertices[(M1.Faces[i]).C]);
                        MSub.Vertices.Add(M1.Vertices[(M1.Faces[i]).D]);
                        // Starting the face at local index 1 turns A,B,C,D into B,C,D,A; for
                        // example a face (7,3,9,4) comes out with corners 3,9,4,7 once vertices
                        // are merged.
                        MSub.Faces.AddFace(1, 2, 3, 0);
                        M2.Append(MSub);
                    }
                }
                M1 = M2;
                // The appended faces share no vertices yet, so coincident copies are merged here
                // to reconnect neighbouring faces before unused vertices are dropped.
                M1.Vertices.CombineIdentical(true,true);
                M1.Vertices.CullUnused();
                // A weld angle of pi covers every possible angle between faces, so all edges are
                // welded.
                M1.Weld(Math.PI);
                M1.UnifyNormals();
                M1.FaceNormals.ComputeFaceNormals();
                M1.Normals.ComputeNormals();
                DA.SetData(0, M1);
            }
        }

        protected override Bitmap Icon
        {
            get
            {
                return GhKangaroo.Properties.Resources.meshturn;
            }
        }

        public override Guid ComponentGuid
        {
            get { return new Guid("{e3fba164-d4b1-4726-a83e-d56c11b960b3}"); }
        }
    }
}
