/*
 * Produces ClampAngle goals that keep the angle between two lines inside a lower and upper bound,
 * one goal per iteration, cached in a list across solves. Each solve replaces the goal at the
 * iteration index with one built from the current lines, limits and strength, and passes on the
 * old goal's PIndex when it is non-null. The cache is cleared on a new InstanceGuid, on iteration
 * 0 when its first goal has no PIndex, and when any input is missing. On the last iteration it is
 * trimmed to LineA's item count.
 */
using System;
using Grasshopper.Kernel;
using KangarooSolver;
using KangarooSolver.Goals;
using Rhino.Geometry;
using System.Collections.Generic;

namespace Kangaroo2Component.GoalComponents
{
    public class ClampAngleComponent : GH_Component
    {
        public Guid Instance;
        /// <summary>
        /// Cached goals indexed by DA.Iteration.
        /// </summary>
        public List<ClampAngle> Angles = new List<ClampAngle>();
        public ClampAngleComponent()
            : base("ClampAngle", "ClampAngle", "Keep an angle between 2 lines within a given range", "Kangaroo2", "Goals-Angle") 
        { }

        public override GH_Exposure Exposure { get { return GH_Exposure.primary; } }
        public override Guid ComponentGuid { get { return new Guid("D228945D-3133-412F-9283-D2AC418E82A2"); } }
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddLineParameter("LineA", "LineA", "First line segment", GH_ParamAccess.item, Line.Unset);
            pManager[0].Optional = true;

            pManager.AddLineParameter("LineB", "LineB", "Second line segment", GH_ParamAccess.item, Line.Unset);
            pManager[1].Optional = true;

            // UpperLimit is registered before LowerLimit, so index 2 feeds U and index 3 feeds L;
            // defaults give a range of π/4 to π/2.
            pManager.AddNumberParameter("UpperLimit", "Upper", "Maximum allowed angle in radians", GH_ParamAccess.item, Math.PI / 2);
            pManager.AddNumberParameter("LowerLimit", "Lower", "Minimum allowed angle in radians", GH_ParamAccess.item, Math.PI / 4);
            pManager.AddNumberParameter("Strength", "Strength", "Strength", GH_ParamAccess.item, 1);
        }

        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.Register_GenericParam("ClampAngle", "C", "ClampAngle out");
        }



        protected override void SolveInstance(IGH_DataAccess DA)
        {
            if (InstanceGuid != Instance)
            {
                Angles.Clear();
            }
            Instance = InstanceGuid;
            Line LA = new Line();
            Line LB = new Line();
            double U = 0;
            double L = 0;
            double S = 0;
            if (DA.GetData(0, ref LA) && DA.GetData(1, ref LB) && DA.GetData(2, ref U) && DA.GetData(3, ref L) && DA.GetData(4, ref S))
            {
                int it = DA.Iteration;
                // A first cached goal with no PIndex has nothing to preserve, so all entries are
                // rebuilt from scratch.
                if (it == 0 && Angles.Count > 0)
                {
                    if (Angles[it].PIndex == null)
                    {
                        Angles.Clear();
                    }
                }
                // Ensures index it exists before it is replaced.
                while (Angles.Count < it + 1)
                {
                    Angles.Add(new ClampAngle(LA, LB, U, L, S));
                }
                if (Angles[it].PIndex == null)
                {
                    Angles[it] = new ClampAngle(LA, LB, U, L, S);
                }
                else
                {
                    // The old index array is kept so the replacement differs only in lines, limits
                    // and strength.
                    int[] pi = Angles[it].PIndex;
                    Angles[it] = new ClampAngle(LA, LB, U, L, S);
                    Angles[it].PIndex = pi;
                }
                // LineA's item count is the goal count; e.g. 3 lines and 6 cached goals drop the
                // last 3 at it = 2.
                int listLength = Params.Input[0].VolatileDataCount;
                if (it + 1 == listLength) // Last iteration, anything left in the list is extra and should be removed
                {
                    if (listLength < Angles.Count)
                    {
                        // If we're on the last input node - remove anything else left in the list.
                        Angles.RemoveRange(listLength, Angles.Count - listLength);
                    }
                }
                DA.SetData(0, Angles[it]);
            }
            else
            {
                // Missing input empties the cache.
                Angles.Clear();
            }
        }
        protected override System.Drawing.Bitmap Icon
        {
            get { return Kangaroo2Component.Properties.Resources.angleclamp; }
        }
    }
}
