/*
 * Produces CoLinear goals, each pulling a whole list of points toward one line, with one goal per
 * iteration cached in a list across solves. Each solve replaces the goal at the iteration index
 * with one built from the current points and strength, carrying over a non-null PIndex from the
 * goal it replaces. The cache is cleared on a new InstanceGuid, on iteration 0 when its first goal
 * has no PIndex, and when points or strength are missing. It is trimmed to the Points input's
 * branch count on the last iteration.
 */
using System;
using Grasshopper.Kernel;
using KangarooSolver;
using KangarooSolver.Goals;
using Rhino.Geometry;
using System.Collections.Generic;

namespace Kangaroo2Component.GoalComponents
{
    public class CoLinearComponent : GH_Component
    {
        public Guid Instance;
        public List<CoLinear> CoLinears = new List<CoLinear>();
        public CoLinearComponent()
            : base("CoLinear", "CoLinear", "CoLinear", "Kangaroo2", "Goals-Co") 
        { }

        public override GH_Exposure Exposure { get { return GH_Exposure.primary; } }
        public override Guid ComponentGuid { get { return new Guid("236d3928-a06f-4c60-bd2d-787691421391"); } }
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            // List access, so all points in one branch form a single goal.
            pManager.AddPointParameter("Points", "Points", "Points to make coLinear", GH_ParamAccess.list);
            pManager[0].Optional = true;

            pManager.AddNumberParameter("Strength", "Strength", "Strength", GH_ParamAccess.item, 1);
        }

        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.Register_GenericParam("CoLinear", "C", "CoLinear out");
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            if (InstanceGuid != Instance)
            {
                CoLinears.Clear();
            }
            Instance = InstanceGuid;
            List<Point3d> P = new List<Point3d>();
            double S = 0;
            if (DA.GetDataList(0, P) && DA.GetData(1, ref S))
            {
                int it = DA.Iteration;
                // A first cached goal with null PIndex clears the list so nothing stale is reused.
                if (it == 0 && CoLinears.Count > 0)
                {
                    if (CoLinears[it].PIndex == null)
                    {
                        CoLinears.Clear();
                    }
                }
                while (CoLinears.Count < it + 1)
                {
                    CoLinears.Add(new CoLinear(P, S));
                }
                if (CoLinears[it].PIndex == null)
                {
                    CoLinears[it] = new CoLinear(P, S);
                }
                else
                {
                    // PIndex moves to the new goal; only points and strength change.
                    int[] pi = CoLinears[it].PIndex;
                    CoLinears[it] = new CoLinear(P, S);
                    CoLinears[it].PIndex = pi;
                }
                // Branch count, not item count, because each iteration takes a whole branch; e.g.
                // 3 branches of 5 points give 3 goals, so 4 cached goals shrink to 3.
                int listLength = Params.Input[0].VolatileData.PathCount;
                if (it + 1 == listLength) // Last iteration, anything left in the list is extra and should be removed
                {
                    if (listLength < CoLinears.Count)
                    {
                        // If we're on the last input node - remove anything else left in the list.
                        CoLinears.RemoveRange(listLength, CoLinears.Count - listLength);
                    }
                }
                DA.SetData(0, CoLinears[it]);
            }
            else
            {
                // Missing input discards every cached goal.
                CoLinears.Clear();
            }
        }
        protected override System.Drawing.Bitmap Icon
        {
            get { return Kangaroo2Component.Properties.Resources.colinear; }
        }
    }
}
