/*
 * Makes a Coincident goal from two points and a strength on each solve, keeping no state between
 * solves. Output is set only when all three inputs return data; otherwise nothing is written.
 */
using System;
using Grasshopper.Kernel;
using KangarooSolver;
using KangarooSolver.Goals;
using Rhino.Geometry;

namespace Kangaroo2Component.GoalComponents
{
    public class CoincidentComponent : GH_Component
    {
        public CoincidentComponent()
            : base("Coincident", "C", "Equivalent to a zero length constraint between a pair of points", "Kangaroo2", "Goals-Pt")
        { }

        public override GH_Exposure Exposure { get { return GH_Exposure.primary; } }
        public override Guid ComponentGuid { get { return new Guid("C955CF0A-2294-423D-BF1A-FC5CBA5D2103"); } }
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddPointParameter("Point0", "P0", "Point 0", GH_ParamAccess.item);
            pManager[0].Optional = true;
            pManager.AddPointParameter("Point1", "P1", "Point 1", GH_ParamAccess.item);
            pManager[1].Optional = true;
            // Default strength 100.
            pManager.AddNumberParameter("Strength", "Strength", "Strength", GH_ParamAccess.item, 100);
        }

        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.Register_GenericParam("Coincident", "C", "Coincident");
        }



        protected override void SolveInstance(IGH_DataAccess DA)
        {
            Point3d P0 = new Point3d();
            Point3d P1 = new Point3d();
            double S = 0;
            if (DA.GetData(0, ref P0) && DA.GetData(1, ref P1) && DA.GetData(2, ref S))
            {
                // A fresh goal every solve, so nothing from earlier solves carries over.
                DA.SetData(0, new Coincident(P0, P1, S));
            }
        }
        protected override System.Drawing.Bitmap Icon
        {
            get { return Kangaroo2Component.Properties.Resources.coincident; }
        }
    }
}
