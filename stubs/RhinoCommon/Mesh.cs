// Stand-in for the Rhino host SDK (RhinoCommon): the polygon mesh (vertices, faces, normals, welding,
// closest points) computed for real. Only the members the project's files call.
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino.Geometry.Collections;

namespace Rhino
{
    public struct IndexPair
    {
        public int I, J;
        public IndexPair(int i, int j) { I = i; J = j; }
    }
}

namespace Rhino.Geometry
{
    /// <summary>A triangle when C == D, otherwise a quad.</summary>
    public struct MeshFace
    {
        public int A, B, C, D;
        public MeshFace(int a, int b, int c) { A = a; B = b; C = c; D = c; }
        public MeshFace(int a, int b, int c, int d) { A = a; B = b; C = c; D = d; }
        public bool IsTriangle { get { return C == D; } }
        public bool IsQuad { get { return C != D; } }
        internal int[] Corners { get { return IsTriangle ? new[] { A, B, C } : new[] { A, B, C, D }; } }
        internal static MeshFace From(IList<int> c) { return c.Count == 3 ? new MeshFace(c[0], c[1], c[2]) : new MeshFace(c[0], c[1], c[2], c[3]); }
    }

    /// <summary>A point on a mesh face: face index and barycentric weights of the face corners.</summary>
    public class MeshPoint
    {
        public int FaceIndex { get; internal set; }
        public double[] T { get; internal set; }
        public Point3d Point { get; internal set; }
    }

    public partial class Mesh : GeometryBase
    {
        internal List<Point3f> m_v = new List<Point3f>();
        internal List<MeshFace> m_f = new List<MeshFace>();
        internal List<Vector3f> m_n = new List<Vector3f>(), m_fn = new List<Vector3f>();
        MeshTopo m_topo;

        public Mesh() { }
        public MeshVertexList Vertices { get { return new MeshVertexList(this); } }
        public MeshFaceList Faces { get { return new MeshFaceList(this); } }
        public MeshVertexNormalList Normals { get { return new MeshVertexNormalList(this); } }
        public MeshFaceNormalList FaceNormals { get { return new MeshFaceNormalList(this); } }
        public MeshTopologyVertexList TopologyVertices { get { return new MeshTopologyVertexList(this); } }
        public MeshTopologyEdgeList TopologyEdges { get { return new MeshTopologyEdgeList(this); } }

        internal MeshTopo Topo { get { return m_topo ?? (m_topo = new MeshTopo(this)); } }
        /// <summary>Faces or vertex count changed: topology is rebuilt when next asked for.</summary>
        internal void Changed() { m_topo = null; }
        internal bool HasNormals { get { return m_n.Count == m_v.Count && m_v.Count > 0; } }
        internal bool HasFaceNormals { get { return m_fn.Count == m_f.Count && m_f.Count > 0; } }
        internal void Refresh(bool normals, bool faceNormals)
        {
            Changed();
            Vector3d[] fn = faceNormals || normals ? FaceNormalVectors() : null;
            if (fn != null) FaceNormals.Store(fn); else m_fn.Clear();
            if (normals) Normals.ComputeNormals(fn); else m_n.Clear();
        }

        public Mesh DuplicateMesh()
        {
            Mesh m = new Mesh();
            m.m_v.AddRange(m_v); m.m_f.AddRange(m_f); m.m_n.AddRange(m_n); m.m_fn.AddRange(m_fn);
            return m;
        }
        public override GeometryBase Duplicate() { return DuplicateMesh(); }

        public override bool Transform(Transform xform)
        {
            for (int i = 0; i < m_v.Count; i++) { Point3f p = m_v[i]; p.Transform(xform); m_v[i] = p; }
            // Stored normals are recomputed from the moved faces rather than carried through the
            // transform as RhinoCommon does, so normals set by hand do not survive.
            Refresh(HasNormals, HasFaceNormals);
            return true;
        }

        public override BoundingBox GetBoundingBox(bool accurate)
        {
            BoundingBox b = BoundingBox.Empty;
            foreach (Point3f p in m_v) b.Union(p);
            return b;
        }

