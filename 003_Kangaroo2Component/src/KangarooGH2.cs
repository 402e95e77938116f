/*
 * Runs a persistent Kangaroo PhysicalSystem that takes one plain Step per solution and schedules
 * itself again until the summed movement falls below the threshold. SolveInstance collects the
 * goals, indexes new ones into the shared system, and then resets, steps or pauses it.
 * AfterSolveInstance uses the Running, VSum and KE fields set there to decide whether to queue the
 * next solution. A one-millisecond callback then expires the component to close the loop.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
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
		
		public class KangarooGH2 : GH_Component
		{
			/// <summary>
			/// Follows the On input but is cleared by Reset or an empty goal list;
			/// AfterSolveInstance reads it to decide whether to continue.
			/// </summary>
			private bool Running;
			/// <summary>
			/// Threshold input, also handed to Step and compared with VSum.
			/// </summary>
			private double KE;
			private double VSum = 0;
			
			/// <summary>
			/// Shared across solutions, so particle state survives until Reset calls ClearParticles
			/// and Restart.
			/// </summary>
			private PhysicalSystem PS = new PhysicalSystem();
				
			public KangarooGH2()
				: base("Solver", "Solver",
				    "The main component where Goals are combined and applied",
				    "Kangaroo2", "Main")
			{
			}
			/// <summary>
			/// Hidden exposure keeps this component off the toolbar.
			/// </summary>
			public override GH_Exposure Exposure
			{
				get { return GH_Exposure.hidden; }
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
				pManager.AddGenericParameter("O", "O", "GoalFunction Outputs", GH_ParamAccess.list);
			}

			protected override void SolveInstance(IGH_DataAccess DA)
			{
				
			bool Reset = false;
				
				List<IGoal> GoalList = new List<IGoal>();
				
				// Null items are skipped by AllData(true); any non-null item that is not a wrapped
				// IGoal makes the casts throw.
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
						// Clearing PIndex forces these goals back through AssignPIndex below,
						// after the particle list is emptied.
						if(G.PPos != null)
						{
							G.PIndex = null;
						}
					}
					PS.ClearParticles();
					Running = false;
				}
				

				
				// Only goals without an index are added, so repeated solutions reuse the existing
				// particles.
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
					if(Running)
					{
						// Each solution makes a single Step call with true and KE passed through;
						// there is no iteration-count input here.
						PS.Step(GoalList,true,KE);
						VSum = PS.GetvSum();
						// VSum below KE means Converged, and AfterSolveInstance then stops
						// scheduling; at or above KE the loop goes on.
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
			// Continue only while On is still true and the last step had not yet reached the
			// threshold.
			if(!(Running && VSum >= KE))
			return;

			GH_Document doc = OnPingDocument();

			if (doc == null)return;
			
			GH_Document.GH_ScheduleDelegate callBack = ScheduleCallback;

					// Queues a solution one millisecond later; ScheduleCallback expires this
					// component so it is recomputed in that solution.
					doc.ScheduleSolution(1, callBack);
		}

		void ScheduleCallback(GH_Document doc)
		{
			// false only marks the component expired; the already scheduled solution does the
			// recomputing.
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
				{ return new Guid("{8F9F19C0-207A-419D-90F6-2FCADAA845F9}"); }
		}
		
		/// <summary>
		/// Returns null when the input is not a point parameter or holds no point tree; otherwise
		/// returns all non-null points in tree order.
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
