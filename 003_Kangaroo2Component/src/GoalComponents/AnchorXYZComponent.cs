/*
 * Builds AnchorXYZ goals for the Kangaroo2 solver, one per data-access iteration, and keeps them
 * in a list that lasts between solves. Each solve replaces the goal at the current iteration index
 * with one built from the point, the three axis flags and the strength. If the earlier goal had a
 * non-null PIndex, that array is moved onto the new goal. On the last iteration the list is
 * trimmed to the Point input's item count, and a failed input read empties it.
 */
using System;
using Grasshopper.Kernel;
using KangarooSolver;
using KangarooSolver.Goals;
using Rhino.Geometry;
using System.Collections.Generic;

namespace Kangaroo2Component.GoalComponents
{
    public class AnchorXYZComponent : GH_Component
    {
        /// <summary>
        /// InstanceGuid seen on the previous solve; when it differs from the current one, GoalList
        /// is emptied before any entry is reused.
        /// </summary>
        public Guid Instance;
        /// <summary>
        /// Cached goals, where the position in the list equals DA.Iteration; they persist across
        /// solves so their PIndex can pass to the rebuilt goal.
        /// </summary>
        public List<AnchorXYZ> GoalList = new List<AnchorXYZ>();
        public AnchorXYZComponent()
            : base("AnchorXYZ", "AnchorXYZ", "Fix a point only along chosen world axes. If you need to reset the initial position, disconnect then reconnect the Point input.", "Kangaroo2", "Goals-Pt")
        { }

        public override GH_Exposure Exposure { get { return GH_Exposure.primary; } }
        public override Guid ComponentGuid { get { return new Guid("2128CDE3-9694-40B0-874C-670C89341ACD"); } }
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddPointParameter("Point", "P", "Point to anchor", GH_ParamAccess.item, Point3d.Unset);
            pManager[0].Optional = true;
            pManager.AddBooleanParameter("X", "X", "True to prevent movement in the X direction", GH_ParamAccess.item, false);
            pManager.AddBooleanParameter("Y", "Y", "True to prevent movement in the Y direction", GH_ParamAccess.item, false);
            pManager.AddBooleanParameter("Z", "Z", "True to prevent movement in the Z direction", GH_ParamAccess.item, false);
            pManager.AddNumberParameter("Strength", "Strength", "Strength", GH_ParamAccess.item, 1000);
        }

        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.Register_GenericParam("A", "A", "Anchor XYZ out");
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            if (InstanceGuid != Instance)
            {
                GoalList.Clear();
            }
            Instance = InstanceGuid;
            Point3d P = new Point3d();
            bool X = false;
            bool Y = false;
            bool Z = false;
            double S = 0;
            if (DA.GetData(0, ref P) && DA.GetData(1, ref X) && DA.GetData(2, ref Y) && DA.GetData(3, ref Z) && DA.GetData(4, ref S))
            {
                int it = DA.Iteration;
                // On the first iteration, a cached first goal with no PIndex leaves nothing to
                // carry over, so the whole cache is dropped and every goal is built fresh.
                if (it == 0 && GoalList.Count > 0)
                {
                    if (GoalList[it].PIndex == null)
                    {
                        GoalList.Clear();
                    }
                }
                // Pads the list until index it exists; e.g. 2 cached goals and it = 4 appends
                // three goals, each overwritten just below.
                while (GoalList.Count < it + 1)
                {
                    GoalList.Add(new AnchorXYZ(P, X, Y, Z, S));
                }
                if (GoalList[it].PIndex == null)
                {
                    GoalList[it] = new AnchorXYZ(P, X, Y, Z, S);
                }
                else
                {
                    // The old index array is saved before the entry is overwritten, then
                    // reattached, so only point, flags and strength change.
                    int[] pi = GoalList[it].PIndex;
                    GoalList[it] = new AnchorXYZ(P, X, Y, Z, S);
                    GoalList[it].PIndex = pi;
                }
                // The Point input's total item count is taken as the number of goals; e.g. 3
                // points and 5 cached goals cut the list to 3 when it = 2.
                int listLength = Params.Input[0].VolatileDataCount;
                if (it + 1 == listLength) // Last iteration, anything left in the list is extra and should be removed
                {
                    if (listLength < GoalList.Count)
                    {
                        // If we're on the last input node - remove anything else left in the list.
                        GoalList.RemoveRange(listLength, GoalList.Count - listLength);
                    }
                }
                DA.SetData(0, GoalList[it]);
            }
            else
            {
                // Missing input discards every cached goal, so the next successful solve has no
                // PIndex to carry over.
                GoalList.Clear();
            }
        }
        protected override System.Drawing.Bitmap Icon
        {
            get { return Kangaroo2Component.Properties.Resources.anchorxyz; }
        }
    }
}
