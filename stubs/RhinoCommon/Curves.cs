// Stand-in for the Rhino host SDK (RhinoCommon): geometry base and piecewise-linear curves
// (line, polyline and degree-1 NURBS curves), evaluated for real. Only what the project's files call.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry
{
    public abstract partial class GeometryBase
    {
        public abstract bool Transform(Transform xform);
        public virtual GeometryBase Duplicate() { return (GeometryBase)MemberwiseClone(); }
        public abstract BoundingBox GetBoundingBox(bool accurate);
        /// <summary>
        /// Any geometry that does not override this reports valid here, Brep and Mesh included,
        /// whereas RhinoCommon checks the object's data.
        /// </summary>
        public virtual bool IsValid { get { return true; } }
    }

    /// <summary>A curve through its vertices, parameterised uniformly per segment over Domain.</summary>
    public abstract partial class Curve : GeometryBase
    {
        internal Point3d[] m_pts = new Point3d[0];
        internal Interval m_domain = new Interval(0, 1);

        public Interval Domain { get { return m_domain; } set { m_domain = value; } }
        public override bool IsValid { get { return m_pts.Length > 1; } }
        public bool IsClosed { get { return m_pts.Length > 2 && m_pts[0].DistanceTo(m_pts[m_pts.Length - 1]) < RhinoMath.ZeroTolerance; } }
        public Point3d PointAtStart { get { return m_pts.Length > 0 ? m_pts[0] : Point3d.Unset; } }
        public Point3d PointAtEnd { get { return m_pts.Length > 0 ? m_pts[m_pts.Length - 1] : Point3d.Unset; } }
        int Segments { get { return Math.Max(1, m_pts.Length - 1); } }
        double Local(double t) { return m_domain.NormalizedParameterAt(t) * Segments; }
        double Global(int seg, double s) { return m_domain.ParameterAt((seg + s) / Segments); }

        public Point3d PointAt(double t)
        {
            if (m_pts.Length < 2) return PointAtStart;
            double u = Local(t);
            int i = Math.Max(0, Math.Min(m_pts.Length - 2, (int)Math.Floor(u)));
            return new Line(m_pts[i], m_pts[i + 1]).PointAt(u - i);
        }
        public double GetLength() { return Length(m_pts); }
        /// <summary>The length of the polyline through the points.</summary>
        internal static double Length(IList<Point3d> p)
        {
            double s = 0;
            for (int i = 1; i < p.Count; i++) s += p[i - 1].DistanceTo(p[i]);
            return s;
        }
        public bool ClosestPoint(Point3d p, out double t)
        {
            t = m_domain.T0;
            if (m_pts.Length == 0) return false;
            double best = double.MaxValue;
            for (int i = 0; i + 1 < m_pts.Length; i++)
            {
                Line l = new Line(m_pts[i], m_pts[i + 1]);
                double s = Math.Max(0, Math.Min(1, l.ClosestParameter(p)));
                double d = l.PointAt(s).DistanceTo(p);
                if (d < best) { best = d; t = Global(i, s); }
            }
            return true;
        }
        public bool IsShort(double tolerance) { return GetLength() < tolerance; }
        public bool TryGetPolyline(out Polyline polyline) { polyline = new Polyline(m_pts); return m_pts.Length > 1; }
        public Curve DuplicateCurve() { return (Curve)Duplicate(); }
        public override GeometryBase Duplicate() { Curve c = (Curve)MemberwiseClone(); c.m_pts = (Point3d[])m_pts.Clone(); return c; }
        public override bool Transform(Transform x)
        {
            for (int i = 0; i < m_pts.Length; i++) m_pts[i].Transform(x);
            return true;
        }
        public override BoundingBox GetBoundingBox(bool accurate) { return new BoundingBox(m_pts); }

        /// <summary>Degree 1 gives the polyline through the points; higher degrees are not provided by the stand-in.</summary>
        public static Curve CreateInterpolatedCurve(IEnumerable<Point3d> points, int degree)
        {
            List<Point3d> pts = points.ToList();
            return pts.Count < 2 ? null : new PolylineCurve(pts);
        }
    }

    public partial class LineCurve : Curve
    {
        public LineCurve(Line line) { m_pts = new[] { line.From, line.To }; m_domain = new Interval(0, line.Length); }
        public LineCurve(Point3d from, Point3d to) : this(new Line(from, to)) { }
    }

    public partial class PolylineCurve : Curve
    {
        public PolylineCurve(IEnumerable<Point3d> points) { m_pts = points.ToArray(); m_domain = new Interval(0, Math.Max(1, m_pts.Length - 1)); }
        public int PointCount { get { return m_pts.Length; } }
    }

    public partial class NurbsCurve : Curve
    {
        internal NurbsCurve(Point3d[] pts, Interval domain) { m_pts = (Point3d[])pts.Clone(); m_domain = domain; }
        public static NurbsCurve CreateFromLine(Line line) { return new NurbsCurve(new[] { line.From, line.To }, new Interval(0, line.Length)); }
    }

    /// <summary>A point-wise deformation of space; Morph moves a curve's vertices through MorphPoint.</summary>
    public abstract partial class SpaceMorph
    {
        public abstract Point3d MorphPoint(Point3d point);
        /// <summary>
        /// Only curves are morphed here, and any other geometry gives false and is left unchanged,
        /// unlike RhinoCommon, which also morphs points, surfaces, breps and meshes.
        /// </summary>
        public bool Morph(GeometryBase geometry)
        {
            Curve c = geometry as Curve;
            if (c == null) return false;
            for (int i = 0; i < c.m_pts.Length; i++) c.m_pts[i] = MorphPoint(c.m_pts[i]);
            return true;
        }
    }
}
