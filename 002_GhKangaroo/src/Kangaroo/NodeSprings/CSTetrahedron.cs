/*
 * Gathers four vertex positions, Poisson's ratio and Young's modulus into a KTet constant strain
 * tetrahedron for Kangaroo's force objects input. Reading stops at the first input that fails, and
 * no element is output unless all six are read.
 */
using System;
using Grasshopper.Kernel;
using Kangaroo.NodeClass;
using Rhino.Geometry;

namespace Kangaroo.NodeSprings
{
    public class CSTetrahedron : GH_Component
    {
        public CSTetrahedron() : base("TetrahedralElement", "TetFE", "A constant strain tetrahedral finite element", "Kangaroo", "Forces") { }

        //Set exposure
        public override GH_Exposure Exposure
        {
            get { return GH_Exposure.secondary; }
        }

        public override Guid ComponentGuid => new Guid("b78040d8-c29b-42fc-9971-40842aaedfb0");

        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddPointParameter("Vertex0", "V0", "Vertex 0 of the tetrahedron", GH_ParamAccess.item);
            pManager.AddPointParameter("Vertex1", "V1", "Vertex 1 of the tetrahedron", GH_ParamAccess.item);
            pManager.AddPointParameter("Vertex2", "V2", "Vertex 2 of the tetrahedron", GH_ParamAccess.item);
            pManager.AddPointParameter("Vertex3", "V3", "Vertex 3 of the tetrahedron", GH_ParamAccess.item);
            // The −1 to 0.5 range in the description is not checked here; any value reaches KTet
            // as entered.
            pManager.AddNumberParameter("PoissonsRatio", "PR", "Poissons ratio - should be between -1 and 0.5", GH_ParamAccess.item, 0.3);
            pManager.AddNumberParameter("YoungsModulus", "E", "Young's modulus", GH_ParamAccess.item, 1000);
        }

        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.Register_GenericParam("TetrahedralElement", "Tet", "Connect to force objects input of Kangaroo");
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            Point3d P0 = new Point3d();
            Point3d P1 = new Point3d();
            Point3d P2 = new Point3d();
            Point3d P3 = new Point3d();
            double poisson = 0;
            double Young = 0;

            // Because of short-circuit evaluation, the first failed GetData skips the remaining
            // reads and leaves the output empty for this solve.
            if (DA.GetData(0, ref P0) && DA.GetData(1, ref P1) && DA.GetData(2, ref P2) && DA.GetData(3, ref P3) && DA.GetData(4, ref poisson) && DA.GetData(5, ref Young))
            {
                // KTet takes Young's modulus before Poisson's ratio, the reverse of the input
                // order, so swapping them here would silently exchange the two material values.
                KTet tet = new KTet(P0, P1, P2, P3, Young, poisson);
                DA.SetData(0, tet);
            }
        }

        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return GhKangaroo.Properties.Resources.tet;
            }
        }
    }
}
