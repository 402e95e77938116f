/*
 * Runs a persistent Kangaroo PhysicalSystem with one Step per solution, rescheduling itself while
 * movement stays above the threshold. Holding Ctrl during a solution cancels the run.
 * SolveInstance collects goals, indexes new ones, and then resets, cancels, steps or pauses.
 * Unlike the flat-list solvers, it regroups the flat goal outputs into a tree whose branch paths
 * match those of the GoalObjects input. AfterSolveInstance then decides from Running, VSum and KE
 * whether to queue the next solution.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Forms;

using Grasshopper;
using Grasshopper.GUI;
using Grasshopper.GUI.Canvas;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Attributes;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Types;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Expressions;
using Rhino.Geometry;

using KangarooSolver;

	namespace Kangaroo2Component
	{
		
		public class KangarooGH3 : GH_Component
		{
			/// <summary>
			/// Set from On each solution; Reset, Ctrl cancel or an empty goal list turn it off,
			/// which stops the rescheduling.
			/// </summary>
			private bool Running;
			private double KE;
			private double VSum = 0;
			
			/// <summary>
			/// Persists between solutions so the simulation state accumulates until reset.
			/// </summary>
			private readonly PhysicalSystem PS = new PhysicalSystem();
				
			public KangarooGH3()
				: base("Solver", "Solver",
				    "The main component where Goals are combined and applied",
				    "Kangaroo2", "Main")
			{
			}
			
			protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
			{
				pManager.AddGenericParameter("GoalObjects", "GoalObjects", "GoalObjects", GH_ParamAccess.tree);
				pManager[0].Optional = true;
				
				pManager.AddBooleanParameter("Reset", "Reset", "Hard Reset (completely rebuild the particle list and indexing)", GH_ParamAccess.item, false);
				pManager.AddNumberParameter("Threshold", "Threshold", "Stop when average movement is less than this (default is 1e-15)", GH_ParamAccess.item, 1e-15);
				pManager.AddNumberParameter("Tolerance", "Tolerance", "Points closer than this distance will be combined into a single particle", GH_ParamAccess.item, 0.01);
				pManager.AddBooleanParameter("On", "On", "If true, Kangaroo will continue to iterate until reaching the given threshold value", GH_ParamAccess.item, true);
				
			}
			protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
			{
				pManager.AddIntegerParameter("I", "I", "Iterations", GH_ParamAccess.item);
				pManager.AddPointParameter("V", "V", "V", GH_ParamAccess.list);
				pManager.AddGenericParameter("O", "O", "GoalFunction Output tree", GH_ParamAccess.tree);
			}

			protected override void SolveInstance(IGH_DataAccess DA)
			{
				
			bool Reset = false;
				
				List<IGoal> GoalList = new List<IGoal>();
				
				// AllData(true) drops null items; the output regrouping below relies on this by
				// also counting only non-null items per branch.
				foreach(IGH_Goo G in Params.Input[0].VolatileData.AllData(true)){
					
					GH_ObjectWrapper GW = (GH_ObjectWrapper)G;
					GoalList.Add((IGoal)GW.Value);
				}
				
				DA.GetData<bool>(1, ref Reset);
				DA.GetData<double>(2, ref KE);
				
				double Tol = 0;
				DA.GetData<double>(3, ref Tol);
				
				DA.GetData<bool>(4, ref Running);
				
				if(Reset)
				{
					//clear the previous indices and particles
					foreach(IGoal G in GoalList)
					{
						// Goals with positions lose their index so they are re-added to the
						// cleared particle list below.
						if(G.PPos != null)
						{
							G.PIndex = null;
						}
					}
					PS.ClearParticles();
					Running = false;
				}
				

				
				// Previously indexed goals are left alone; only goals with a null PIndex go
				// through AssignPIndex with Tol.
				foreach(IGoal G in GoalList)
				{
					if(G.PIndex == null)
					{
						PS.AssignPIndex(G,Tol);
					}

				}
				
				if(Reset){
					
					PS.Restart();
					Running = false;
					Message = "Reset";
				}
				else if(GoalList.Count > 0)
				{				
					//cancel operation
					this.OnPingDocument();
					// Exactly Ctrl alone matches; Ctrl with Shift or Alt gives a different
					// ModifierKeys value and does not cancel.
					if (Control.ModifierKeys == Keys.Control)
					{
						// Turning Running off here means AfterSolveInstance schedules nothing, so
						// the loop stops after this solution.
						Running = false;
						Message = "Cancelled";
					}
					else if(Running)
					{
						// One Step per solution, with the threshold KE passed in.
						PS.Step(GoalList,true,KE);
						VSum = PS.GetvSum();
						if(VSum < KE){Message = "Converged";}
						else{Message = "Running";}
					}
					else
					{
						Message = "Paused";
					}
				}
				else
				{Message = null; Running = false;}
				
				DA.SetData(0, PS.GetIterations());
				DA.SetDataList(1, PS.GetPositionsGH());
				
				
				// outgoo is consumed from the front branch by branch, so it must hold one entry
				// per goal in GoalList order.
				List<object> outgoo = PS.GetOutput(GoalList);
				GH_Structure<IGH_Goo> tree = Params.Input[0].VolatileData as GH_Structure<IGH_Goo>;
                GH_Structure<IGH_Goo> gh_tree = new GH_Structure<IGH_Goo>();
                
                // For input branches {0} with two non-null goals and {1} with one, the first two
                // outputs go to {0} and the third to {1}.
                for (int i = 0; i < tree.PathCount; i++)
                {
                    GH_Path p = tree.Paths[i];
                    // Nulls count zero here, matching the nulls skipped when GoalList was built.
                    int nItems = tree.get_Branch(i).Cast<object>().Count(x => x != null);//get number of goals on branch (nulls were skipped)
                    List<object> branchList = outgoo.GetRange(0, nItems);//get the appropriate subset out of flat result list
                    outgoo.RemoveRange(0, nItems);

                    for (int b = 0; b < branchList.Count; b++)
                    {
                        // An array output is spread into separate items on the same path; for
                        // example, an array of four points plus one single value gives that branch
                        // five items.
                        if (branchList[b] is Array)
                        {
                            foreach (object obj in (Array)branchList[b])
                            {
                                gh_tree.Append(GH_Convert.ToGoo(obj), p);
                            }
                        }
                        else
                        { gh_tree.Append(GH_Convert.ToGoo(branchList[b]), p); }
                    }
                }

				DA.SetDataTree(2, gh_tree);
			
			
			}
		
			
					
		protected override void AfterSolveInstance()
		{
			// Stops looping unless still running and above the threshold.
			if(!(Running && VSum >= KE))
			return;

			GH_Document doc = OnPingDocument();

			if (doc == null)return;
			
			GH_Document.GH_ScheduleDelegate callBack = ScheduleCallback;

					// The one-millisecond callback expires this component so it solves again in
					// the next scheduled solution.
					doc.ScheduleSolution(1, callBack);
		}

		void ScheduleCallback(GH_Document doc)
		{
			ExpireSolution(false);
		}
				
		protected override System.Drawing.Bitmap Icon
		{
			get
			{
				return Kangaroo2Component.Properties.Resources.kangicon;
			}
		}

		public override Guid ComponentGuid
		{
			get
				{ return new Guid("{313490F5-8E38-4DDE-9E9A-05E4D739B35D}"); }
		}
		
		/// <summary>
		/// Gives null for a non-point input or non-point tree; otherwise returns all non-null
		/// points, flattened across branches.
		/// </summary>
		List<Point3d> QuickGetPoints(int ParamIndex)
		{
			Param_Point PointParam = this.Params.Input[ParamIndex] as Param_Point;
					
			if (PointParam == null) return null;
			
			var tree = PointParam.VolatileData as GH_Structure<GH_Point>;
			if(tree == null) return null;

			List<Point3d> points = new List<Point3d>(tree.DataCount);
			
			foreach (var point in tree.AllData(true))
			{
				var igh_point = (GH_Point) point;
				points.Add(igh_point.Value);
			}
			
			return points;			
		}
		
		int GetInputCount(int ParamIndex)
		{
			return Params.Input[ParamIndex].SourceCount;
		}		
		
	
	}
}
