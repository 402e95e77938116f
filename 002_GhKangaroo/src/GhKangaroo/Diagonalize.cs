/*
 * Builds a new mesh in which every edge of the input mesh becomes one face, so edges turn into
 * diagonals of the result. SolveInstance first merges and welds the input so its topology edges
 * and connected faces can be read. It then walks the edges in order. For each edge it appends the
 * edge endpoints and the centroid of each adjacent face, then joins them into a triangle on the
 * boundary or a quad in the interior. Duplicated points are merged at the end and the mesh goes to
 * the output.
 */
using System;
using Grasshopper.Kernel;
using Rhino.Geometry;
using PlanktonGh;
using ku = KangarooLib;
using Plankton;


namespace GhKangaroo
{
    public class Diagonalize : GH_Component
    {
        public Diagonalize()
            : base("Diagonalize", "Diag", "Replace each edge with a new face", "Kangaroo", "Mesh")
        {
        }

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddMeshParameter("Mesh", "M", "Mesh to diagonalize", GH_ParamAccess.item);
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.Register_MeshParam("SortedMesh", "M", "Diagonal mesh");
        }

        /// <summary>
        /// Reads the mesh input and stops without output when it is null. The welding steps below
        /// change the mesh that was read before any topology is queried.
        /// </summary>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            Mesh M = null;
            DA.GetData(0, ref M);
            if (M == null) return;

            // Hack checks for topoedges method below
            M.UnifyNormals();
            // Merging coincident vertices and welding with an angle of PI joins faces that share
            // positions. Without this, GetConnectedFaces could report a single face for interior
            // edges, and those edges would become boundary triangles.
            M.Vertices.CombineIdentical(true, true);
            M.Weld(Math.PI);

            if (M != null)
            {
                // The positions are captured after welding, so face vertex indices from M.Faces
                // index straight into this array.
                Point3d[] PCenters = M.Vertices.ToPoint3dArray();

                Mesh MSort = new Mesh();

                for (int i = 0; i < M.TopologyEdges.Count; i++)
                {
                    bool[] orient;
                    int[] ef = M.TopologyEdges.GetConnectedFaces(i, out orient);

                    // Which endpoint comes first depends on how the first connected face is
                    // oriented relative to the edge. This keeps the winding of the new face
                    // consistent from edge to edge before UnifyNormals runs.
                    if (orient[0])
                    {
                        MSort.Vertices.Add(M.TopologyEdges.EdgeLine(i).From);
                        MSort.Vertices.Add(M.TopologyEdges.EdgeLine(i).To);
                    }
                    else
                    {
                        MSort.Vertices.Add(M.TopologyEdges.EdgeLine(i).To);
                        MSort.Vertices.Add(M.TopologyEdges.EdgeLine(i).From);
                    }

                    Point3d pc0 = new Point3d();
                    int ibase;

                    {
                        // The centroid averages four corners for a quad and three for a triangle.
                        // For a triangle (0,0,0), (3,0,0), (0,3,0) it gives (1,1,0).
                        MeshFace MF = M.Faces.GetFace(ef[0]);

                        if (MF.IsQuad)
                        {
                            pc0 = 0.25 * (PCenters[M.Faces.GetFace(ef[0]).A]
                                    + PCenters[M.Faces.GetFace(ef[0]).B]
                                    + PCenters[M.Faces.GetFace(ef[0]).C]
                                    + PCenters[M.Faces.GetFace(ef[0]).D]);
                        }
                        else
                        {
                            pc0 = 1.0 / 3 * (PCenters[M.Faces.GetFace(ef[0]).A]
                                    + PCenters[M.Faces.GetFace(ef[0]).B]
                                    + PCenters[M.Faces.GetFace(ef[0]).C]);
                        }

                        MSort.Vertices.Add(pc0);
                        // The count is taken after the centroid is appended. Here ibase-3 and
                        // ibase-2 are the two edge endpoints and ibase-1 is the first face
                        // centroid.
                        ibase = MSort.Vertices.Count;

                        if (ef.Length == 1)
                        {
                            // An edge with one face becomes the triangle (second endpoint,
                            // centroid, first endpoint).
                            MSort.Faces.AddFace(ibase - 2, ibase - 1, ibase - 3);
                        }
                        else
                        {
                            MeshFace MF2 = M.Faces.GetFace(ef[1]);

                            if (MF2.IsQuad)
                            {
                                pc0 = 0.25 * ((Point3d)M.Vertices[M.Faces.GetFace(ef[1]).A]
                                    + (Point3d)M.Vertices[M.Faces.GetFace(ef[1]).B]
                                    + (Point3d)M.Vertices[M.Faces.GetFace(ef[1]).C]
                                    + (Point3d)M.Vertices[M.Faces.GetFace(ef[1]).D]);
                            }
                            else
                            {
                                pc0 = 1.0 / 3 * ((Point3d)M.Vertices[M.Faces.GetFace(ef[1]).A]
                                    + (Point3d)M.Vertices[M.Faces.GetFace(ef[1]).B]
                                    + (Point3d)M.Vertices[M.Faces.GetFace(ef[1]).C]);
                            }

                            MSort.Vertices.Add(pc0);
                            ibase = MSort.Vertices.Count;
                            // After the second centroid is added, ibase-4 and ibase-3 are the
                            // endpoints and ibase-2 and ibase-1 are the two centroids. The quad
                            // alternates endpoint, centroid, endpoint, centroid around the edge.
                            MSort.Faces.AddFace(ibase - 4, ibase - 1, ibase - 3, ibase - 2);
                        }
                    }
                }

                // Each edge added its own copies of shared endpoints and centroids. Combining
                // identical vertices stitches neighbouring faces together into one connected mesh.
                MSort.Vertices.CombineIdentical(true, true);
                MSort.UnifyNormals();

                DA.SetData(0, MSort);

            }
        }

        protected override System.Drawing.Bitmap Icon
        {
            get { return GhKangaroo.Properties.Resources.diagrid; }
        }
        public override Guid ComponentGuid
        {
            get { return new Guid("{9ada1b9e-665d-4d6b-a2f3-cb1f9bfea823}"); }
        }
    }
}
