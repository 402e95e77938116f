/*
 * Computes per-vertex move vectors for relaxation on a halfedge mesh. Each static method returns
 * an array with one vector per vertex index and does not change the mesh; callers apply or sum the
 * vectors. The edge-based methods treat halfedges 2k and 2k+1 as the two sides of edge k. They
 * build arrays of edge vectors, lengths and endpoints indexed by k. Each push is added to one
 * endpoint and subtracted from the other.
 */
using System;
using System.Linq;
using Rhino.Geometry;
using Plankton;
using PlanktonGh;

namespace GhKangaroo
{
    public class MeshPhysics
    {
        /// <summary>
        /// Moves each interior vertex toward the average of its neighbours, scaled by Strength. W
        /// selects a branch: 0 and 1 compute the same result, and any other value leaves every
        /// vector zero.
        /// </summary>
        public static Vector3d[] LaplacianSmooth(PlanktonMesh P, int W, double Strength)
        {
            int pCount = P.Vertices.Count;
            Vector3d[] Vectors = new Vector3d[pCount];

            for (int i = 0; i < pCount; i++)
            {
                // Unused and boundary vertices keep a zero vector, so the boundary stays put.
                if (!P.Vertices[i].IsUnused && !P.Vertices.IsBoundary(i))
                {
                    int[] adj = P.Vertices.GetVertexNeighbours(i);
                    Point3d pts = P.Vertices[i].ToPoint3d();
                    Point3d avepts = new Point3d();

                    // Simple 
                    if (W == 0)
                    {

                        for (int j = 0; j < adj.Length; j++)
                        {
                            avepts += P.Vertices[adj[j]].ToPoint3d();
                        }

                        // Example: a vertex at (0,0,0) with neighbours (2,0,0), (0,2,0) and
                        // (2,2,0) averages to (4/3,4/3,0). With Strength 0.5 it gets (2/3,2/3,0).
                        Vectors[i] = (avepts * (1.0 / P.Vertices.GetValence(i)) - pts) * Strength;
                    }
                    if (W == 1)
                    {

                        Point3d[] A = new Point3d[adj.Length];

                        for (int m = 0; m < adj.Length; m++)
                            A[m] = P.Vertices[adj[m]].ToPoint3d();

                        for (int m = 0; m < adj.Length; m++)
                        {
                            avepts += A[m];
                        }

                        Vectors[i] = (avepts * (1.0 / P.Vertices.GetValence(i)) - pts) * Strength;
                    }

                }

            }
            return Vectors;
        }

        /// <summary>
        /// Pushes apart the endpoints of every edge shorter than r. Edges of length r or more
        /// contribute nothing, so r acts as a minimum edge length.
        /// </summary>
        public static Vector3d[] CirclePackFixedRadius(PlanktonMesh P, double r, double Strength)
        {
            int pCount = P.Vertices.Count;
            Vector3d[] Vectors = new Vector3d[pCount];

            int HalfEdgeCount = P.Halfedges.Count;
            // Integer division drops a trailing odd halfedge, matching the pairwise loop below.
            int EdgeCount = HalfEdgeCount / 2;
            Vector3d[] Edges = new Vector3d[EdgeCount];
            int[] vStarts = new int[EdgeCount];
            int[] vEnds = new int[EdgeCount];
            // Comparing squared lengths means a square root is only taken for edges that need a
            // push.
            double rr = r * r;

            for (int i = 0; i < HalfEdgeCount; i += 2)
            {
                vStarts[i / 2] = P.Halfedges[i].StartVertex;
                vEnds[i / 2] = P.Halfedges.EndVertex(i);

                Point3d pStart = P.Vertices[vStarts[i / 2]].ToPoint3d();
                Point3d pEnd = P.Vertices[vEnds[i / 2]].ToPoint3d();

                Edges[i / 2] = pEnd - pStart;

                double Length2 = Edges[i / 2].SquareLength;

                if (Length2 < rr)
                {
                    double Length = Math.Sqrt(Length2);
                    Vector3d V = new Vector3d();

                    Edges[i / 2].Unitize();
                    // Since Length is below r, the factor is negative, so start moves away from
                    // end and end away from start. Example: r=1, Length=0.6, Strength=0.5 gives
                    // each endpoint a 0.2 push, widening the gap by 0.4.
                    V = Edges[i / 2] * Strength * (Length - r);

                    Vectors[vStarts[i / 2]] += V;
                    Vectors[vEnds[i / 2]] -= V;
                }
            }
            return Vectors;
        }

