/*
 * Cleans the input mesh, copies its vertices and faces into a new mesh, then walks from face 0
 * across adjacent faces. Two flag arrays track which faces have been reached and which have had
 * their neighbours visited. When a newly reached neighbour shares exactly one corner index at the
 * same position as the current face, its corner order is turned by one place. The turned copy is
 * the output.
 */
using System;
using Grasshopper.Kernel;
using Rhino.Geometry;
using KangarooSolver;

namespace GhKangaroo
{
    public class MeshDirections : GH_Component
    {

        public MeshDirections() : base("MeshDirection", "MD", "Sort the face directions of a mesh", "Kangaroo", "Mesh") { }

        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddMeshParameter("Mesh", "M", "Mesh to sort", GH_ParamAccess.item);
        }
        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.Register_MeshParam("SortedMesh", "M", "Mesh with face directions sorted");
        }
        protected override System.Drawing.Bitmap Icon
        {
            get { return GhKangaroo.Properties.Resources.direction; }
        }
        public override Guid ComponentGuid
        {
            get { return new Guid("{fa80020f-b1ff-46e1-9902-6df6dc1cf20a}"); }
        }
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            Mesh meshRh = null;
            if (!DA.GetData(0, ref meshRh))
            {
                return;
            }
            // Merging identical vertices and welding with an angle of π lets faces that touched
            // only through duplicate vertices share indices, so AdjacentFaces can see them as
            // neighbours.
            meshRh.UnifyNormals();
            meshRh.Vertices.CombineIdentical(true, true);
            meshRh.Weld(Math.PI);

            // Vertex and face indices match meshRh, so adjacency found on meshRh applies to the
            // copy.
            Mesh meshRhSorted = new Mesh();
            meshRhSorted.Vertices.AddVertices(meshRh.Vertices);

            // flags marks faces the walk has reached; flags2 marks reached faces whose neighbours
            // have already been visited.
            bool[] flags = new bool[meshRh.Faces.Count];
            bool[] flags2 = new bool[meshRh.Faces.Count];

            meshRhSorted.Faces.AddFaces(meshRh.Faces);
            // The walk starts from face 0, and that face's orientation becomes the reference; a mesh
            // with no faces is returned as it is.
            if (flags.Length > 0)
            {
                flags[0] = true;
            }

            // ii counts reached faces, with face 0 already counted, and ends the walk once every
            // face is reached. jj caps the walk at one pass per face, so faces not connected to
            // face 0 are never reached and keep their corner order.
            for (int ii = 1, jj = 0; ii < meshRh.Faces.Count && jj < meshRh.Faces.Count; jj++)
            {
                // The lowest-index face that is reached but not yet expanded is picked. If none
                // remains, the default 0 is used, which adds nothing because all of its neighbours
                // are already reached.
                int currentFace = 0;
                for (int it = 0; it < meshRh.Faces.Count; it++)
                {
                    if (flags[it])
                    {
                        if (!flags2[it])
                        {
                            currentFace = it;
                            break;
                        }
                    }
                }
                for (int i = 0; i < meshRh.Faces.AdjacentFaces(currentFace).Length; i++)
                {
                    int getFace = meshRh.Faces.AdjacentFaces(currentFace)[i];
                    if (!flags[getFace])
                    {
                        // Corners are compared by position, not as sets. Example: current face
                        // (0,1,2,3) and neighbour (7,8,2,9) match only at C, so the neighbour
                        // becomes (8,2,9,7). Neighbour (4,1,2,5) matches at B and C and is left as
                        // it is.
                        var nmatch = 0;
                        if (meshRhSorted.Faces[getFace].A == meshRhSorted.Faces[currentFace].A)
                        {
                            nmatch++;
                        }
                        if (meshRhSorted.Faces[getFace].B == meshRhSorted.Faces[currentFace].B)
                        {
                            nmatch++;
                        }
                        if (meshRhSorted.Faces[getFace].C == meshRhSorted.Faces[currentFace].C)
                        {
                            nmatch++;
                        }
                        if (meshRhSorted.Faces[getFace].D == meshRhSorted.Faces[currentFace].D)
                        {
                            nmatch++;
                        }

                        // When exactly one corner matches, the neighbour is turned by one
                        // position. It is rebuilt from meshRh's unrotated face; a triangle turns
                        // as (B, C, A, A), so it stays a triangle.
                        if (nmatch == 1)
                        {
                            meshRhSorted.Faces.SetFace(getFace, meshRh.Faces[getFace].B, meshRh.Faces[getFace].C, meshRh.Faces[getFace].IsTriangle ? meshRh.Faces[getFace].A : meshRh.Faces[getFace].D, meshRh.Faces[getFace].A);
                        }
                        // The neighbour is marked as reached whether or not it was turned. Each
                        // face is therefore checked only once, against the first expanded face
                        // that reaches it.
                        flags[getFace] = true;
                        ii += 1;
                    }
                }
                flags2[currentFace] = true;
            }
            DA.SetData(0, meshRhSorted);
        }
    }
}
