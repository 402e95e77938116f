/*
 * Gathers three vertex positions, Poisson's ratio and Young's modulus into a KTri constant strain
 * triangle for Kangaroo's force objects input. It outputs the element only when all five inputs
 * are read.
 */
using System;
using Grasshopper.Kernel;
using Kangaroo.NodeClass;
using Rhino.Geometry;

namespace Kangaroo.NodeSprings
{
    public class CSTriangle : GH_Component
    {
        public CSTriangle() : base("TriangularElement", "TriFE", "A constant strain triangular finite element", "Kangaroo", "Forces") { }

        //Set exposure
        public override GH_Exposure Exposure
        {
            get { return GH_Exposure.secondary; }
        }

        public override Guid ComponentGuid => new Guid("58d28bf2-cbfc-4418-be44-aa001b289030");

        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddPointParameter("Vertex0", "V0", "Vertex 0 of the triangle", GH_ParamAccess.item);
            pManager.AddPointParameter("Vertex1", "V1", "Vertex 1 of the triangle", GH_ParamAccess.item);
            pManager.AddPointParameter("Vertex2", "V2", "Vertex 2 of the triangle", GH_ParamAccess.item);
            // The stated −1 to 0.5 range is advisory; no check is made here before the value is
            // passed on.
            pManager.AddNumberParameter("PoissonsRatio", "PR", "Poissons ratio - should be between -1 and 0.5", GH_ParamAccess.item, 0.3);
            pManager.AddNumberParameter("YoungsModulus", "E", "Young's modulus", GH_ParamAccess.item, 1000);
        }

        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.Register_GenericParam("TriangularElement", "Tri", "Connect to force objects input of Kangaroo");
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            Point3d P0 = new Point3d();
            Point3d P1 = new Point3d();
            Point3d P2 = new Point3d();
            double poisson = 0;
            double Young = 0;

            // A failed read ends the chain at once, so a missing vertex or number leaves the
            // output empty rather than using the zero defaults above.
            if (DA.GetData(0, ref P0) && DA.GetData(1, ref P1) && DA.GetData(2, ref P2) && DA.GetData(3, ref poisson) && DA.GetData(4, ref Young))
            {
                // The modulus comes before the ratio in KTri's arguments, the opposite of the
                // input order.
                KTri tri = new KTri(P0, P1, P2, Young, poisson);
                DA.SetData(0, tri);
            }
        }

        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return GhKangaroo.Properties.Resources.trife;
            }
        }
    }
}
