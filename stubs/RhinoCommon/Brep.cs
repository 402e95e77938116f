// Stand-in for the Rhino host SDK (RhinoCommon): a boundary representation made of faces (a surface, or a
// planar polygon) and the edges they share, computed for real. Only what the project's files call.
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino.Geometry.Collections;

namespace Rhino.Geometry
{
    public partial class Brep : GeometryBase
    {
        internal List<BrepFace> m_faces = new List<BrepFace>();
        internal List<Curve> m_edges = new List<Curve>();
        internal List<int> m_edgeUse = new List<int>();

        public BrepFaceList Faces { get { return new BrepFaceList(m_faces); } }
        /// <summary>Closed: every edge is shared by exactly two faces.</summary>
        public bool IsSolid { get { return m_edges.Count > 0 && m_edgeUse.All(n => n == 2); } }

        internal static Curve Edge(Point3d[] pts)
        {
            if (pts.Length == 2) return new LineCurve(pts[0], pts[1]);
            PolylineCurve c = new PolylineCurve(pts);
            c.Domain = new Interval(0, c.GetLength());
            return c;
        }
        internal void AddEdge(params Point3d[] pts) { m_edges.Add(Edge(pts)); m_edgeUse.Add(1); }

        /// <summary>One face; its edges run south, east, north, west along the trim loop, singular sides left out.</summary>
        internal static Brep FromSurface(Surface s)
        {
            Brep b = new Brep();
            b.m_faces.Add(new BrepFace(s, null));
            Interval u = s.Domain(0), v = s.Domain(1);
            Point3d[][] sides =
            {
                s.Iso(0, v.T0, s.Segments(0)), s.Iso(1, u.T1, s.Segments(1)),
                s.Iso(0, v.T1, s.Segments(0)).Reverse().ToArray(), s.Iso(1, u.T0, s.Segments(1)).Reverse().ToArray()
            };
            foreach (Point3d[] side in sides)
                if (Curve.Length(side) > 1e-9) b.AddEdge(side);
            return b;
        }

        /// <summary>A planar face bounded by a closed curve, one edge per segment; null when the curve is open or not planar.</summary>
        public static Brep[] CreatePlanarBreps(Curve inputLoop)
        {
            if (inputLoop == null || !inputLoop.IsClosed) return null;
            Point3d[] p = inputLoop.m_pts.Take(inputLoop.m_pts.Length - 1).ToArray();
            if (!IsPlanar(p, RhinoDoc.ActiveDoc.ModelAbsoluteTolerance)) return null;
            Brep b = new Brep();
            b.m_faces.Add(new BrepFace(null, p));
            for (int i = 0; i < p.Length; i++) b.AddEdge(p[i], p[(i + 1) % p.Length]);
            return new[] { b };
        }

        /// <summary>Adds the other brep's faces in place, sewing its edges onto edges within tolerance; false (nothing added) when no edge meets.</summary>
        public bool Join(Brep otherBrep, double tolerance, bool compact)
        {
            // The compact argument is ignored here, while RhinoCommon compacts the joined brep
            // afterwards when it is true.
            int[] match = otherBrep.m_edges.Select(e => m_edges.FindIndex(f => Same(e, f, tolerance))).ToArray();
            if (match.All(i => i < 0)) return false;
            m_faces.AddRange(otherBrep.m_faces.Select(f => f.Duplicate()));
            for (int i = 0; i < match.Length; i++)
            {
                if (match[i] >= 0) m_edgeUse[match[i]] += otherBrep.m_edgeUse[i];
                else { m_edges.Add(otherBrep.m_edges[i].DuplicateCurve()); m_edgeUse.Add(otherBrep.m_edgeUse[i]); }
            }
            return true;
        }
        static bool Same(Curve a, Curve b, double tol)
        {
            bool ends = (a.PointAtStart.DistanceTo(b.PointAtStart) <= tol && a.PointAtEnd.DistanceTo(b.PointAtEnd) <= tol)
                     || (a.PointAtStart.DistanceTo(b.PointAtEnd) <= tol && a.PointAtEnd.DistanceTo(b.PointAtStart) <= tol);
            return ends && a.PointAt(a.Domain.Mid).DistanceTo(b.PointAt(b.Domain.Mid)) <= tol;
        }

        /// <summary>The edge curves in the brep's edge order (density is ignored).</summary>
        public Curve[] GetWireframe(int density) { return m_edges.Select(e => e.DuplicateCurve()).ToArray(); }