        /// <summary>
        /// For each interior edge, adjusts the four surrounding edges so that the summed lengths of
        /// the two previous edges match the summed lengths of the two next edges. When a Boundary
        /// curve is given, boundary edges use the distance to that curve in place of the missing
        /// face side. Boundary edges are skipped when Boundary is null.
        /// </summary>
        public static Vector3d[] TangentIncircles(PlanktonMesh P,
            double Strength,
                Curve Boundary = null)
        {
            // Number of "Vectors" in model

            int pCount = P.Vertices.Count;
            Vector3d[] VectorsOut = new Vector3d[pCount];

            // Number of HalfEdges in original mesh, Number of Edges in Network graph

            int HalfEdgeCount = P.Halfedges.Count;
            int EdgeCount = HalfEdgeCount / 2;
            Vector3d[] Edges = new Vector3d[EdgeCount];

            double[] EdgeLengths = new double[EdgeCount];
            int[] vStarts = new int[EdgeCount];
            int[] vEnds = new int[EdgeCount];

            // Create edge representation of each circle plus data
            for (int i = 0; i < HalfEdgeCount; i += 2)
            {
                vStarts[i / 2] = P.Halfedges[i].StartVertex;
                vEnds[i / 2] = P.Halfedges.EndVertex(i);

                Point3d pStart = P.Vertices[vStarts[i / 2]].ToPoint3d();
                Point3d pEnd = P.Vertices[vEnds[i / 2]].ToPoint3d();

                Edges[i / 2] = pEnd - pStart;
                EdgeLengths[i / 2] = Edges[i / 2].Length;
            }

            // Access each paired pair of HalfEdges individually
            // (i.e. each internal edge in the original mesh will be referenced twice from each face)
            for (int he = 0; he < HalfEdgeCount; he += 2)
            {
                // Check that this isn't a boundary edge in the original mesh
                if (P.Halfedges[he].AdjacentFace != -1 && P.Halfedges[he + 1].AdjacentFace != -1)
                {
                    // Find HalfEdges from adjacent faces
                    int _LeftPrevious = (int)Math.Floor(P.Halfedges[he].PrevHalfedge * 0.5);
                    // Halving a halfedge index and flooring it gives the edge index used by the
                    // edge arrays.
                    int _LeftNext = (int)Math.Floor(P.Halfedges[he].NextHalfedge * 0.5);
                    int _RightPrevious = (int)Math.Floor(P.Halfedges[he + 1].PrevHalfedge * 0.5);
                    int _RightNext = (int)Math.Floor(P.Halfedges[he + 1].NextHalfedge * 0.5);

                    // Find insection offsets
                    double a = EdgeLengths[_LeftPrevious] + EdgeLengths[_RightPrevious];
                    // Here a sums the previous edges of both faces and c sums the next edges.
                    double c = EdgeLengths[_LeftNext] + EdgeLengths[_RightNext];

                    double average = 0.5 * (a + c);
                    // Each offset is half the difference of the sums. Example: a=5 and c=3 give an
                    // average of 4, so with Strength 0.1 the offsets are +0.1 and -0.1.
                    double _LeftPreviousOffset = (a - average) * Strength;
                    double _LeftNextOffset = (c - average) * Strength;

                    double overEdges1 = 1.0 / EdgeLengths[_LeftPrevious];
                    double overEdges2 = 1.0 / EdgeLengths[_LeftNext];
                    double overEdges3 = 1.0 / EdgeLengths[_RightPrevious];
                    double overEdges4 = 1.0 / EdgeLengths[_RightNext];

                    // _LeftPrevious;
                    Vector3d moveL_P = _LeftPreviousOffset * overEdges1 * Edges[_LeftPrevious];
                    // A positive offset moves both endpoints toward each other and shortens the
                    // edge. A negative offset lengthens it. Each endpoint moves by the offset
                    // along the unit edge direction.
                    VectorsOut[vStarts[_LeftPrevious]] += moveL_P;
                    VectorsOut[vEnds[_LeftPrevious]] -= moveL_P;

                    // _LeftNext
                    Vector3d moveL_N = _LeftNextOffset * overEdges2 * Edges[_LeftNext];
                    VectorsOut[vStarts[_LeftNext]] += moveL_N;
                    VectorsOut[vEnds[_LeftNext]] -= moveL_N;

                    // _RightPrevious
                    Vector3d moveR_P = _LeftPreviousOffset * overEdges3 * Edges[_RightPrevious];
                    // The right previous edge reuses the left previous offset because a already
                    // includes both previous edges. Likewise, the right next edge shares the next
                    // offset.
                    VectorsOut[vStarts[_RightPrevious]] += moveR_P;
                    VectorsOut[vEnds[_RightPrevious]] -= moveR_P;

                    // _RightNext
                    Vector3d moveR_N = _LeftNextOffset * overEdges4 * Edges[_RightNext];
                    VectorsOut[vStarts[_RightNext]] += moveR_N;
                    VectorsOut[vEnds[_RightNext]] -= moveR_N;
                }

                // Deal with Boundary halfedges
                else if (Boundary != null)
                {
                    // This is true when he is the halfedge with a face and false when he+1 is. It
                    // is used below to orient the edge vector.
                    bool switchyway = true;

                    int Internal = he;
                    int Boundeh = he + 1;

                    if (P.Halfedges[he + 1].AdjacentFace == -1)
                    {
                        Internal = he + 1;
                        Boundeh = he;
                        switchyway = false;
                    }

                    Point3d StartPoint, EndPoint;
                    // The previous and next of the faceless halfedge are the neighbouring edges
                    // along the boundary.
                    int _LeftNext = (int)Math.Floor(P.Halfedges[Boundeh].PrevHalfedge * 0.5);
                    int _LeftPrevious = (int)Math.Floor(P.Halfedges[Boundeh].NextHalfedge * 0.5);


                    int StartVertex = P.Halfedges[Internal].StartVertex;
                    // The faceless halfedge starts where the internal one ends, so StartVertex and
                    // EndVertex are the two ends of this edge.
                    int EndVertex = P.Halfedges[Boundeh].StartVertex;

                    StartPoint = P.Vertices[StartVertex].ToPoint3d();
                    EndPoint = P.Vertices[EndVertex].ToPoint3d();

                    double t;
                    Boundary.ClosestPoint(StartPoint, out t);
                    Point3d CP_S = Boundary.PointAt(t);
                    Boundary.ClosestPoint(EndPoint, out t);
                    Point3d CP_E = Boundary.PointAt(t);

                    // The distance to the closest point on the curve acts as the missing edge on
                    // the boundary side; a vertex lying on the curve gives length zero and no
                    // direction, so it gets no push along that distance.
                    Vector3d vCP_S = (CP_S - StartPoint);
                    Vector3d vCP_E = (CP_E - EndPoint);

                    // The curve distance at each end plays the role of a side, balanced against
                    // the adjacent boundary edge in the same way as the interior case.
                    double a = vCP_S.Length + EdgeLengths[_LeftNext];
                    double c = vCP_E.Length + EdgeLengths[_LeftPrevious];

                    double average = 0.5 * (a + c);
                    double _PreviousOffset = (a - average) * Strength;
                    double _nextOffset = (c - average) * Strength;

                    double overEdges1 = vCP_S.Length > 0 ? 1.0 / vCP_S.Length : 0;
                    double overEdges2 = vCP_E.Length > 0 ? 1.0 / vCP_E.Length : 0;
                    double overEdges3 = 1.0 / EdgeLengths[_LeftNext];
                    double overEdges4 = 1.0 / EdgeLengths[_LeftPrevious];


                    // push vertex toward the closest point on the boundary curve :D
                    Vector3d moveCP_S = _PreviousOffset * overEdges1 * vCP_S;
                    // A positive offset moves the vertex toward the curve and a negative one moves
                    // it away.
                    VectorsOut[StartVertex] += moveCP_S;
                    Vector3d moveCP_E = _nextOffset * overEdges2 * vCP_E;
                    VectorsOut[EndVertex] += moveCP_E;

                    // _LeftPrevious;
                    Vector3d moveE1 = _PreviousOffset * overEdges3 * Edges[_LeftNext];
                    VectorsOut[vStarts[_LeftNext]] += moveE1;
                    VectorsOut[vEnds[_LeftNext]] -= moveE1;

                    // _LeftNext
                    Vector3d moveE2 = _nextOffset * overEdges4 * Edges[_LeftPrevious];
                    VectorsOut[vStarts[_LeftPrevious]] += moveE2;
                    VectorsOut[vEnds[_LeftPrevious]] -= moveE2;

                    // push along boundary curve for tangency

                    double av3 = (EdgeLengths[he / 2]) + vCP_S.Length + vCP_E.Length;
                    // These offsets drive the edge length toward the sum of the two curve
                    // distances. Example: length 2 with distances 0.5 and 0.5 gives av3=3. With
                    // Strength 0.1, bottom is +0.05 and shortens the edge, and top is -0.05 and
                    // moves both ends away from the curve.
                    double bottomOffset3 = Strength * (EdgeLengths[he / 2] - 0.5 * av3);
                    double topOffset3 = Strength * (vCP_S.Length + vCP_E.Length - 0.5 * av3);

                    double overEdges5 = 1.0 / EdgeLengths[he / 2];
                    double overEdges6 = vCP_S.Length > 0 ? 1.0 / vCP_S.Length : 0;
                    double overEdges7 = vCP_E.Length > 0 ? 1.0 / vCP_E.Length : 0;


                    // internal edge
                    Vector3d moveI6 = bottomOffset3 * Edges[he / 2] * overEdges5;
                    // Edges[he/2] points from the start of he to its end. When he+1 is the
                    // internal halfedge, the vector runs from EndVertex to StartVertex, so it is
                    // flipped to point from StartVertex toward EndVertex.
                    if (!switchyway) { moveI6 *= -1; }

                    // Vector along boundary
                    Vector3d moveI7 = topOffset3 * vCP_S * overEdges6;
                    Vector3d moveI8 = topOffset3 * vCP_E * overEdges7;


                    VectorsOut[StartVertex] += (moveI6 + moveI7);
                    // EndVertex receives -moveI6 so both ends move along the edge symmetrically.
                    // It also receives +moveI8, its own push along its curve distance.
                    VectorsOut[EndVertex] -= (moveI6 - moveI8);
                }
            }

            return VectorsOut;
        }
    }
}
