/*
 * Reads four points and outputs the signed angle between two triangles that share the edge P1–P2,
 * in radians from -π to π. The tips become unit directions from P1, and cross products with the
 * edge give one normal per triangle. Math.Atan2 of the sine and cosine parts between those normals
 * gives the angle. If any input is missing, nothing is output.
 */
using System;
using Grasshopper.Kernel;
using Rhino.Geometry;
using KangarooSolver;


namespace GhKangaroo
{
    public class FoldAngle : GH_Component
    {
        public FoldAngle() : base("FoldAngle", "FoldAngle", "Measure the current angle between two triangles about their common edge", "Kangaroo", "Utility") { }

        public override GH_Exposure Exposure
        {
            get { return GH_Exposure.tertiary; }
        }
        public override Guid ComponentGuid
        {
            get { return new Guid("2af1f7ef-7321-4193-b4be-e97410eb9905"); }
        }
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.Register_PointParam("P1", "P1", "Start of the common edge shared by both triangles", GH_ParamAccess.item);
            pManager.Register_PointParam("P2", "P2", "End of the common edge shared by both triangles", GH_ParamAccess.item);
            pManager.Register_PointParam("P3", "P3", "Tip of first triangle", GH_ParamAccess.item);
            pManager.Register_PointParam("P4", "P4", "Tip of second triangle", GH_ParamAccess.item);
        }
        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.Register_DoubleParam("Angle", "A", "Angle between the triangles");
        }
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            Point3d ApointRh = new Point3d();
            Point3d ApointRh2 = new Point3d();
            Point3d ApointRh3 = new Point3d();
            Point3d ApointRh4 = new Point3d();

            // All four points must be read; if any GetData call fails, the output stays empty.
            if (DA.GetData(0, ref ApointRh) && DA.GetData(1, ref ApointRh2) && DA.GetData(2, ref ApointRh3) && DA.GetData(3, ref ApointRh4))
            {              
                double[] a = new double[3], b = new double[3], c = new double[3], d = new double[3];
                double[] e = new double[3], f = new double[3], g = new double[3];
                double[] h = new double[3], i = new double[3], j = new double[3];
                double[] k = new double[3], l = new double[3], n = new double[3];

                a[0] = ApointRh.X; a[1] = ApointRh.Y; a[2] = ApointRh.Z; b[0] = ApointRh2.X; b[1] = ApointRh2.Y; b[2] = ApointRh2.Z;
                c[0] = ApointRh3.X; c[1] = ApointRh3.Y; c[2] = ApointRh3.Z; d[0] = ApointRh4.X; d[1] = ApointRh4.Y; d[2] = ApointRh4.Z;

                // e is the edge from P1 to P2, and f and g are the two tips relative to P1.
                for (int ii = 0; ii < 3; ii++)
                {
                     e[ii] = b[ii] - a[ii];
                     f[ii] = c[ii] - a[ii];
                     g[ii] = d[ii] - a[ii];
                 }

                // If two points coincide, the vector has zero length, so the scale here is
                // infinite and the components below become NaN; the angle then comes out NaN.
                double le = Math.Sqrt(e[0]* e[0]+ e[1]* e[1]+ e[2]* e[2]);
                double ie = 1.0 / le;
                double lf = 1.0 / Math.Sqrt(f[0]* f[0] + f[1]* f[1] + f[2]* f[2]);
                double lg = 1.0 / Math.Sqrt(g[0]* g[0] + g[1]* g[1] + g[2]* g[2]);

                for (int jj = 0; jj < 3; jj++)
                {
                    h[jj] = e[jj] * ie;
                    i[jj] = f[jj] * lf;
                    j[jj] = g[jj] * lg;
                }
                // k = h × i and l = j × h are the two face normals, left unnormalised. Because l
                // takes its operands in reverse order, both normals point the same way when the
                // triangles lie flat on opposite sides of the edge.
                k[0] =  (h[1] * i[2] - h[2] * i[1]); k[1] =  (h[2] * i[0] - h[0] * i[2]); k[2] = (h[0] * i[1] - h[1] * i[0]);
                l[0] =  (j[1] * h[2] - j[2] * h[1]); l[1] =  (j[2] * h[0] - j[0] * h[2]); l[2] =  (j[0] * h[1] - j[1] * h[0]);
                // n = h × k lies in the first triangle's plane, perpendicular to the edge. It has
                // the same length as k because h is a unit vector perpendicular to k.
                n[0] = (h[1] * k[2] - h[2] * k[1]); n[1] = (h[2] * k[0] - h[0] * k[2]); n[2] = (h[0] * k[1] - h[1] * k[0]);

                double x = n[0] * l[0] + n[1] * l[1] + n[2] * l[2];
                double dd = k[0] * l[0] + k[1] * l[1] + k[2] * l[2];
                
                // x and dd share the positive factor |k|·|l|, which atan2 ignores. Example: P1
                // (0,0,0), P2 (1,0,0), P3 (0,1,0). P4 (0,-1,0) gives k = l = (0,0,1), so the angle
                // is 0. P4 (0,0,1) gives l = (0,1,0), x = -1, dd = 0, so -π/2. P4 (0,0,-1) gives
                // +π/2. A tip collinear with the edge, but not at P1, zeroes k or l, and
                // Math.Atan2(0, 0) returns 0.
                double angle =  Math.Atan2(x, dd); 
                DA.SetData(0, angle);
            }
        }
        protected override System.Drawing.Bitmap Icon
        {
            get { return GhKangaroo.Properties.Resources.foldangle; }
        }
    }
}