        public void Append(Mesh other)
        {
            bool n = m_n.Count == m_v.Count && other.m_n.Count == other.m_v.Count;
            bool fn = m_fn.Count == m_f.Count && other.m_fn.Count == other.m_f.Count;
            int off = m_v.Count;
            m_v.AddRange(other.m_v);
            foreach (MeshFace f in other.m_f) m_f.Add(new MeshFace(f.A + off, f.B + off, f.C + off, f.D + off));
            if (n) m_n.AddRange(other.m_n); else m_n.Clear();
            if (fn) m_fn.AddRange(other.m_fn); else m_fn.Clear();
            Changed();
        }

        /// <summary>Shares one vertex at each topology vertex (all coincident vertices) and averages the normals there.</summary>
        public void Weld(double angleToleranceRadians)
        {
            // angleToleranceRadians is ignored, so every group of coincident vertices is merged,
            // whereas RhinoCommon keeps vertices apart along edges whose faces' normals differ by
            // at least that angle.
            Vertices.CombineIdentical(true, true);
            Normals.ComputeNormals();
        }

        /// <summary>Makes the face winding consistent across manifold edges; returns the number of faces flipped.</summary>
        public int UnifyNormals()
        {
            MeshTopo t = Topo;
            int nf = m_f.Count, flipped = 0;
            bool[] seen = new bool[nf], flip = new bool[nf];
            Queue<int> q = new Queue<int>();
            for (int s = 0; s < nf; s++)
            {
                if (seen[s]) continue;
                seen[s] = true; q.Enqueue(s);
                while (q.Count > 0)
                {
                    int f = q.Dequeue();
                    foreach (int e in t.FaceEdges[f])
                    {
                        if (t.EFaces[e].Count != 2) continue;
                        int k = t.EFaces[e][0] == f ? 1 : 0, g = t.EFaces[e][k];
                        if (seen[g]) continue;
                        seen[g] = true; q.Enqueue(g);
                        if ((t.EOrient[e][k] ^ flip[g]) == (t.EOrient[e][1 - k] ^ flip[f])) { flip[g] = true; flipped++; }
                    }
                }
            }
            for (int i = 0; i < nf; i++)
            {
                if (!flip[i]) continue;
                MeshFace f = m_f[i];
                m_f[i] = f.IsTriangle ? new MeshFace(f.A, f.C, f.B) : new MeshFace(f.A, f.D, f.C, f.B);
                if (i < m_fn.Count) m_fn[i] = -m_fn[i];
            }
            if (flipped > 0) Changed();
            return flipped;
        }

        /// <summary>One flag per mesh vertex: true if it lies on an edge with exactly one face.</summary>
        public bool[] GetNakedEdgePointStatus()
        {
            MeshTopo t = Topo;
            bool[] r = new bool[m_v.Count];
            for (int e = 0; e < t.EI.Count; e++)
                if (t.EFaces[e].Count == 1)
                {
                    foreach (int v in t.TvVerts[t.EI[e]]) r[v] = true;
                    foreach (int v in t.TvVerts[t.EJ[e]]) r[v] = true;
                }
            return r;
        }

        /// <summary>Closest point on any face; null if the mesh has no faces or none is within maximumDistance (0 = no limit).</summary>
        public MeshPoint ClosestMeshPoint(Point3d testPoint, double maximumDistance)
        {
            MeshPoint best = null; double bd = double.MaxValue;
            for (int i = 0; i < m_f.Count; i++)
            {
                MeshFace f = m_f[i];
                double[] w; Point3d p;
                ClosestOnTriangle(testPoint, m_v[f.A], m_v[f.B], m_v[f.C], out p, out w);
                double[] T = { w[0], w[1], w[2], 0 };
                if (f.IsQuad)
                {
                    double[] w2; Point3d p2;
                    ClosestOnTriangle(testPoint, m_v[f.A], m_v[f.C], m_v[f.D], out p2, out w2);
                    if (p2.DistanceTo(testPoint) < p.DistanceTo(testPoint)) { p = p2; T = new[] { w2[0], 0, w2[1], w2[2] }; }
                }
                double d = p.DistanceTo(testPoint);
                if (d < bd) { bd = d; best = new MeshPoint { FaceIndex = i, T = T, Point = p }; }
            }
            if (best == null || (maximumDistance > 0 && bd > maximumDistance)) return null;
            return best;
        }

