/*
 * Splits a mesh's topology edges into two direction families by flooding labels across edges. Each
 * processed edge gives the opposite label to the edges beside it in the radial order around both
 * of its end vertices. On a regular quad grid those side edges are the crossing ones, so parallel
 * edges end up with the same label. A (label), S (labelled) and Q (processed) are indexed by
 * topology edge. Label-0 edges go to Warp and label-1 edges to Weft, each with a parallel naked
 * flag.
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
    public class WarpWeft : GH_Component
    {
        public WarpWeft() : base("WarpWeft", "WarpWeft", "Separate the edges of a mesh into 2 lists according to Warp and Weft direction", "Kangaroo", "Mesh") { }

        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddMeshParameter("Mesh", "M", "Input Mesh", GH_ParamAccess.item);
        }

        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.Register_LineParam("Warp", "A", "Lines in first direction", GH_ParamAccess.list);
            pManager.Register_LineParam("Weft", "B", "Lines in first direction", GH_ParamAccess.list);

            pManager.Register_BooleanParam("NakedA", "NA", "List of booleans for whether each line in A lies on the mesh boundary", GH_ParamAccess.list);
            pManager.Register_BooleanParam("NakedB", "NB", "List of booleans for whether each line in B lies on the mesh boundary", GH_ParamAccess.list);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            Mesh M = null;
            DA.GetData(0, ref M);

            
            // Merging coincident vertices joins faces that only touched geometrically, and
            // SortEdges puts the edges around each topology vertex in radial order, which the
            // neighbour index arithmetic below relies on.
            M.Vertices.CombineIdentical(true, true);
            M.TopologyVertices.SortEdges();

            int[] A = new int[M.TopologyEdges.Count];
            bool[] S = new bool[M.TopologyEdges.Count];
            bool[] Q = new bool[M.TopologyEdges.Count];

            int Count = 0;
            int QCount = 0;

            // The first edge shared by two faces seeds the fill with label 1, placing it in Weft;
            // edges the fill never reaches keep the default 0 and land in Warp.
            for (int i = 0; i < M.TopologyEdges.Count; i++)
            {
                if (M.TopologyEdges.GetConnectedFaces(i).Length == 2)
                {
                    A[i] = 1;
                    S[i] = true;
                    Count++;
                    break;
                }
            }

            // QCount limits the number of passes to the edge count, so the loop ends even if some
            // edges are never labelled.
            while (Count < M.TopologyEdges.Count && QCount < M.TopologyEdges.Count)
            {
                // Only labelled, unprocessed interior edges are expanded, and if none is found
                // CurrentEdge stays 0.
                int CurrentEdge = 0;

                for (int i = 0; i < M.TopologyEdges.Count; i++)
                {
                    if (S[i] && !Q[i] && M.TopologyEdges.GetConnectedFaces(i).Length == 2)
                    {
                        CurrentEdge = i;
                        break;
                    }
                }

                int Aind = M.TopologyEdges.GetTopologyVertices(CurrentEdge).I;
                int Bind = M.TopologyEdges.GetTopologyVertices(CurrentEdge).J;

                int NCount = M.TopologyVertices.ConnectedTopologyVertices(Aind).Length;

                // Find CurrentEdge's slot i among Aind's neighbours; the neighbours at i+1 and
                // i-1, wrapped modulo NCount, give the edges beside it around the vertex. For
                // example, at a valence-4 vertex with CurrentEdge at slot 3, slots 0 and 2 are its
                // two crossing edges.
                for (int i = 0; i < NCount; i++)
                {
                    int n1 = M.TopologyVertices.ConnectedTopologyVertices(Aind)[i];
                    int ThisEdge = M.TopologyEdges.GetEdgeIndex(Aind, n1);

                    if (CurrentEdge == ThisEdge)
                    {
                        int i1 = (i + 1) % NCount;
                        int n2 = M.TopologyVertices.ConnectedTopologyVertices(Aind)[i1];
                        int Edge2 = M.TopologyEdges.GetEdgeIndex(Aind, n2);

                        // Only unlabelled edges take the opposite of CurrentEdge's label, and a
                        // label once set never changes.
                        if (!S[Edge2])
                        {
                            if (A[CurrentEdge] == 0)
                                A[Edge2] = 1;
                            else
                                A[Edge2] = 0;
                            S[Edge2] = true;
                            Count++;
                        }


                        int iLast = (i - 1 + NCount) % NCount;
                        int n3 = M.TopologyVertices.ConnectedTopologyVertices(Aind)[iLast];
                        int Edge3 = M.TopologyEdges.GetEdgeIndex(Aind, n3);

                        if (!S[Edge3])
                        {
                            if (A[CurrentEdge] == 0)
                                A[Edge3] = 1;
                            else
                                A[Edge3] = 0;
                            S[Edge3] = true;
                            Count++;

                        }
                    }
                
                }


 
                // The same side-edge labelling runs at the other end vertex, so the fill spreads
                // from both ends of the edge.
                NCount = M.TopologyVertices.ConnectedTopologyVertices(Bind).Length;

                for (int i = 0; i < NCount; i++)
                {
                    int n1 = M.TopologyVertices.ConnectedTopologyVertices(Bind)[i];
                    int ThisEdge = M.TopologyEdges.GetEdgeIndex(Bind, n1);

                    if (CurrentEdge == ThisEdge)
                    {
                        int i1 = (i + 1) % NCount;
                        int n2 = M.TopologyVertices.ConnectedTopologyVertices(Bind)[i1];
                        int Edge2 = M.TopologyEdges.GetEdgeIndex(Bind, n2);

                        if (!S[Edge2])
                        {
                            if (A[CurrentEdge] == 0)
                                A[Edge2] = 1;
                            else
                                A[Edge2] = 0;
                            S[Edge2] = true;
                            Count++;
                        }


                        int iLast = (i - 1 + NCount) % NCount;
                        int n3 = M.TopologyVertices.ConnectedTopologyVertices(Bind)[iLast];
                        int Edge3 = M.TopologyEdges.GetEdgeIndex(Bind, n3);

                        if (!S[Edge3])
                        {
                            if (A[CurrentEdge] == 0)
                                A[Edge3] = 1;
                            else
                                A[Edge3] = 0;
                            S[Edge3] = true;
                            Count++;

                        }
                    }

                }
           
                
                // Marking the edge as processed keeps the search above from picking it again.
                Q[CurrentEdge] = true;
                QCount++;
                
            }

            List<Line> La = new List<Line>();
            List<Line> Lb = new List<Line>();

            List<bool> BA = new List<bool>();
            List<bool> BB = new List<bool>();

            // Lines and flags are appended in edge-index order, so each flag list stays aligned
            // with its line list; for example, a label-0 boundary edge adds a line to Warp and
            // true to NakedA.
            for (int i = 0; i < M.TopologyEdges.Count; i++)
            {
                if (A[i] == 0)
                {
                    La.Add(M.TopologyEdges.EdgeLine(i));
                    if (M.TopologyEdges.GetConnectedFaces(i).Length == 2)
                        BA.Add(false);
                    else
                        BA.Add(true);
                }
                else
                {
                    Lb.Add(M.TopologyEdges.EdgeLine(i));
                    if (M.TopologyEdges.GetConnectedFaces(i).Length == 2)
                        BB.Add(false);
                    else
                        BB.Add(true);
                }
            }


            DA.SetDataList(0, La);
            DA.SetDataList(1, Lb);

            DA.SetDataList(2, BA);
            DA.SetDataList(3, BB);


        }

        protected override Bitmap Icon
        {
            get { return Properties.Resources.warpweft; }
        }

        public override Guid ComponentGuid
        {
            get { return new Guid("{ffa8c1b0-a6db-438f-893b-15203b0b55f0}"); }
        }
    }
}
