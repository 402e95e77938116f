/*
 * Advances a persistent Kangaroo PhysicalSystem by one frame each time it solves with Animate
 * true, which suits animation. Setting Animate to false clears and rebuilds it instead.
 * SolveInstance collects the goals, optionally clears the particles, and indexes unindexed goals.
 * It then runs either one MomentumStep batch or a count of SimpleSteps, and outputs the iteration
 * count, positions and goal outputs. Nothing schedules further solutions, so each frame needs a
 * fresh upstream update.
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
		
		public class StepSolver : GH_Component
		{
			
			
			/// <summary>
			/// Kept across solutions so successive Animate-true solutions continue from the
			/// previous frame.
			/// </summary>
			private readonly PhysicalSystem PS = new PhysicalSystem();
				
			public StepSolver()
				: base("StepSolver", "StepSolver",
				    "Solver which advances only when input refreshed. Useful for making animations",
				    "Kangaroo2", "Main")
			{
			}
			
			protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
			{
				
				pManager.AddGenericParameter("GoalObjects", "GoalObjects", "GoalObjects", GH_ParamAccess.tree);
				pManager[0].Optional = true;
				
				pManager.AddNumberParameter("Tolerance", "Tolerance", "Points closer than this distance will be combined into a single particle", GH_ParamAccess.item, 0.01);
				pManager.AddBooleanParameter("Momentum", "Momentum", "If false, the simulation tries to converge as quickly as possible. If true, the dynamics are more physically based", GH_ParamAccess.item, false);
				pManager.AddNumberParameter("Damping", "Damping", "Value between 0 and 1, for how much velocity is preserved between iterations. Only used if Momentum is on", GH_ParamAccess.item, 0.99);
				pManager.AddIntegerParameter("SubIterations", "SubIterations", "Number of iterations per frame", GH_ParamAccess.item, 10);
				pManager.AddBooleanParameter("Animate", "Animate", "If false, simulation resets. If true the solution will advance by one frame each time this input is received", GH_ParamAccess.item);
				
				
			}
			protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
			{
				pManager.AddIntegerParameter("I", "I", "Iterations", GH_ParamAccess.item);
				pManager.AddPointParameter("V", "V", "V", GH_ParamAccess.list);
				pManager.AddGenericParameter("O", "O", "GoalFunction Outputs", GH_ParamAccess.list);
			}

			protected override void SolveInstance(IGH_DataAccess DA)
			{

				double Tol = 0;
				bool Mom = false;
				double dmp = 0;
				int its = 0;
				bool Animate = false;
				
				List<IGoal> GoalList = new List<IGoal>();
				
				// AllData(true) skips nulls; each remaining item must be a wrapped IGoal or the
				// casts throw.
				foreach(IGH_Goo G in Params.Input[0].VolatileData.AllData(true)){
					
					GH_ObjectWrapper GW = (GH_ObjectWrapper)G;
					GoalList.Add((IGoal)GW.Value);
				}
				

				DA.GetData<double>(1, ref Tol);
				DA.GetData<bool>(2, ref Mom);
				DA.GetData<double>(3, ref dmp);
				DA.GetData<int>(4, ref its);
				// Animate false rebuilds the system; true advances it.
				DA.GetData<bool>(5, ref Animate);
				

				// While Animate is false, every solution empties the particle list and un-indexes
				// positioned goals, so the system is rebuilt from the goals' start positions.
				if(!Animate)
				{
					foreach(IGoal G in GoalList)
					{
						if(G.PPos != null)
						{
							G.PIndex = null;
						}
					}
					PS.ClearParticles();
				}
				

				
				// After a clear this re-indexes all positioned goals; during animation only goals
				// added since the last frame get an index.
				foreach(IGoal G in GoalList)
				{

					if(G.PIndex == null)
					{
						PS.AssignPIndex(G,Tol);
					}

				}
				

				// Stepping needs both goals and Animate; with Animate false the outputs show the
				// freshly rebuilt, unstepped state.
				if(GoalList.Count > 0 & Animate)
				{
					if(Mom)
					{
						// Momentum mode hands the whole sub-iteration count and damping dmp to
						// MomentumStep in one call.
						PS.MomentumStep(GoalList,dmp,its);
					}
					else
					{
						// Without momentum, each frame runs SubIterations SimpleSteps; the default
						// of 10 gives ten steps per frame, and zero or negative values run none.
						for(int i = 0; i < its; i++)
						{PS.SimpleStep(GoalList);}
					}
				
				}
				
					DA.SetData(0, PS.GetIterations());
					DA.SetDataList(1, PS.GetPositionsGH());
					DA.SetDataList(2, PS.GetOutput(GoalList));

				
			
			}
		
		protected override System.Drawing.Bitmap Icon
		{
			get
			{
				return Kangaroo2Component.Properties.Resources.kangframes;
			}
		}

		public override Guid ComponentGuid
		{
			get
				{ return new Guid("FA27771B-CF25-4A21-BF31-8BB20A7822B3"); }
		}
		
	
	}
}
