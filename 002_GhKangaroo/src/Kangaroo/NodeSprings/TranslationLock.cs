/*
 * Pairs two points into a KTLock object for Kangaroo's force objects input. The object is emitted
 * only when both points are read.
 */
using System;
using Grasshopper.Kernel;
using Kangaroo.NodeClass;
using Rhino.Geometry;

namespace Kangaroo.NodeSprings
{
    public class TranslationLock : GH_Component
    {
        public TranslationLock() : base("TranslationLock", "TransLock", "Link 2 particles so they always maintain the same translation from each other", "Kangaroo", "Forces") { }

        //Set exposure
        public override GH_Exposure Exposure
        {
            get { return GH_Exposure.secondary; }
        }

        public override Guid ComponentGuid => new Guid("48f6b338-6eee-487f-8dec-128bfd58cffe");

        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddPointParameter("Point1", "P1", "First point", GH_ParamAccess.item);
            pManager.AddPointParameter("Point2", "P2", "Second point", GH_ParamAccess.item);
        }

        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.Register_GenericParam("TranslationLock", "T", "Connect to force objects input of Kangaroo");
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            Point3d Point1 = new Point3d();
            Point3d Point2 = new Point3d();

            // If either point is missing, nothing is set and the default origin points are never
            // passed on.
            if (DA.GetData(0, ref Point1) && DA.GetData(1, ref Point2))
            {
                // The points go in input order, which KTLock may use to tell the two particles
                // apart.
                KTLock Lock = new KTLock(Point1, Point2);
                DA.SetData(0, Lock);
            }
        }

        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return GhKangaroo.Properties.Resources.translock;
            }
        }
    }
}