        /// <summary>Ray casting through the face polygons of a closed brep.</summary>
        public bool IsPointInside(Point3d point, double tolerance, bool strictlyIn)
        {
            if (!IsSolid) return false;
            Vector3d ray = new Vector3d(0.5773, 0.3141, 0.7537);
            int hits = 0;
            foreach (Point3d[] poly in m_faces.SelectMany(f => f.Polygons()))
            {
                Vector3d n = Normal(poly);
                if (!n.Unitize()) continue;
                double dist = (point - poly[0]) * n;
                if (Math.Abs(dist) <= tolerance && Contains(poly, n, point)) return !strictlyIn;
                double den = ray * n;
                if (Math.Abs(den) < 1e-12) continue;
                double s = -dist / den;
                if (s > 0 && Contains(poly, n, point + s * ray)) hits++;
            }
            return hits % 2 == 1;
        }
        /// <summary>Crossing test in the coordinate plane that drops the normal's largest component.</summary>
        static bool Contains(Point3d[] poly, Vector3d n, Point3d q)
        {
            int k = Math.Abs(n.X) > Math.Abs(n.Y) ? (Math.Abs(n.X) > Math.Abs(n.Z) ? 0 : 2) : (Math.Abs(n.Y) > Math.Abs(n.Z) ? 1 : 2);
            int a = (k + 1) % 3, b = (k + 2) % 3;
            bool inside = false;
            for (int i = 0, j = poly.Length - 1; i < poly.Length; j = i++)
            {
                Point3d p = poly[i], r = poly[j];
                if ((p[b] > q[b]) != (r[b] > q[b]) && q[a] < (r[a] - p[a]) * (q[b] - p[b]) / (r[b] - p[b]) + p[a]) inside = !inside;
            }
            return inside;
        }
        /// <summary>Newell's normal of a polygon (length = twice its area).</summary>
        internal static Vector3d Normal(IList<Point3d> p)
        {
            Vector3d n = Vector3d.Zero;
            for (int i = 0; i < p.Count; i++)
            {
                Point3d a = p[i], b = p[(i + 1) % p.Count];
                n += new Vector3d((a.Y - b.Y) * (a.Z + b.Z), (a.Z - b.Z) * (a.X + b.X), (a.X - b.X) * (a.Y + b.Y));
            }
            return n;
        }
        internal static bool IsPlanar(IList<Point3d> p, double tolerance)
        {
            Vector3d n = Normal(p);
            if (!n.Unitize()) return false;
            Point3d c = Point3d.Origin;
            foreach (Point3d q in p) c += q / p.Count;
            return p.All(q => Math.Abs((q - c) * n) <= tolerance);
        }

        public override GeometryBase Duplicate()
        {
            Brep b = new Brep();
            b.m_faces = m_faces.Select(f => f.Duplicate()).ToList();
            b.m_edges = m_edges.Select(e => e.DuplicateCurve()).ToList();
            b.m_edgeUse = new List<int>(m_edgeUse);
            return b;
        }
        public override bool Transform(Transform xform)
        {
            foreach (BrepFace f in m_faces) f.Transform(xform);
            foreach (Curve e in m_edges) e.Transform(xform);
            return true;
        }
        /// <summary>
        /// The accurate flag is ignored, so the box always spans the face polygons and the surface
        /// triangles, whereas RhinoCommon may return a looser box when the flag is false.
        /// </summary>
        public override BoundingBox GetBoundingBox(bool accurate)
        {
            return new BoundingBox(m_faces.SelectMany(f => f.Polygons()).SelectMany(p => p));
        }
    }

    public partial class BrepFace
    {
        internal Surface m_srf;
        internal Point3d[] m_loop;
        internal BrepFace(Surface srf, Point3d[] loop) { m_srf = srf; m_loop = loop; }
        public bool IsPlanar(double tolerance) { return m_srf != null ? m_srf.IsPlanar(tolerance) : Brep.IsPlanar(m_loop, tolerance); }
        internal BrepFace Duplicate() { return new BrepFace((Surface)m_srf?.Duplicate(), (Point3d[])m_loop?.Clone()); }
        internal void Transform(Transform x)
        {
            if (m_srf != null) m_srf.Transform(x);
            else for (int i = 0; i < m_loop.Length; i++) m_loop[i].Transform(x);
        }
        /// <summary>The planar polygon, or the surface split into triangles.</summary>
        internal IEnumerable<Point3d[]> Polygons()
        {
            if (m_srf == null) { yield return m_loop; yield break; }
            int nu = m_srf.Segments(0), nv = m_srf.Segments(1);
            Interval du = m_srf.Domain(0), dv = m_srf.Domain(1);
            Point3d[,] grid = new Point3d[nu + 1, nv + 1];
            for (int i = 0; i <= nu; i++)
                for (int j = 0; j <= nv; j++) grid[i, j] = m_srf.PointAt(du.ParameterAt((double)i / nu), dv.ParameterAt((double)j / nv));
            for (int i = 0; i < nu; i++)
                for (int j = 0; j < nv; j++)
                {
                    Point3d a = grid[i, j], b = grid[i + 1, j], c = grid[i + 1, j + 1], d = grid[i, j + 1];
                    if (Vector3d.CrossProduct(b - a, c - a).Length > 1e-12) yield return new[] { a, b, c };
                    if (Vector3d.CrossProduct(c - a, d - a).Length > 1e-12) yield return new[] { a, c, d };
                }
        }
    }
}

namespace Rhino.Geometry.Collections
{
    public partial class BrepFaceList : IEnumerable<BrepFace>
    {
        readonly List<BrepFace> m_list;
        internal BrepFaceList(List<BrepFace> list) { m_list = list; }
        public int Count { get { return m_list.Count; } }
        public BrepFace this[int index] { get { return m_list[index]; } }
        public IEnumerator<BrepFace> GetEnumerator() { return m_list.GetEnumerator(); }
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }
}
