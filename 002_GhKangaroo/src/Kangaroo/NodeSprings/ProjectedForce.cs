/*
 * Packs two points and a vector into a KProj force object for Kangaroo's force objects input. It
 * emits the object only when all three inputs are read.
 */
using System;
using Grasshopper.Kernel;
using Rhino.Geometry;
using Kangaroo.NodeClass;

namespace Kangaroo.NodeSprings
{
    public class ProjectedForce : GH_Component
    {
        public ProjectedForce() : base("ProjectedForce", "ProjectedForce", "A force between 2 points, with a magnitude such that its projection onto a given vector remains constant", "Kangaroo", "Forces") { }

        //Set exposure
        public override GH_Exposure Exposure
        {
            get { return GH_Exposure.secondary; }
        }

        public override Guid ComponentGuid => new Guid("d1ce13b4-297e-4a28-9ff3-7b5de4950865");

        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddPointParameter("Point1", "P1", "First point", GH_ParamAccess.item);
            pManager.AddPointParameter("Point2", "P2", "Second point", GH_ParamAccess.item);
            pManager.AddVectorParameter("Vector", "V", "Vector", GH_ParamAccess.item);
        }

        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.Register_GenericParam("ProjectedForce", "PF", "Connect to force objects input of Kangaroo");
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            Point3d Point1 = new Point3d();
            Point3d Point2 = new Point3d();
            Vector3d Vector = new Vector3d();

            // All three reads must succeed; otherwise nothing is set and the default empty point
            // and zero vector are never passed on.
            if (DA.GetData(0, ref Point1) && DA.GetData(1, ref Point2) && DA.GetData(2, ref Vector))
            {
                // The vector goes to KProj exactly as read, without being normalized or checked
                // for zero length here.
                KProj Proj = new KProj(Point1, Point2, Vector);
                DA.SetData(0, Proj);
            }
        }

        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return GhKangaroo.Properties.Resources.projected;
            }
        }
    }
}
