/*
 * Wraps its inputs into a new Bomb goal on every solve and keeps no state between solves. Output
 * is set only when all five inputs return data, Reset included; otherwise nothing is written.
 */
using System;
using Grasshopper.Kernel;
using KangarooSolver;
using KangarooSolver.Goals;
using Rhino.Geometry;
using System.Collections.Generic;

namespace Kangaroo2Component.GoalComponents
{
    public class BombComponent : GH_Component
    {
        public BombComponent()
            : base("Bomb", "B", "Causes an explosion after a given number of iterations", "Kangaroo2", "Goals-Pt")
        { }

        public override GH_Exposure Exposure { get { return GH_Exposure.primary; } }
        public override Guid ComponentGuid { get { return new Guid("2F3FD2E9-2CC4-47BE-AF5A-2F3916F76A92"); } }
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddPointParameter("Location", "Location", "The point which will be the center of the explosion", GH_ParamAccess.item);
            pManager[0].Optional = true;
            // List access, so a single Bomb receives every point in the branch rather than one
            // goal per point.
            pManager.AddPointParameter("Points", "Points", "The points which will be affected by the explosion", GH_ParamAccess.list);
            pManager[1].Optional = true;
            // Counted in solver iterations; the default is 100.
            pManager.AddIntegerParameter("DetonationTime", "Detonation", "The solver iteration at which the explosion will occur", GH_ParamAccess.item, 100);
            pManager.AddNumberParameter("Strength", "Strength", "Strength", GH_ParamAccess.item, 5);
            // Has no default and is not optional, so it must be connected before any Bomb is
            // produced.
            pManager.AddBooleanParameter("Reset", "Reset", "Connect this to the same button you have connected to the Solver component reset input", GH_ParamAccess.item);
        }

        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.Register_GenericParam("Bomb", "B", "Bomb Goal");
        }



        protected override void SolveInstance(IGH_DataAccess DA)
        {
            Point3d L = new Point3d();
            List<Point3d> Points = new List<Point3d>();
            int T = 0;
            double S = 0;
            bool R = false;
            if (DA.GetData(0, ref L) && DA.GetDataList(1, Points) && DA.GetData(2, ref T) && DA.GetData(3, ref S) && DA.GetData(4, ref R))
            {
                // Built fresh each solve, so nothing from an earlier Bomb is carried over.
                DA.SetData(0, new Bomb(L, Points, T, S));
            }
        }
        protected override System.Drawing.Bitmap Icon
        {
            get { return Kangaroo2Component.Properties.Resources.bomb2; }
        }
    }
}
