/*
 * Produces AngleMultiple goals that pull the angle between two lines toward a whole multiple of
 * Factor, one goal per iteration, held in a list across solves. Reuse runs in a fixed order: clear
 * on a new InstanceGuid, clear on iteration 0 if the first cached goal has no PIndex, pad to the
 * iteration index, then replace the entry while carrying over any PIndex. The list is trimmed to
 * LineA's item count on the last iteration, and missing data on any of the four inputs empties it.
 */
using System;
using Grasshopper.Kernel;
using KangarooSolver;
using KangarooSolver.Goals;
using Rhino.Geometry;
using System.Collections.Generic;

namespace Kangaroo2Component.GoalComponents
{
    public class AngleSnapComponent : GH_Component
    {
        /// <summary>
        /// Previous InstanceGuid; compared at the start of each solve to decide whether the cache
        /// still belongs to this instance.
        /// </summary>
        public Guid Instance;
        /// <summary>
        /// Cached goals whose list position matches DA.Iteration.
        /// </summary>
        public List<AngleMultiple> AngleSnaps = new List<AngleMultiple>();
        public AngleSnapComponent()
            : base("AngleSnap", "AS", "Snap the angle between 2 lines to the closest whole number multiple of a given value", "Kangaroo2", "Goals-Angle") 
        { }

        public override GH_Exposure Exposure { get { return GH_Exposure.primary; } }
        public override Guid ComponentGuid { get { return new Guid("C5CA5C17-3D7C-4848-B994-A7406DC519ED"); } }
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddLineParameter("LineA", "LineA", "First line segment", GH_ParamAccess.item, Line.Unset);
            pManager[0].Optional = true;

            pManager.AddLineParameter("LineB", "LineB", "Second line segment", GH_ParamAccess.item, Line.Unset);
            pManager[1].Optional = true;

            // Default π/4 gives targets 0, π/4, π/2, 3π/4 and so on.
            pManager.AddNumberParameter("Factor", "Factor", "Angle will become an integer multiple of this value (in radians)", GH_ParamAccess.item, Math.PI / 4);
            pManager[2].Optional = true;

            pManager.AddNumberParameter("Strength", "Strength", "Strength", GH_ParamAccess.item, 1);
        }

        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.Register_GenericParam("Angle", "A", "Angle out");
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            if (InstanceGuid != Instance)
            {
                AngleSnaps.Clear();
            }
            Instance = InstanceGuid;
            Line LA = new Line();
            Line LB = new Line();
            double F = 0;
            double S = 0;
            if (DA.GetData(0, ref LA) && DA.GetData(1, ref LB) && DA.GetData(2, ref F) && DA.GetData(3, ref S))
            {
                int it = DA.Iteration;
                if (it == 0 && AngleSnaps.Count > 0)
                {
                    if (AngleSnaps[it].PIndex == null)
                    {
                        AngleSnaps.Clear();
                    }
                }
                // Appends goals until index it exists; these are replaced right after.
                while (AngleSnaps.Count < it + 1)
                {
                    AngleSnaps.Add(new AngleMultiple(LA, LB, F, S));
                }
                if (AngleSnaps[it].PIndex == null)
                {
                    AngleSnaps[it] = new AngleMultiple(LA, LB, F, S);
                }
                else
                {
                    // PIndex is saved before the entry is overwritten and reattached, so the new
                    // goal keeps the previous index data.
                    int[] pi = AngleSnaps[it].PIndex;
                    AngleSnaps[it] = new AngleMultiple(LA, LB, F, S);
                    AngleSnaps[it].PIndex = pi;
                }
                // LineA's item count is taken as the goal count; e.g. 2 lines and 4 cached goals
                // leave 2 after the last iteration.
                int listLength = Params.Input[0].VolatileDataCount;
                if (it + 1 == listLength) // Last iteration, anything left in the list is extra and should be removed
                {
                    if (listLength < AngleSnaps.Count)
                    {
                        // If we're on the last input node - remove anything else left in the list.
                        AngleSnaps.RemoveRange(listLength, AngleSnaps.Count - listLength);
                    }
                }
                DA.SetData(0, AngleSnaps[it]);
            }
            else
            {
                // Any missing input drops every cached goal.
                AngleSnaps.Clear();
            }
        }
        protected override System.Drawing.Bitmap Icon
        {
            get { return Kangaroo2Component.Properties.Resources.anglesnap; }
        }
    }
}
