/*
 * Labels each mesh face 0 or 1 by flooding over face adjacency, so that neighbouring faces tend to
 * get opposite labels. The result is one integer per face, in face-index order. Three arrays
 * indexed by face drive the fill: A holds the label, S marks faces that already have a label, and
 * Q marks faces whose neighbours have been visited.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Drawing;

using System.Linq;

using Rhino.Geometry;

using Grasshopper.Kernel;

namespace GhKangaroo
{
    public class Checkerboard : GH_Component
    {
        public Checkerboard() : base("Checkerboard", "Checkerboard", 
            "Attempt to separate a mesh into 2 lists of non-adjacent faces", "Kangaroo", "Mesh") { }

        public override GH_Exposure Exposure
        {
            get { return GH_Exposure.secondary; }
        }

        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddMeshParameter("Mesh", "M", "Mesh to checkerboard", GH_ParamAccess.item);
        }

        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.Register_IntegerParam("A", "A", "Face assignments");
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            Mesh M = new Mesh();

            // Nothing is output when no mesh is read or the mesh has no faces, which also keeps
            // the A[0] seed below in range.
            if (DA.GetData(0, ref M) && M.Faces.Count > 0)
            {
                int[] A = new int[M.Faces.Count];
                bool[] S = new bool[M.Faces.Count];
                bool[] Q = new bool[M.Faces.Count];

                // Face 0 seeds the fill with label 1, and Count ends the loop once every face is
                // labelled.
                A[0] = 1;
                S[0] = true;
                int Count = 1;

                while (Count < M.Faces.Count)
                {
                    int currentFace = -1;

                    for (int i = 0; i < M.Faces.Count; i++)
                    {
                        if (S[i] && !Q[i])
                        {
                            currentFace = i;
                            break;
                        }
                    }

                    // No labelled face is left to expand, so the mesh has another disconnected
                    // piece, and its first unlabelled face starts that piece with label 1.
                    if (currentFace < 0)
                    {
                        currentFace = Array.IndexOf(S, false);
                        A[currentFace] = 1;
                        S[currentFace] = true;
                        Count++;
                    }

                    int[] AdjacentFaces = M.Faces.AdjacentFaces(currentFace);
                    foreach (int p in AdjacentFaces)
                    {
                        // Only unlabelled neighbours take the opposite of the current label, and a
                        // face keeps its first label, so around an odd ring of faces two adjacent
                        // faces can share a label.
                        if (!S[p])
                        {
                            if (A[currentFace] == 0)
                                A[p] = 1;
                            else
                                A[p] = 0;
                            S[p] = true;
                            Count++;
                        }
                    }

                    Q[currentFace] = true;
                }

                List<int> AList = new List<int>();

                AList.AddRange(A);

                DA.SetDataList(0, AList);
            }

        }

        protected override Bitmap Icon
        {
            get { return Properties.Resources.checkerboard; }
        }

        public override Guid ComponentGuid
        {
            get { return new Guid("{c933c243-7a32-4f55-b7b7-90f804959b55}"); }
        }
    }
}