        public Point3d ClosestPoint(Point3d testPoint)
        {
            MeshPoint mp = ClosestMeshPoint(testPoint, 0);
            return mp == null ? Point3d.Unset : mp.Point;
        }

        /// <summary>Returns the face index of the closest point, or -1; the normal is interpolated from the vertex normals if there are any.</summary>
        public int ClosestPoint(Point3d testPoint, out Point3d pointOnMesh, out Vector3d normalAtPoint, double maximumDistance)
        {
            MeshPoint mp = ClosestMeshPoint(testPoint, maximumDistance);
            pointOnMesh = Point3d.Unset; normalAtPoint = Vector3d.Unset;
            if (mp == null) return -1;
            pointOnMesh = mp.Point;
            MeshFace f = m_f[mp.FaceIndex];
            if (HasNormals)
            {
                int[] c = { f.A, f.B, f.C, f.D };
                normalAtPoint = Vector3d.Zero;
                for (int k = 0; k < 4; k++) normalAtPoint += mp.T[k] * (Vector3d)m_n[c[k]];
            }
            else normalAtPoint = FaceNormal(f);
            normalAtPoint.Unitize();
            return mp.FaceIndex;
        }

        /// <summary>Evaluates the face index and barycentric weights of mp on this mesh.</summary>
        public Point3d PointAt(MeshPoint meshPoint)
        {
            if (meshPoint == null || meshPoint.FaceIndex < 0 || meshPoint.FaceIndex >= m_f.Count) return Point3d.Unset;
            MeshFace f = m_f[meshPoint.FaceIndex];
            double[] t = meshPoint.T;
            return t[0] * (Point3d)m_v[f.A] + t[1] * (Point3d)m_v[f.B] + t[2] * (Point3d)m_v[f.C] + t[3] * (Point3d)m_v[f.D];
        }

        internal Vector3d FaceNormal(MeshFace f)
        {
            Point3d a = m_v[f.A], b = m_v[f.B], c = m_v[f.C], d = m_v[f.D];
            Vector3d n = f.IsQuad ? Vector3d.CrossProduct(c - a, d - b) : Vector3d.CrossProduct(b - a, c - a);
            n.Unitize();
            return n;
        }
        /// <summary>FaceNormal of every face, in face order.</summary>
        internal Vector3d[] FaceNormalVectors()
        {
            Vector3d[] n = new Vector3d[m_f.Count];
            for (int i = 0; i < n.Length; i++) n[i] = FaceNormal(m_f[i]);
            return n;
        }

        static void ClosestOnTriangle(Point3d p, Point3d a, Point3d b, Point3d c, out Point3d r, out double[] w)
        {
            Vector3d ab = b - a, ac = c - a, ap = p - a;
            double d1 = ab * ap, d2 = ac * ap;
            if (d1 <= 0 && d2 <= 0) { r = a; w = new double[] { 1, 0, 0 }; return; }
            Vector3d bp = p - b; double d3 = ab * bp, d4 = ac * bp;
            if (d3 >= 0 && d4 <= d3) { r = b; w = new double[] { 0, 1, 0 }; return; }
            double vc = d1 * d4 - d3 * d2;
            if (vc <= 0 && d1 >= 0 && d3 <= 0) { double v = d1 / (d1 - d3); r = a + v * ab; w = new[] { 1 - v, v, 0 }; return; }
            Vector3d cp = p - c; double d5 = ab * cp, d6 = ac * cp;
            if (d6 >= 0 && d5 <= d6) { r = c; w = new double[] { 0, 0, 1 }; return; }
            double vb = d5 * d2 - d1 * d6;
            if (vb <= 0 && d2 >= 0 && d6 <= 0) { double v = d2 / (d2 - d6); r = a + v * ac; w = new[] { 1 - v, 0, v }; return; }
            double va = d3 * d6 - d5 * d4;
            if (va <= 0 && (d4 - d3) >= 0 && (d5 - d6) >= 0)
            {
                double v = (d4 - d3) / ((d4 - d3) + (d5 - d6)); r = b + v * (c - b); w = new[] { 0, 1 - v, v }; return;
            }
            double den = va + vb + vc;
            if (den == 0) { r = a; w = new double[] { 1, 0, 0 }; return; }
            double sv = vb / den, sw = vc / den;
            r = a + sv * ab + sw * ac; w = new[] { 1 - sv - sw, sv, sw };
        }

