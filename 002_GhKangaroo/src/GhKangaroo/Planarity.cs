/*
 * Measures how far four points are from lying in one plane. It treats p1 to p3 and p2 to p4 as the
 * quad's diagonals, finds the closest points between those two infinite lines, and outputs the
 * distance between them. The distance is zero when the diagonals meet, which is exactly when the
 * four points are coplanar and the diagonals are not parallel.
 */
using System;
using Grasshopper.Kernel;
using Rhino.Geometry;

namespace GhKangaroo
{
    public class Planarity : GH_Component
    {
        public Planarity() : base("Planarity", "P", "Measure of planarity for quads", "Kangaroo", "Utility") { }

        //Set exposure
        public override GH_Exposure Exposure
        {
            get { return GH_Exposure.tertiary; }
        }

        public override Guid ComponentGuid => new Guid("9960ab92-84fa-40d9-8b03-769f83c0d4d6");

        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.Register_PointParam("Point1", "P", "Point1");
            pManager[0].Optional = false;
            pManager.Register_PointParam("Point2", "P", "Point2");
            pManager[1].Optional = false;
            pManager.Register_PointParam("Point3", "P", "Point3");
            pManager[2].Optional = false;
            pManager.Register_PointParam("Point4", "P", "Point4");
            pManager[3].Optional = false;
        }

        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.Register_DoubleParam("Height", "H", "Height of tetrahedron - zero if planar");
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            Point3d p1 = new Point3d();
            DA.GetData(0, ref p1);
            Point3d p2 = new Point3d();
            DA.GetData(1, ref p2);
            Point3d p3 = new Point3d();
            DA.GetData(2, ref p3);
            Point3d p4 = new Point3d();
            DA.GetData(3, ref p4);

            // e1 and e2 run along the diagonals and e3 joins their base points, so points on the
            // lines are p1 + s·e1 and p2 + t·e2.
            double[] e1 = new double[3];
            double[] e2 = new double[3];
            double[] e3 = new double[3];
            double[] e4 = new double[3];
            e1[0] = p3.X - p1.X;
            e2[0] = p4.X - p2.X;
            e3[0] = p1.X - p2.X;
            e1[1] = p3.Y - p1.Y;
            e2[1] = p4.Y - p2.Y;
            e3[1] = p1.Y - p2.Y;
            e1[2] = p3.Z - p1.Z;
            e2[2] = p4.Z - p2.Z;
            e3[2] = p1.Z - p2.Z;

            double d11 = e1[0] * e1[0] + e1[1] * e1[1] + e1[2] * e1[2];
            double d12 = e1[0] * e2[0] + e1[1] * e2[1] + e1[2] * e2[2];
            double d22 = e2[0] * e2[0] + e2[1] * e2[1] + e2[2] * e2[2];
            double d13 = e1[0] * e3[0] + e1[1] * e3[1] + e1[2] * e3[2];
            double d23 = e2[0] * e3[0] + e2[1] * e3[1] + e2[2] * e3[2];
            // This is the reciprocal of the 2×2 Gram determinant. It is zero for exactly parallel
            // diagonals, and then the division yields infinity and the height is not a finite
            // number.
            double det = 1.0 / (d11 * d22 - d12 * d12);

            // co1 and co2 are s and t, found by Cramer's rule so that w = e3 + s·e1 − t·e2
            // satisfies e1·w = 0 and e2·w = 0, which makes w perpendicular to both diagonals.
            double co1 = (d12 * d23 - d22 * d13) * det;
            double co2 = (d11 * d23 - d12 * d13) * det;
            double h = 0;

            for (int i = 0; i < 3; i++)
            {
                // e4 is that shortest connecting vector. For example, p1 (0,0,0), p2 (1,0,0), p3
                // (1,1,0) and p4 (0,1,1) give co1 0.5, co2 1/3, e4 (−1/6, 1/6, −1/3) and a height
                // of √(1/6) ≈ 0.408.
                e4[i] = e3[i] + co1 * e1[i] - co2 * e2[i];
                h += e4[i] * e4[i];
            }
            double height = Math.Sqrt(h);
            DA.SetData(0, height);
        }

        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Properties.Resources.planar;
            }
        }
    }
}
