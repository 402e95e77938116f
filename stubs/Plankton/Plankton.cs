// Replacement for the half-edge mesh library the project's files name (namespaces Plankton, PlanktonGh).
// Only the members the files call. Built from a Rhino mesh: vertex i is topology vertex i, half-edges 2k
// and 2k+1 are topology edge k (2k starts at its I end), a half-edge with no face has AdjacentFace -1 and
// boundary half-edges are linked to each other by Prev/Next.
using System.Collections.Generic;
using System.Linq;
using Rhino.Geometry;

namespace Plankton
{
    public class PlanktonVertex
    {
        public float X, Y, Z;
        internal List<int> Outgoing = new List<int>();
        public bool IsUnused { get { return Outgoing.Count == 0; } }
    }

    public class PlanktonHalfedge
    {
        public int StartVertex, AdjacentFace = -1, NextHalfedge = -1, PrevHalfedge = -1;
    }

    public class PlanktonMesh
    {
        public PlanktonMesh()
        {
            Vertices = new PlanktonVertexList(this);
            Halfedges = new PlanktonHalfEdgeList(this);
            Faces = new PlanktonFaceList(this);
        }
        public PlanktonVertexList Vertices { get; private set; }
        public PlanktonHalfEdgeList Halfedges { get; private set; }
        public PlanktonFaceList Faces { get; private set; }
    }

    public class PlanktonVertexList
    {
        readonly PlanktonMesh m;
        internal readonly List<PlanktonVertex> Items = new List<PlanktonVertex>();
        internal PlanktonVertexList(PlanktonMesh mesh) { m = mesh; }
        public int Count { get { return Items.Count; } }
        public PlanktonVertex this[int index] { get { return Items[index]; } }
        /// <summary>True if a half-edge at the vertex lies on the boundary.</summary>
        public bool IsBoundary(int index) { return Items[index].Outgoing.Any(h => m.Halfedges.IsBoundary(h)); }
        /// <summary>
        /// Neighbours come in the order the vertex's edges were added, which is rising edge index,
        /// not in the order around the vertex that Plankton's own circulation gives.
        /// </summary>
        public int[] GetVertexNeighbours(int index) { return Items[index].Outgoing.Select(h => m.Halfedges.EndVertex(h)).ToArray(); }
        public int GetValence(int index) { return Items[index].Outgoing.Count; }
    }

    public class PlanktonHalfEdgeList
    {
        readonly PlanktonMesh m;
        internal readonly List<PlanktonHalfedge> Items = new List<PlanktonHalfedge>();
        internal PlanktonHalfEdgeList(PlanktonMesh mesh) { m = mesh; }
        public int Count { get { return Items.Count; } }
        public PlanktonHalfedge this[int index] { get { return Items[index]; } }
        /// <summary>True if this half-edge or its pair has no face.</summary>
        public bool IsBoundary(int index) { return Items[index].AdjacentFace < 0 || Items[index ^ 1].AdjacentFace < 0; }
        public int EndVertex(int index) { return Items[index ^ 1].StartVertex; }
    }

    public class PlanktonFaceList
    {
        readonly PlanktonMesh m;
        internal readonly List<int> First = new List<int>();
        internal PlanktonFaceList(PlanktonMesh mesh) { m = mesh; }
        public int Count { get { return First.Count; } }
        /// <summary>The half-edges around the face, following NextHalfedge.</summary>
        public int[] GetHalfedges(int index)
        {
            var r = new List<int>();
            int h = First[index];
            while (h >= 0 && !r.Contains(h)) { r.Add(h); h = m.Halfedges[h].NextHalfedge; }
            return r.ToArray();
        }
    }
}

namespace PlanktonGh
{
    using Plankton;

    public static class RhinoSupport
    {
        public static Point3d ToPoint3d(this PlanktonVertex vertex) { return new Point3d(vertex.X, vertex.Y, vertex.Z); }

        /// <summary>Builds the half-edge mesh from the source's topology, with the faces wound consistently (on a copy).</summary>
        public static PlanktonMesh ToPlanktonMesh(this Mesh source)
        {
            Mesh mesh = source.DuplicateMesh();
            mesh.UnifyNormals();
            var tv = source.TopologyVertices; var te = source.TopologyEdges;
            var pm = new PlanktonMesh();
            var vs = pm.Vertices.Items; var hs = pm.Halfedges.Items;
            foreach (Point3f p in tv) vs.Add(new PlanktonVertex { X = p.X, Y = p.Y, Z = p.Z });
            for (int e = 0; e < te.Count; e++)
            {
                Rhino.IndexPair ij = te.GetTopologyVertices(e);
                hs.Add(new PlanktonHalfedge { StartVertex = ij.I });
                hs.Add(new PlanktonHalfedge { StartVertex = ij.J });
                vs[ij.I].Outgoing.Add(2 * e); vs[ij.J].Outgoing.Add(2 * e + 1);
            }
            for (int f = 0; f < mesh.Faces.Count; f++)
            {
                int[] c = mesh.TopologyVertices.IndicesFromFace(f);
                var loop = new List<int>();
                for (int k = 0; k < c.Length; k++)
                {
                    int u = c[k], v = c[(k + 1) % c.Length];
                    if (u == v) continue;
                    int e = te.GetEdgeIndex(u, v), h = hs[2 * e].StartVertex == u ? 2 * e : 2 * e + 1;
                    if (hs[h].AdjacentFace >= 0) continue;
                    hs[h].AdjacentFace = pm.Faces.Count;
                    loop.Add(h);
                }
                if (loop.Count == 0) continue;
                for (int k = 0; k < loop.Count; k++)
                {
                    hs[loop[k]].NextHalfedge = loop[(k + 1) % loop.Count];
                    hs[loop[(k + 1) % loop.Count]].PrevHalfedge = loop[k];
                }
                pm.Faces.First.Add(loop[0]);
            }
            var open = new Dictionary<int, Queue<int>>();
            for (int h = 0; h < hs.Count; h++)
                if (hs[h].AdjacentFace < 0)
                {
                    if (!open.ContainsKey(hs[h].StartVertex)) open[hs[h].StartVertex] = new Queue<int>();
                    open[hs[h].StartVertex].Enqueue(h);
                }
            for (int h = 0; h < hs.Count; h++)
            {
                Queue<int> q;
                if (hs[h].AdjacentFace >= 0 || !open.TryGetValue(hs[h ^ 1].StartVertex, out q) || q.Count == 0) continue;
                int next = q.Dequeue();
                hs[h].NextHalfedge = next; hs[next].PrevHalfedge = h;
            }
            return pm;
        }
    }
}