        /// <summary>Key that groups vertices at exactly the same location (0 and -0 alike).</summary>
        internal static (float, float, float) Key(Point3f p) { return (p.X == 0 ? 0f : p.X, p.Y == 0 ? 0f : p.Y, p.Z == 0 ? 0f : p.Z); }

        /// <summary>The group of each vertex: vertices at exactly the same location share one, numbered in order of first vertex.</summary>
        internal static int[] GroupByLocation(List<Point3f> v, out int count)
        {
            var first = new Dictionary<(float, float, float), int>();
            int[] map = new int[v.Count]; count = 0;
            for (int i = 0; i < v.Count; i++)
            {
                var k = Key(v[i]); int g;
                if (!first.TryGetValue(k, out g)) { g = count++; first[k] = g; }
                map[i] = g;
            }
            return map;
        }

        /// <summary>Moves vertex i (and its normal) to index map[i], removing it where map[i] is negative (where several
        /// share an index, the lowest-numbered is kept), and renumbers the faces to match.</summary>
        internal void Renumber(int[] map, int newCount)
        {
            bool n = m_n.Count == m_v.Count;
            Point3f[] v = new Point3f[newCount]; Vector3f[] nn = new Vector3f[newCount];
            for (int i = m_v.Count - 1; i >= 0; i--) if (map[i] >= 0) { v[map[i]] = m_v[i]; if (n) nn[map[i]] = m_n[i]; }
            m_v = new List<Point3f>(v);
            m_n = n ? new List<Vector3f>(nn) : new List<Vector3f>();
            for (int i = 0; i < m_f.Count; i++) { MeshFace f = m_f[i]; m_f[i] = new MeshFace(map[f.A], map[f.B], map[f.C], map[f.D]); }
            Changed();
        }
    }

    /// <summary>Topology: vertices grouped by location, edges between them with their faces.</summary>
    internal sealed class MeshTopo
    {
        public int[] TvOf;
        public List<int[]> TvVerts = new List<int[]>();
        public List<int> EI = new List<int>(), EJ = new List<int>();
        public List<List<int>> EFaces = new List<List<int>>();
        public List<List<bool>> EOrient = new List<List<bool>>();
        public int[][] FaceEdges;
        public List<List<int>> VEdges = new List<List<int>>();
        readonly Dictionary<long, int> m_edge = new Dictionary<long, int>();
        readonly Mesh m;

        public MeshTopo(Mesh mesh)
        {
            m = mesh;
            int count;
            TvOf = Mesh.GroupByLocation(m.m_v, out count);
            var groups = new List<List<int>>();
            for (int tv = 0; tv < count; tv++) { groups.Add(new List<int>()); VEdges.Add(new List<int>()); }
            for (int i = 0; i < m.m_v.Count; i++) groups[TvOf[i]].Add(i);
            foreach (var g in groups) TvVerts.Add(g.ToArray());
            FaceEdges = new int[m.m_f.Count][];
            for (int f = 0; f < m.m_f.Count; f++)
            {
                int[] c = m.m_f[f].Corners;
                var fe = new List<int>();
                for (int k = 0; k < c.Length; k++)
                {
                    int u = TvOf[c[k]], v = TvOf[c[(k + 1) % c.Length]];
                    if (u == v) continue;
                    int e = Edge(u, v);
                    if (e < 0)
                    {
                        e = EI.Count; m_edge[Pair(u, v)] = e;
                        EI.Add(Math.Min(u, v)); EJ.Add(Math.Max(u, v));
                        EFaces.Add(new List<int>()); EOrient.Add(new List<bool>());
                        VEdges[u].Add(e); VEdges[v].Add(e);
                    }
                    EFaces[e].Add(f); EOrient[e].Add(u == EI[e]); fe.Add(e);
                }
                FaceEdges[f] = fe.ToArray();
            }
        }

