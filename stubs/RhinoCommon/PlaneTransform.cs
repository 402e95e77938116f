// Stand-in for the Rhino host SDK (RhinoCommon): planes, 4x4 transforms, lines and polylines, computed for real.
using System;
using System.Collections.Generic;

namespace Rhino.Geometry
{
    public partial struct Plane
    {
        public Point3d Origin;
        public Vector3d XAxis, YAxis, ZAxis;
        public Plane(Point3d origin, Vector3d normal)
        {
            Origin = origin; ZAxis = normal; ZAxis.Unitize();
            XAxis = new Vector3d(); XAxis.PerpendicularTo(ZAxis); XAxis.Unitize();
            YAxis = Vector3d.CrossProduct(ZAxis, XAxis); YAxis.Unitize();
        }
        public Plane(Point3d origin, Vector3d xDirection, Vector3d yDirection)
        {
            Origin = origin; XAxis = xDirection; XAxis.Unitize();
            YAxis = yDirection - (yDirection * XAxis) * XAxis; YAxis.Unitize();
            ZAxis = Vector3d.CrossProduct(XAxis, YAxis); ZAxis.Unitize();
        }
        public static Plane WorldXY { get { return new Plane(Point3d.Origin, Vector3d.XAxis, Vector3d.YAxis); } }
        /// <summary>
        /// This stub checks only the origin and the Z axis, while RhinoCommon's Plane.IsValid also
        /// requires the three axes to form an orthonormal, right-handed frame.
        /// </summary>
        public bool IsValid { get { return Origin.IsValid && ZAxis.IsValid && ZAxis.Length > 0.5; } }
        public Point3d PointAt(double u, double v, double w) { return Origin + u * XAxis + v * YAxis + w * ZAxis; }
        public override string ToString() { return "O(" + Origin + ") Z(" + ZAxis + ")"; }
    }

