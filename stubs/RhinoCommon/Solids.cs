// Stand-in for the Rhino host SDK (RhinoCommon): sphere, box and area centroid, computed for real.
// Only what the project's files call.
using System;
using System.Linq;

namespace Rhino.Geometry
{
    public partial struct Sphere
    {
        public Point3d Center;
        public double Radius;
        public Sphere(Point3d center, double radius) { Center = center; Radius = radius; }
        /// <summary>The point on the sphere along the ray from the centre through p.</summary>
        public Point3d ClosestPoint(Point3d testPoint)
        {
            Vector3d d = testPoint - Center;
            return d.Unitize() ? Center + Radius * d : Center + new Vector3d(0, 0, Radius);
        }
    }

    public partial struct Box
    {
        public Plane Plane;
        public Interval X, Y, Z;
        public Box(Plane basePlane, Interval xSize, Interval ySize, Interval zSize) { Plane = basePlane; X = xSize; Y = ySize; Z = zSize; }
        /// <summary>0-3 counter-clockwise on the bottom (X0Y0, X1Y0, X1Y1, X0Y1), 4-7 above them on the top.</summary>
        public Point3d[] GetCorners()
        {
            Box b = this;
            Func<double, double, double, Point3d> P = (x, y, z) => b.Plane.PointAt(x, y, z);
            return new[] { P(X.T0, Y.T0, Z.T0), P(X.T1, Y.T0, Z.T0), P(X.T1, Y.T1, Z.T0), P(X.T0, Y.T1, Z.T0),
                           P(X.T0, Y.T0, Z.T1), P(X.T1, Y.T0, Z.T1), P(X.T1, Y.T1, Z.T1), P(X.T0, Y.T1, Z.T1) };
        }
        /// <summary>Six planar faces; edges: bottom loop 0-1-2-3, top loop 4-5-6-7, then the uprights 0-4, 1-5, 2-6, 3-7.</summary>
        public Brep ToBrep()
        {
            Point3d[] c = GetCorners();
            Brep b = new Brep();
            foreach (int[] f in new[] { new[] { 0, 3, 2, 1 }, new[] { 4, 5, 6, 7 }, new[] { 0, 1, 5, 4 }, new[] { 1, 2, 6, 5 }, new[] { 2, 3, 7, 6 }, new[] { 3, 0, 4, 7 } })
                b.m_faces.Add(new BrepFace(null, f.Select(i => c[i]).ToArray()));
            for (int i = 0; i < 4; i++) b.AddEdge(c[i], c[(i + 1) % 4]);
            for (int i = 0; i < 4; i++) b.AddEdge(c[4 + i], c[4 + (i + 1) % 4]);
            for (int i = 0; i < 4; i++) b.AddEdge(c[i], c[i + 4]);
            for (int i = 0; i < 12; i++) b.m_edgeUse[i] = 2;
            return b;
        }
    }

    public partial class AreaMassProperties
    {
        public Point3d Centroid { get; private set; }
        /// <summary>Area centroid of a closed planar polyline (triangle fan weighted by signed area); null if open.</summary>
        public static AreaMassProperties Compute(Curve closedPlanarCurve)
        {
            if (closedPlanarCurve == null || !closedPlanarCurve.IsClosed) return null;
            Point3d[] p = closedPlanarCurve.m_pts;
            Vector3d n = Brep.Normal(p);
            if (!n.Unitize()) return null;
            double area = 0; Vector3d sum = Vector3d.Zero;
            for (int i = 1; i + 1 < p.Length; i++)
            {
                double a = Vector3d.CrossProduct(p[i] - p[0], p[i + 1] - p[0]) * n;
                area += a; sum += a * (Vector3d)((p[0] + p[i] + p[i + 1]) / 3);
            }
            return new AreaMassProperties { Centroid = (Point3d)(sum / area) };
        }
    }
}
