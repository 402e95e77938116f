/*
 * Produces ClampLength goals from the end points of input curves, one per iteration, kept in a
 * list between solves. Unlike the sibling components, an existing goal is updated in place: its
 * limits, stiffness and point positions are overwritten and the same object is output again. New
 * goals are appended only when the iteration index is beyond the list. The list is trimmed to the
 * Line input's item count on the last iteration and emptied when any input is missing.
 */
using System;
using Grasshopper.Kernel;
using KangarooSolver;
using KangarooSolver.Goals;
using Rhino.Geometry;
using System.Collections.Generic;

namespace Kangaroo2Component.GoalComponents
{
    public class ClampLengthComponent : GH_Component
    {
        public Guid Instance;
        /// <summary>
        /// Goal objects reused across solves, positioned by DA.Iteration.
        /// </summary>
        public List<ClampLength> Clamps = new List<ClampLength>();
        public ClampLengthComponent()
            : base("ClampLength", "ClampLength", "Keep length within given bounds", "Kangaroo2", "Goals-Lin")
        { }

        public override GH_Exposure Exposure { get { return GH_Exposure.primary; } }
        public override Guid ComponentGuid { get { return new Guid("0822CF4A-BE2E-4352-AED2-DAD197F0611E"); } }
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            // Any curve is accepted but only its start and end points are used, so an arc acts as
            // the straight span between its ends.
            pManager.AddCurveParameter("Line", "Line", "Line", GH_ParamAccess.item);
            pManager[0].Optional = true;
            pManager.AddNumberParameter("LowerLimit", "LowerLimit", "Length will be kept above this length", GH_ParamAccess.item, 0);
            pManager[1].Optional = true;
            pManager.AddNumberParameter("UpperLimit", "UpperLimit", "Length will be kept below this length", GH_ParamAccess.item, 10);
            pManager[2].Optional = true;
            pManager.AddNumberParameter("Strength", "Strength", "Strength", GH_ParamAccess.item, 1);
        }

        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.Register_GenericParam("Clamp", "C", "Clamp");
        }



        protected override void SolveInstance(IGH_DataAccess DA)
        {
            if (InstanceGuid != Instance)
            {
                Clamps.Clear();
            }
            Instance = InstanceGuid;
            Curve Li = null;
            double L = 0;
            double U = 0;
            double S = 0;
            if (DA.GetData(0, ref Li) && DA.GetData(1, ref L) && DA.GetData(2, ref U) && DA.GetData(3, ref S))
            {
                Point3d A = Li.PointAtStart;
                Point3d B = Li.PointAtEnd;
                int it = DA.Iteration;
                // Only appends when index it is missing; existing goals are kept as the same
                // objects.
                while (Clamps.Count < it + 1)
                {
                    Clamps.Add(new ClampLength(A, B, U, L, S));
                }
                // Reference to the cached object, so the assignments below change the goal stored
                // in the list.
                ClampLength G = Clamps[it];
                G.Upper = U;
                G.Lower = L;
                G.Stiffness = S;
                // Point positions refreshed so the goal follows moved geometry.
                G.PPos = new Point3d[] { A, B };
                DA.SetData(0, G);
                // Setting the output before trimming is fine: the trim only removes indices from
                // listLength up, and it is below listLength.
                int listLength = Params.Input[0].VolatileDataCount;
                if (it + 1 == listLength) // Last iteration, anything left in the list is extra and should be removed
                {
                    if (listLength < Clamps.Count)
                    {
                        // If we're on the last input node - remove anything else left in the list.
                        Clamps.RemoveRange(listLength, Clamps.Count - listLength);
                    }
                }

            }
            else
            {
                // Any missing input drops all cached goals.
                Clamps.Clear();
            }
        }
        protected override System.Drawing.Bitmap Icon
        {
            get { return Kangaroo2Component.Properties.Resources.clamp; }
        }
    }
}