    public partial struct Transform
    {
        public double M00, M01, M02, M03, M10, M11, M12, M13, M20, M21, M22, M23, M30, M31, M32, M33;
        public Transform(double diagonal) : this() { M00 = M11 = M22 = diagonal; M33 = 1; }
        public static Transform Identity { get { return new Transform(1); } }
        public double this[int r, int c]
        {
            get { return Get(r, c); }
            set { Set(r, c, value); }
        }
        /// <summary>
        /// Any row and column pair outside 0..3 falls through to M33 here, and the setter does the
        /// same, whereas RhinoCommon's indexer throws IndexOutOfRangeException.
        /// </summary>
        double Get(int r, int c)
        {
            switch (r * 4 + c)
            {
                case 0: return M00; case 1: return M01; case 2: return M02; case 3: return M03;
                case 4: return M10; case 5: return M11; case 6: return M12; case 7: return M13;
                case 8: return M20; case 9: return M21; case 10: return M22; case 11: return M23;
                case 12: return M30; case 13: return M31; case 14: return M32; default: return M33;
            }
        }
        void Set(int r, int c, double v)
        {
            switch (r * 4 + c)
            {
                case 0: M00 = v; break; case 1: M01 = v; break; case 2: M02 = v; break; case 3: M03 = v; break;
                case 4: M10 = v; break; case 5: M11 = v; break; case 6: M12 = v; break; case 7: M13 = v; break;
                case 8: M20 = v; break; case 9: M21 = v; break; case 10: M22 = v; break; case 11: M23 = v; break;
                case 12: M30 = v; break; case 13: M31 = v; break; case 14: M32 = v; break; default: M33 = v; break;
            }
        }
        public static Transform Translation(Vector3d v) { Transform t = Identity; t.M03 = v.X; t.M13 = v.Y; t.M23 = v.Z; return t; }
        public static Transform Scale(Point3d anchor, double factor)
        {
            Transform t = new Transform(factor);
            t.M03 = anchor.X * (1 - factor); t.M13 = anchor.Y * (1 - factor); t.M23 = anchor.Z * (1 - factor);
            return t;
        }
        /// <summary>Right-handed rotation by angle about axis through center.</summary>
        public static Transform Rotation(double angle, Vector3d axis, Point3d center)
        {
            axis.Unitize();
            double c = Math.Cos(angle), s = Math.Sin(angle), k = 1 - c, x = axis.X, y = axis.Y, z = axis.Z;
            Transform t = Identity;
            t.M00 = c + x * x * k; t.M01 = x * y * k - z * s; t.M02 = x * z * k + y * s;
            t.M10 = y * x * k + z * s; t.M11 = c + y * y * k; t.M12 = y * z * k - x * s;
            t.M20 = z * x * k - y * s; t.M21 = z * y * k + x * s; t.M22 = c + z * z * k;
            Point3d r = t * center;
            t.M03 = center.X - r.X; t.M13 = center.Y - r.Y; t.M23 = center.Z - r.Z;
            return t;
        }
        /// <summary>Maps plane a's coordinates onto plane b.</summary>
        public static Transform PlaneToPlane(Plane a, Plane b)
        {
            Transform toLocal = Identity, fromLocal = Identity;
            Vector3d[] ax = { a.XAxis, a.YAxis, a.ZAxis }, bx = { b.XAxis, b.YAxis, b.ZAxis };
            for (int i = 0; i < 3; i++)
                for (int j = 0; j < 3; j++) { toLocal[i, j] = ax[i][j]; fromLocal[j, i] = bx[i][j]; }
            Vector3d o = (Vector3d)a.Origin;
            toLocal.M03 = -(ax[0] * o); toLocal.M13 = -(ax[1] * o); toLocal.M23 = -(ax[2] * o);
            fromLocal.M03 = b.Origin.X; fromLocal.M13 = b.Origin.Y; fromLocal.M23 = b.Origin.Z;
            return fromLocal * toLocal;
        }
        public static Transform operator *(Transform a, Transform b)
        {
            Transform r = new Transform();
            for (int i = 0; i < 4; i++)
                for (int j = 0; j < 4; j++)
                {
                    double s = 0;
                    for (int k = 0; k < 4; k++) s += a[i, k] * b[k, j];
                    r[i, j] = s;
                }
            return r;
        }
        public static Point3d operator *(Transform m, Point3d p)
        {
            double w = m.M30 * p.X + m.M31 * p.Y + m.M32 * p.Z + m.M33;
            if (w == 0) w = 1;
            return new Point3d((m.M00 * p.X + m.M01 * p.Y + m.M02 * p.Z + m.M03) / w,
                               (m.M10 * p.X + m.M11 * p.Y + m.M12 * p.Z + m.M13) / w,
                               (m.M20 * p.X + m.M21 * p.Y + m.M22 * p.Z + m.M23) / w);
        }
    }

    public partial struct Line
    {
        public Point3d From, To;
        public Line(Point3d from, Point3d to) { From = from; To = to; }
        public Line(Point3d from, Vector3d direction) { From = from; To = from + direction; }
        public static Line Unset { get { return new Line(Point3d.Unset, Point3d.Unset); } }
        public bool IsValid { get { return From.IsValid && To.IsValid && From != To; } }
        public double Length { get { return From.DistanceTo(To); } }
        public Vector3d Direction { get { return To - From; } }
        public BoundingBox BoundingBox { get { return new BoundingBox(new[] { From, To }); } }
        public Point3d PointAt(double t) { return From + t * (To - From); }
        public double ClosestParameter(Point3d p)
        {
            Vector3d d = Direction; double l = d.SquareLength;
            return l == 0 ? 0 : ((p - From) * d) / l;
        }
        public bool Transform(Transform x) { From.Transform(x); To.Transform(x); return true; }
        /// <summary>
        /// This stub returns a LineCurve, while RhinoCommon's Line.ToNurbsCurve returns a
        /// NurbsCurve.
        /// </summary>
        public LineCurve ToNurbsCurve() { return new LineCurve(this); }
        public override string ToString() { return From + " -> " + To; }
    }

    public partial class Polyline : List<Point3d>
    {
        public Polyline() { }
        public Polyline(IEnumerable<Point3d> points) : base(points) { }
    }
}
