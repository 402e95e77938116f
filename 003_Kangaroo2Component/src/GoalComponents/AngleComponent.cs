/*
 * Produces Angle goals between two line segments, one per iteration, cached in a list kept between
 * solves. The rest angle comes from the RestAngle input when given, otherwise from the lines'
 * current directions. Each solve replaces the goal at the iteration index with a fresh one from
 * the current inputs, keeping a previous non-null PIndex. The list is trimmed to LineA's item
 * count on the last iteration and emptied when LineA, LineB or Strength give no data.
 */
using System;
using Grasshopper.Kernel;
using KangarooSolver;
using KangarooSolver.Goals;
using Rhino.Geometry;
using System.Collections.Generic;

namespace Kangaroo2Component.GoalComponents
{
    public class AngleComponent : GH_Component
    {
        /// <summary>
        /// InstanceGuid from the previous solve; a mismatch clears Angles.
        /// </summary>
        public Guid Instance;
        public List<Angle> Angles = new List<Angle>();
        public AngleComponent()
            : base("Angle", "Angle", "Angle", "Kangaroo2", "Goals-Angle") 
        { }

        public override GH_Exposure Exposure { get { return GH_Exposure.primary; } }
        public override Guid ComponentGuid { get { return new Guid("f5f95b51-7431-4e80-a32f-d33e5dee53a5"); } }
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddLineParameter("LineA", "LineA", "First line segment", GH_ParamAccess.item, Line.Unset);
            pManager[0].Optional = true;

            pManager.AddLineParameter("LineB", "LineB", "Second line segment", GH_ParamAccess.item, Line.Unset);
            pManager[1].Optional = true;

            pManager.AddNumberParameter("RestAngle", "RestAngle", "RestAngle in radians - if none provided current angle will be used", GH_ParamAccess.item);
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
                Angles.Clear();
            }
            Instance = InstanceGuid;
            Line LA = new Line();
            Line LB = new Line();
            double RestA = 0;
            double S = 0;
            // RestAngle is left out of this condition so that its absence does not stop the goal
            // from being built.
            if (DA.GetData(0, ref LA) && DA.GetData(1, ref LB) && DA.GetData(3, ref S))
            {
                // VectorAngle gives an unsigned angle from 0 to π between the directions, each
                // being end minus start; LineA along +X and LineB along +Y give π/2, while LineB
                // along -X gives π, so line orientation matters.
                if (!DA.GetData(2, ref RestA)) { RestA = Vector3d.VectorAngle(LA.Direction, LB.Direction); }

                int it = DA.Iteration;
                // A first cached goal with null PIndex clears the whole list, so all entries are
                // rebuilt rather than reused.
                if (it == 0 && Angles.Count > 0)
                {
                    if (Angles[it].PIndex == null)
                    {
                        Angles.Clear();
                    }
                }
                while (Angles.Count < it + 1)
                {
                    Angles.Add(new Angle(LA, LB, RestA, S));
                }
                if (Angles[it].PIndex == null)
                {
                    Angles[it] = new Angle(LA, LB, RestA, S);
                }
                else
                {
                    // The earlier PIndex goes onto the replacement goal; only lines, rest angle
                    // and strength are refreshed.
                    int[] pi = Angles[it].PIndex;
                    Angles[it] = new Angle(LA, LB, RestA, S);
                    Angles[it].PIndex = pi;
                }


                // LineA's item count is taken as the number of goals this solve should leave in
                // the list.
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
                // Missing lines or strength drop all cached goals.
                Angles.Clear();
            }
        }
        protected override System.Drawing.Bitmap Icon
        {
            get { return Kangaroo2Component.Properties.Resources.bend2; }
        }
    }
}
