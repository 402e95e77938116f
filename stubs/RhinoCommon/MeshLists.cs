// Stand-in for the Rhino host SDK (RhinoCommon): the mesh's vertex, face, normal and topology lists,
// computed for real. Only the members the project's files call.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry.Collections
{
    public class MeshVertexList : IEnumerable<Point3f>
    {
        readonly Mesh m;
        internal MeshVertexList(Mesh mesh) { m = mesh; }
        public int Count { get { return m.m_v.Count; } }
        public Point3f this[int index] { get { return m.m_v[index]; } set { m.m_v[index] = value; } }
        public int Add(Point3f p) { m.m_v.Add(p); m.Changed(); return m.m_v.Count - 1; }
        public int Add(Point3d p) { return Add((Point3f)p); }
        public void AddVertices(IEnumerable<Point3f> points) { m.m_v.AddRange(points.ToList()); m.Changed(); }
        public bool SetVertex(int index, Point3d p) { m.m_v[index] = (Point3f)p; return true; }
        public Point3d[] ToPoint3dArray() { return m.m_v.Select(p => (Point3d)p).ToArray(); }

        /// <summary>Merges vertices at exactly the same location; returns true if any were merged.</summary>
        public bool CombineIdentical(bool ignoreNormals, bool ignoreAdditional)
        {
            int n;
            int[] map = Mesh.GroupByLocation(m.m_v, out n);
            if (n == Count) return false;
            m.Renumber(map, n);
            return true;
        }

        /// <summary>Removes vertices that no face uses; returns how many were removed.</summary>
        public int CullUnused()
        {
            bool[] used = new bool[Count];
            foreach (MeshFace f in m.m_f) { used[f.A] = used[f.B] = used[f.C] = used[f.D] = true; }
            int[] map = new int[Count]; int n = 0;
            for (int i = 0; i < Count; i++) map[i] = used[i] ? n++ : -1;
            int removed = Count - n;
            if (removed > 0) m.Renumber(map, n);
            return removed;
        }

        /// <summary>Mesh vertices joined to the given one by a face side.</summary>
        public int[] GetConnectedVertices(int vertexIndex)
        {
            var r = new List<int>();
            foreach (MeshFace f in m.m_f)
            {
                int[] c = f.Corners;
                for (int k = 0; k < c.Length; k++)
                    if (c[k] == vertexIndex)
                        foreach (int o in new[] { c[(k + 1) % c.Length], c[(k + c.Length - 1) % c.Length] })
                            if (o != vertexIndex && !r.Contains(o)) r.Add(o);
            }
            return r.ToArray();
        }

        public IEnumerator<Point3f> GetEnumerator() { return m.m_v.ToList().GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }

    public class MeshFaceList : IEnumerable<MeshFace>
    {
        readonly Mesh m;
        internal MeshFaceList(Mesh mesh) { m = mesh; }
        public int Count { get { return m.m_f.Count; } }
        public MeshFace this[int index] { get { return m.m_f[index]; } }
        public MeshFace GetFace(int index) { return m.m_f[index]; }
        public int AddFace(MeshFace face) { m.m_f.Add(face); m.Changed(); return m.m_f.Count - 1; }
        public int AddFace(int a, int b, int c) { return AddFace(new MeshFace(a, b, c)); }
        public int AddFace(int a, int b, int c, int d) { return AddFace(new MeshFace(a, b, c, d)); }
        public int[] AddFaces(IEnumerable<MeshFace> faces) { return faces.ToList().Select(f => AddFace(f)).ToArray(); }
        public bool SetFace(int index, int a, int b, int c, int d)
        {
            if (index < 0 || index >= Count) return false;
            m.m_f[index] = new MeshFace(a, b, c, d); m.Changed(); return true;
        }

        /// <summary>Faces that share a topology edge with the given face.</summary>
        public int[] AdjacentFaces(int faceIndex)
        {
            MeshTopo t = m.Topo; var r = new List<int>();
            foreach (int e in t.FaceEdges[faceIndex])
                foreach (int f in t.EFaces[e]) if (f != faceIndex && !r.Contains(f)) r.Add(f);
            return r.ToArray();
        }

        /// <summary>Splits each quad along its shorter diagonal; the second triangle goes to the end. Vertices are unchanged.</summary>
        public bool ConvertQuadsToTriangles()
        {
            int n = Count; bool any = false, fn = m.HasFaceNormals;
            for (int i = 0; i < n; i++)
            {
                MeshFace f = m.m_f[i];
                if (!f.IsQuad) continue;
                any = true;
                if (m.m_v[f.A].DistanceTo(m.m_v[f.C]) <= m.m_v[f.B].DistanceTo(m.m_v[f.D]))
                { m.m_f[i] = new MeshFace(f.A, f.B, f.C); m.m_f.Add(new MeshFace(f.A, f.C, f.D)); }
                else
                { m.m_f[i] = new MeshFace(f.A, f.B, f.D); m.m_f.Add(new MeshFace(f.B, f.C, f.D)); }
            }
            if (any) m.Refresh(m.HasNormals, fn);
            return any;
        }

        public IEnumerator<MeshFace> GetEnumerator() { return m.m_f.ToList().GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }

    public class MeshVertexNormalList
    {
        readonly Mesh m;
        internal MeshVertexNormalList(Mesh mesh) { m = mesh; }
        public int Count { get { return m.m_n.Count; } }
        public Vector3f this[int index] { get { return m.m_n[index]; } }

        /// <summary>Each vertex normal is the unit mean of the normals of the faces using the vertex.</summary>
        public bool ComputeNormals() { return ComputeNormals(m.FaceNormalVectors()); }
        /// <summary>As above, from the face normals already computed (Mesh.FaceNormalVectors).</summary>
        internal bool ComputeNormals(Vector3d[] faceNormals)
        {
            var s = new Vector3d[m.m_v.Count];
            for (int i = 0; i < m.m_f.Count; i++)
                foreach (int v in m.m_f[i].Corners.Distinct()) s[v] += faceNormals[i];
            m.m_n = s.Select(v => { v.Unitize(); return (Vector3f)v; }).ToList();
            return true;
        }
    }

    public class MeshFaceNormalList
    {
        readonly Mesh m;
        internal MeshFaceNormalList(Mesh mesh) { m = mesh; }
        public Vector3f this[int index] { get { return m.m_fn[index]; } }
        public bool ComputeFaceNormals() { Store(m.FaceNormalVectors()); return true; }
        /// <summary>Keeps the face normals (Mesh.FaceNormalVectors) in single precision.</summary>
        internal void Store(Vector3d[] faceNormals) { m.m_fn = faceNormals.Select(n => (Vector3f)n).ToList(); }
    }

    /// <summary>Topology vertices: mesh vertices grouped by location, numbered in order of first mesh vertex.</summary>
    public class MeshTopologyVertexList : IEnumerable<Point3f>
    {
        readonly Mesh m;
        internal MeshTopologyVertexList(Mesh mesh) { m = mesh; }
        MeshTopo T { get { return m.Topo; } }
        public int Count { get { return T.TvVerts.Count; } }
        public Point3f this[int topologyVertexIndex] { get { return m.m_v[T.TvVerts[topologyVertexIndex][0]]; } }
        public int[] MeshVertexIndices(int topologyVertexIndex) { return (int[])T.TvVerts[topologyVertexIndex].Clone(); }
        public int TopologyVertexIndex(int vertexIndex) { return T.TvOf[vertexIndex]; }
        public int[] IndicesFromFace(int faceIndex) { return m.m_f[faceIndex].Corners.Select(v => T.TvOf[v]).ToArray(); }

        /// <summary>The other ends of the edges at the vertex, in the stored edge order (radial after SortEdges).</summary>
        public int[] ConnectedTopologyVertices(int topologyVertexIndex)
        {
            MeshTopo t = T;
            return t.VEdges[topologyVertexIndex].Select(e => t.Other(e, topologyVertexIndex)).ToArray();
        }

        /// <summary>As above, sorted radially first if asked; null if the vertex has no edges.</summary>
        public int[] ConnectedTopologyVertices(int topologyVertexIndex, bool sorted)
        {
            if (sorted) T.Sort(topologyVertexIndex);
            int[] r = ConnectedTopologyVertices(topologyVertexIndex);
            return r.Length == 0 ? null : r;
        }

        public bool SortEdges()
        {
            MeshTopo t = T;
            for (int i = 0; i < t.TvVerts.Count; i++) t.Sort(i);
            return true;
        }

        public IEnumerator<Point3f> GetEnumerator() { for (int i = 0; i < Count; i++) yield return this[i]; }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }

    /// <summary>Topology edges, I &lt; J, numbered in order of first use by the faces; an edge edit keeps the numbers of
    /// the edges it leaves alone (see MeshTopo.Follow).</summary>
    public class MeshTopologyEdgeList
    {
        readonly Mesh m;
        internal MeshTopologyEdgeList(Mesh mesh) { m = mesh; }
        MeshTopo T { get { return m.Topo; } }
        public int Count { get { return T.EI.Count; } }
        public IndexPair GetTopologyVertices(int topologyEdgeIndex) { return new IndexPair(T.EI[topologyEdgeIndex], T.EJ[topologyEdgeIndex]); }
        public Line EdgeLine(int topologyEdgeIndex)
        {
            MeshTopo t = T;
            return new Line(m.m_v[t.TvVerts[t.EI[topologyEdgeIndex]][0]], m.m_v[t.TvVerts[t.EJ[topologyEdgeIndex]][0]]);
        }
        public int[] GetConnectedFaces(int topologyEdgeIndex)
        {
            bool[] o; return GetConnectedFaces(topologyEdgeIndex, out o);
        }
        /// <summary>orientationMatchesEdge[k] is true when face k runs from I to J.</summary>
        public int[] GetConnectedFaces(int topologyEdgeIndex, out bool[] orientationMatchesEdge)
        {
            MeshTopo t = T;
            if (topologyEdgeIndex < 0 || topologyEdgeIndex >= t.EI.Count) { orientationMatchesEdge = new bool[0]; return new int[0]; }
            orientationMatchesEdge = t.EOrient[topologyEdgeIndex].ToArray();
            return t.EFaces[topologyEdgeIndex].ToArray();
        }
        public int[] GetEdgesForFace(int faceIndex) { return (int[])T.FaceEdges[faceIndex].Clone(); }
        public int GetEdgeIndex(int topologyVertex1, int topologyVertex2) { return T.Edge(topologyVertex1, topologyVertex2); }

        /// <summary>Adds a vertex at t along the edge and splits each face on it into triangles.</summary>
        public bool SplitEdge(int topologyEdgeIndex, double t)
        {
            MeshTopo tp = T; int e = topologyEdgeIndex;
            if (e < 0 || e >= tp.EI.Count || t <= 0 || t >= 1) return false;
            var before = tp.Ends();
            bool n = m.HasNormals, fn = m.HasFaceNormals;
            int p = m.m_v.Count;
            m.m_v.Add((Point3f)EdgeLine(e).PointAt(t));
            foreach (int f in tp.EFaces[e])
            {
                int[] c = m.m_f[f].Corners; int s = c.Length, k = 0;
                while (tp.Edge(tp.TvOf[c[k]], tp.TvOf[c[(k + 1) % s]]) != e) k++;
                int a = c[k], b = c[(k + 1) % s], c2 = c[(k + 2) % s], d = c[(k + 3) % s];
                if (s == 3) { m.m_f[f] = new MeshFace(a, p, c2); m.m_f.Add(new MeshFace(p, b, c2)); }
                else { m.m_f[f] = new MeshFace(a, p, d); m.m_f.Add(new MeshFace(p, b, c2)); m.m_f.Add(new MeshFace(p, c2, d)); }
            }
            m.Refresh(n, fn);
            m.Topo.Follow(before);
            return true;
        }

        /// <summary>Replaces the edge by one vertex at its centre; faces that shrink below 3 corners go, unused vertices are culled.
        /// Refused where it would fold the mesh (the ends share more neighbours than the edge's triangles give).</summary>
        public bool CollapseEdge(int topologyEdgeIndex)
        {
            MeshTopo t = T; int e = topologyEdgeIndex;
            if (e < 0 || e >= t.EI.Count) return false;
            int I = t.EI[e], J = t.EJ[e];
            var ni = t.VEdges[I].Select(x => t.Other(x, I)); var nj = t.VEdges[J].Select(x => t.Other(x, J));
            if (ni.Intersect(nj).Count() > t.EFaces[e].Count(f => m.m_f[f].IsTriangle)) return false;
            bool n = m.HasNormals, fn = m.HasFaceNormals; var before = t.Ends();
            Point3f mid = (Point3f)EdgeLine(e).PointAt(0.5);
            int keep = t.TvVerts[I][0];
            var merged = new HashSet<int>(t.TvVerts[I].Concat(t.TvVerts[J]));
            foreach (int v in merged) m.m_v[v] = mid;
            var faces = new List<MeshFace>();
            foreach (MeshFace f in m.m_f)
            {
                var c = new List<int>();
                foreach (int v in f.Corners) { int w = merged.Contains(v) ? keep : v; if (c.Count == 0 || c[c.Count - 1] != w) c.Add(w); }
                if (c.Count > 1 && c[0] == c[c.Count - 1]) c.RemoveAt(c.Count - 1);
                if (c.Count >= 3) faces.Add(MeshFace.From(c));
            }
            m.m_f = faces;
            m.Vertices.CullUnused();
            m.Refresh(n, fn);
            m.Topo.Follow(before);
            return true;
        }

        /// <summary>True for an edge between two consistently wound triangles whose opposite corners are not yet joined.</summary>
        public bool IsSwappableEdge(int topologyEdgeIndex)
        {
            int a, b, c, d;
            return Quad(topologyEdgeIndex, out a, out b, out c, out d);
        }

        /// <summary>Turns the edge shared by two triangles into the other diagonal of their quad.</summary>
        public bool SwapEdge(int topologyEdgeIndex)
        {
            int a, b, c, d;
            if (!Quad(topologyEdgeIndex, out a, out b, out c, out d)) return false;
            bool n = m.HasNormals, fn = m.HasFaceNormals; var before = T.Ends();
            var fs = T.EFaces[topologyEdgeIndex];
            m.m_f[fs[0]] = new MeshFace(a, d, c);
            m.m_f[fs[1]] = new MeshFace(b, c, d);
            m.Refresh(n, fn);
            m.Topo.Follow(before);
            return true;
        }

        // Face 0 runs a->b->c, face 1 runs b->a->d (mesh vertex indices).
        bool Quad(int e, out int a, out int b, out int c, out int d)
        {
            a = b = c = d = -1;
            MeshTopo t = T;
            if (e < 0 || e >= t.EI.Count || t.EFaces[e].Count != 2 || t.EOrient[e][0] == t.EOrient[e][1]) return false;
            MeshFace f0 = m.m_f[t.EFaces[e][0]], f1 = m.m_f[t.EFaces[e][1]];
            if (!f0.IsTriangle || !f1.IsTriangle) return false;
            int[] c0 = f0.Corners, c1 = f1.Corners; int k = 0;
            while (t.Edge(t.TvOf[c0[k]], t.TvOf[c0[(k + 1) % 3]]) != e) k++;
            a = c0[k]; b = c0[(k + 1) % 3]; c = c0[(k + 2) % 3];
            foreach (int v in c1) if (t.TvOf[v] != t.EI[e] && t.TvOf[v] != t.EJ[e]) d = v;
            return d >= 0 && t.TvOf[c] != t.TvOf[d] && t.Edge(t.TvOf[c], t.TvOf[d]) < 0;
        }
    }
}
