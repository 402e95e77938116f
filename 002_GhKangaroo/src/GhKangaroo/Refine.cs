/*
 * Subdivides a mesh L times, each pass splitting every quad into four quads and every triangle
 * into four triangles using edge midpoints, plus a centre point for quads. Each face is built as a
 * standalone mesh and appended to a new mesh, and coincident vertices are merged at the end of the
 * pass before it feeds the next one. Face count grows fourfold per pass, so 10 faces at L = 2
 * become 160.
 */
using System;
using System.Windows.Forms;
using System.Drawing;

using System.Linq;

using Rhino.Geometry;

using Grasshopper.Kernel;

namespace GhKangaroo
{
    public class Refine : GH_Component
    {
        public Refine()
            : base("Refine", "Refine",
              "Divide each quad into 4 quads, and each triangle into 4 triangles",
              "Kangaroo", "Mesh")
        {
        }

        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddMeshParameter("Mesh", "M", "Mesh to refine", GH_ParamAccess.item);
            pManager.AddIntegerParameter("Level", "L", "Level of subdivision", GH_ParamAccess.item, 1);
        }

        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.Register_MeshParam("Mesh", "M", "Refined Mesh");
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            Mesh M = null;
            // L defaults to 1, and at L of 0 or less the loop is skipped, so the input mesh only
            // gets unified, recomputed normals.
            int L = 1;

            DA.GetData(0, ref M);
            DA.GetData(1, ref L);


            for (int j = 0; j < L; j++)
            {
                Mesh M2 = new Mesh();

                for (int i = 0; i < M.Faces.Count; i++)
                {
                    Mesh M3 = new Mesh();

                    if (M.Faces[i].IsQuad)
                    {
                        // Local vertex order: 0-3 are corners A, B, C and D, 4-7 are the midpoints
                        // of AB, BC, CD and DA, and 8 is the average of the four corners.
                        M3.Vertices.Add(M.Vertices[M.Faces[i].A]);
                        M3.Vertices.Add(M.Vertices[M.Faces[i].B]);
                        M3.Vertices.Add(M.Vertices[M.Faces[i].C]);
                        M3.Vertices.Add(M.Vertices[M.Faces[i].D]);

                        M3.Vertices.Add(0.5 * ((Point3d)M.Vertices[M.Faces[i].A] + (Point3d)M.Vertices[M.Faces[i].B]));
                        M3.Vertices.Add(0.5 * ((Point3d)M.Vertices[M.Faces[i].B] + (Point3d)M.Vertices[M.Faces[i].C]));
                        M3.Vertices.Add(0.5 * ((Point3d)M.Vertices[M.Faces[i].C] + (Point3d)M.Vertices[M.Faces[i].D]));
                        M3.Vertices.Add(0.5 * ((Point3d)M.Vertices[M.Faces[i].D] + (Point3d)M.Vertices[M.Faces[i].A]));

                        M3.Vertices.Add(0.25 * ((Point3d)M.Vertices[M.Faces[i].A] + (Point3d)M.Vertices[M.Faces[i].B] + (Point3d)M.Vertices[M.Faces[i].C] + (Point3d)M.Vertices[M.Faces[i].D]));

                        // Each child quad joins one corner, its two neighbouring midpoints and the
                        // centre, keeping the parent's winding; for example, (0, 4, 8, 7) is A,
                        // mid AB, centre, mid DA.
                        M3.Faces.AddFace(0, 4, 8, 7);
                        M3.Faces.AddFace(4, 1, 5, 8);
                        M3.Faces.AddFace(8, 5, 2, 6);
                        M3.Faces.AddFace(7, 8, 6, 3);
                        M2.Append(M3);
                    }



                    if (M.Faces[i].IsTriangle)
                    {
                        // Local vertex order: 0-2 are corners A, B and C, and 3-5 are the
                        // midpoints of AB, BC and CA.
                        M3.Vertices.Add(M.Vertices[M.Faces[i].A]);
                        M3.Vertices.Add(M.Vertices[M.Faces[i].B]);
                        M3.Vertices.Add(M.Vertices[M.Faces[i].C]);

                        M3.Vertices.Add(0.5 * ((Point3d)M.Vertices[M.Faces[i].A] + (Point3d)M.Vertices[M.Faces[i].B]));
                        M3.Vertices.Add(0.5 * ((Point3d)M.Vertices[M.Faces[i].B] + (Point3d)M.Vertices[M.Faces[i].C]));
                        M3.Vertices.Add(0.5 * ((Point3d)M.Vertices[M.Faces[i].C] + (Point3d)M.Vertices[M.Faces[i].A]));

                        // Three indices make AddFace store a triangle (C == D).
                        M3.Faces.AddFace(0, 3, 5);
                        // (0,3,5), (3,1,4) and (5,4,2) are the corner triangles, and (3,4,5) is
                        // the middle triangle formed by the three midpoints.
                        M3.Faces.AddFace(3, 1, 4);
                        M3.Faces.AddFace(3, 4, 5);
                        M3.Faces.AddFace(5, 4, 2);

                        M2.Append(M3);

                    }
                }

                M = M2;
                // Every face has its own copies of shared corners and midpoints, so the mesh stays
                // disjoint until coincident vertices are merged. Weld with an angle of pi then
                // joins across every crease, so the next pass and the normals see one connected
                // surface.
                M.Vertices.CombineIdentical(true, true);
                M.Vertices.CullUnused();
                M.Weld(Math.PI);
            }

            M.UnifyNormals();
            M.FaceNormals.ComputeFaceNormals();
            M.Normals.ComputeNormals();

            DA.SetData(0, M);

        
        }

        /// <summary>
        /// Provides an Icon for the component.
        /// </summary>
        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Properties.Resources.refine;
            }
        }

        public override Guid ComponentGuid
        {
            get { return new Guid("{1ec4ad46-0e55-487a-b2de-ed94650420b4}"); }
        }
    }
}
