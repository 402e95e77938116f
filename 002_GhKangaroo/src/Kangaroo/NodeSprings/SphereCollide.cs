/*
 * Passes a whole list of sphere centers and one shared radius into a single KSphereCollide object
 * for Kangaroo's force objects input. One object covers every center in the list rather than one
 * per pair, and it is output only when both inputs are read.
 */
using System;
using System.Collections.Generic;
using Grasshopper.Kernel;
using Kangaroo.NodeClass;
using Rhino.Geometry;

namespace Kangaroo.NodeSprings
{
    public class SphereCollide : GH_Component
    {
        public SphereCollide() : base("SphereCollide", "SC", "Collision between many spheres, optimized for speed", "Kangaroo", "Forces") { }

        //Set exposure
        public override GH_Exposure Exposure
        {
            get { return GH_Exposure.secondary; }
        }

        public override Guid ComponentGuid => new Guid("c3309eba-c469-4e31-81dd-0f88780d811e");

        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddPointParameter("Centers", "C", "List of sphere centers", GH_ParamAccess.list);
            // Radius is per sphere, so centers aim to be 2·Radius apart; the default of 1 gives a
            // spacing of 2 units.
            pManager.AddNumberParameter("Radius", "R", "The sphere centers will try and stay twice this distance apart", GH_ParamAccess.item, 1);
        }

        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.Register_GenericParam("SphereCollide", "S", "Connect to force objects input of Kangaroo");
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            List<Point3d> Centers = new List<Point3d>();
            double Radius = 0;

            // The list and the radius must both be read before any collision object is made.
            if (DA.GetDataList(0, Centers) && DA.GetData(1, ref Radius))
            {
                KSphereCollide coll = new KSphereCollide(Centers, Radius);
                DA.SetData(0, coll);
            }
        }

        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return GhKangaroo.Properties.Resources.spherecollide;
            }
        }
    }
}
