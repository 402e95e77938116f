/*
 * Runs a persistent Kangaroo PhysicalSystem with momentum, advancing it by a batch of damped
 * iterations on each solution and re-triggering itself until it settles. SolveInstance gathers the
 * goals, indexes any unindexed goal into the shared system, then resets, steps or pauses, and
 * writes the iteration count, particle positions and goal outputs. AfterSolveInstance reads the
 * Running, VSum and KE values that SolveInstance just wrote. While the system still moves above
 * the threshold, it schedules another solution, so the loop continues without new input.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Drawing;

using Grasshopper;
using Grasshopper.GUI;
using Grasshopper.GUI.Canvas;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Attributes;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Types;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Expressions;
using Rhino;
using Rhino.Geometry;
using KangarooSolver;


	namespace Kangaroo2Component
	{
		
		public class KangarooBounce : GH_Component
		{
			/// <summary>
			/// Copied from the On input each solution, but forced to false by Reset or by an empty
			/// goal list, which ends the self-scheduling loop.
			/// </summary>
			private bool Running;
			/// <summary>
			/// Holds the Threshold input (input 2); a step whose VSum falls below it counts as
			/// converged.
			/// </summary>
			private double KE;
			private double VSum = 0;
			
			/// <summary>
			/// Lives as long as the component, so particles, positions and the iteration count
			/// carry over between solutions until a reset clears them.
			/// </summary>
			private readonly PhysicalSystem PS = new PhysicalSystem();

				
			public KangarooBounce()
				: base("BouncySolver", "BouncySolver",
				    "Solver with momentum",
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
				pManager.AddNumberParameter("Damping", "Damping", "Value between 0 and 1, for how much velocity is preserved between iterations", GH_ParamAccess.item, 0.99);
				pManager.AddIntegerParameter("Iterations","Iterations","This many internal iterations will be performed for each results output",GH_ParamAccess.item,10);
				pManager.AddBooleanParameter("On", "On", "If true, Kangaroo will continue to iterate until reaching the given threshold value", GH_ParamAccess.item, true);
				
			}
			protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
			{
				pManager.AddIntegerParameter("I", "I", "Iterations", GH_ParamAccess.item);
				pManager.AddPointParameter("V", "V", "V", GH_ParamAccess.list);
				pManager.AddGenericParameter("O", "O", "GoalFunction Outputs", GH_ParamAccess.list);
			}

			protected override void SolveInstance(IGH_DataAccess DA)
			{
				
			bool Reset = false;
			double dmp = 0;
			int its = 0;
				
				List<IGoal> GoalList = new List<IGoal>();
				
				// AllData(true) skips null items, so only real goals are collected; each item must
				// be a GH_ObjectWrapper around an IGoal or the casts throw.
				foreach(IGH_Goo G in Params.Input[0].VolatileData.AllData(true)){
					
					GH_ObjectWrapper GW = (GH_ObjectWrapper)G;
					GoalList.Add((IGoal)GW.Value);
				}
				
				DA.GetData<bool>(1, ref Reset);
				DA.GetData<double>(2, ref KE);
				
				double Tol = 0;
				DA.GetData<double>(3, ref Tol);
				
				DA.GetData<double>(4, ref dmp);
				
				DA.GetData<int>(5, ref its);
				
				
				DA.GetData<bool>(6, ref Running);
				
				// Nulling PIndex on goals that carry positions makes the loop below re-index them
				// against the cleared particle list.
				if(Reset)
				{
					//clear the previous indices and particles
					foreach(IGoal G in GoalList)
					{
						if(G.PPos != null)
						{
							G.PIndex = null;
						}
					}
					PS.ClearParticles();
					Running = false;
				}
				

				
				// Goals indexed in an earlier solution keep their particles; only new or
				// just-reset goals are indexed here, with Tol passed along.
				foreach(IGoal G in GoalList)
				{
					if(G.PIndex == null)
					{
						PS.AssignPIndex(G,Tol);
					}

				}
				
				// A reset restarts the system and returns without stepping, even when On is true,
				// and leaves Running false so nothing is rescheduled.
				if(Reset){
					
					PS.Restart();
					Running = false;
					Message = "Reset";
				}
				else if(GoalList.Count > 0)
				{
					if(Running)
					{
						// One solution runs a whole batch of its internal iterations with damping
						// dmp, so outputs refresh once per batch.
						PS.MomentumStep(GoalList,dmp,its);

                        VSum = PS.GetvSum();
						// With the default threshold 1e-15, a VSum of 1e-16 gives Converged and
						// stops the rescheduling, while a VSum of 1e-3 keeps it Running.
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
					DA.SetDataList(2, PS.GetOutput(GoalList));
			
			
			}
		
		protected override void AfterSolveInstance()
		{
			// Only a running system whose VSum is still at or above the threshold continues;
			// paused, reset, empty or converged states stop here.
			if(!(Running && VSum >= KE))
			return;

			GH_Document doc = OnPingDocument();

			if (doc == null)return;
			
			GH_Document.GH_ScheduleDelegate callBack = ScheduleCallback;

					// Requests a new solution one millisecond after this one ends; the callback
					// expires the component so SolveInstance runs again.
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
				return Kangaroo2Component.Properties.Resources.bounce;
			}
		}

		public override Guid ComponentGuid
		{
			get
				{ return new Guid("0FEBDB68-70BD-4882-B5E4-F68D1CDDC4AE"); }
		}
		
		/// <summary>
		/// Flattens a point input into a list, skipping nulls, and returns null if the input is not
		/// a point parameter or its data is not a point tree.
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