        /// <summary>The locations of each edge's ends, so that an edge can be found again after an edit.</summary>
        public List<((float, float, float), (float, float, float))> Ends()
        {
            var r = new List<((float, float, float), (float, float, float))>();
            for (int e = 0; e < EI.Count; e++)
            {
                var a = Mesh.Key(m.m_v[TvVerts[EI[e]][0]]); var b = Mesh.Key(m.m_v[TvVerts[EJ[e]][0]]);
                r.Add(a.CompareTo(b) <= 0 ? (a, b) : (b, a));
            }
            return r;
        }

        /// <summary>Numbers the edges as before an edit: an edge whose ends stayed keeps its index, new edges take the
        /// indices that went out of use in order and then go at the end, and indices that no edge takes close up.</summary>
        public void Follow(List<((float, float, float), (float, float, float))> before)
        {
            var now = Ends(); var slot = new Dictionary<((float, float, float), (float, float, float)), int>();
            for (int i = 0; i < before.Count; i++) slot[before[i]] = i;
            int[] pos = new int[now.Count]; var used = new bool[before.Count];
            for (int e = 0; e < now.Count; e++) { int i; pos[e] = slot.TryGetValue(now[e], out i) ? i : -1; if (pos[e] >= 0) used[i] = true; }
            int free = 0, next = before.Count;
            for (int e = 0; e < now.Count; e++)
                if (pos[e] < 0) { while (free < used.Length && used[free]) free++; pos[e] = free < used.Length ? free++ : next++; }
            int[] order = Enumerable.Range(0, now.Count).OrderBy(e => pos[e]).ToArray(), idx = new int[order.Length];
            for (int k = 0; k < order.Length; k++) idx[order[k]] = k;
            EI = order.Select(e => EI[e]).ToList(); EJ = order.Select(e => EJ[e]).ToList();
            EFaces = order.Select(e => EFaces[e]).ToList(); EOrient = order.Select(e => EOrient[e]).ToList();
            FaceEdges = FaceEdges.Select(fe => fe.Select(e => idx[e]).ToArray()).ToArray();
            VEdges = VEdges.Select(ve => ve.Select(e => idx[e]).ToList()).ToList();
            foreach (var key in m_edge.Keys.ToList()) m_edge[key] = idx[m_edge[key]];
        }

        static long Pair(int u, int v) { return (long)Math.Min(u, v) * int.MaxValue + Math.Max(u, v); }
        public int Edge(int u, int v) { int e; return m_edge.TryGetValue(Pair(u, v), out e) ? e : -1; }
        public int Other(int e, int tv) { return EI[e] == tv ? EJ[e] : EI[e]; }

        /// <summary>Orders the edges at tv around it, following the faces; a boundary or non-manifold edge comes first.</summary>
        public void Sort(int tv)
        {
            var from = new List<int>(); var to = new List<int>();
            foreach (int e0 in VEdges[tv])
                foreach (int f in EFaces[e0])
                {
                    int[] c = m.m_f[f].Corners;
                    for (int k = 0; k < c.Length; k++)
                    {
                        if (TvOf[c[k]] != tv) continue;
                        int a = Edge(tv, TvOf[c[(k + 1) % c.Length]]), b = Edge(tv, TvOf[c[(k + c.Length - 1) % c.Length]]);
                        if (a == e0 && a >= 0 && b >= 0 && a != b) { from.Add(a); to.Add(b); }
                    }
                }
            var es = VEdges[tv]; var order = new List<int>(); var used = new bool[from.Count];
            while (order.Count < es.Count)
            {
                int start = -1;
                foreach (int e in es) if (!order.Contains(e) && EFaces[e].Count != 2 && from.Contains(e)) { start = e; break; }
                if (start < 0) foreach (int e in es) if (!order.Contains(e) && EFaces[e].Count != 2) { start = e; break; }
                if (start < 0) foreach (int e in es) if (!order.Contains(e)) { start = e; break; }
                int cur = start; order.Add(cur);
                while (true)
                {
                    int w = -1, next = -1;
                    for (int i = 0; i < used.Length && w < 0; i++) if (!used[i] && from[i] == cur) { w = i; next = to[i]; }
                    for (int i = 0; i < used.Length && w < 0; i++) if (!used[i] && to[i] == cur) { w = i; next = from[i]; }
                    if (w < 0) break;
                    used[w] = true;
                    if (order.Contains(next)) break;
                    order.Add(next); cur = next;
                }
            }
            VEdges[tv] = order;
        }
    }
}
