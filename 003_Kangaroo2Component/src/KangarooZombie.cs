/*
 * Solves a set of Kangaroo goals to completion inside a single solution and outputs only the final
 * state. Each SolveInstance builds a fresh PhysicalSystem, indexes every goal into it, and runs
 * SimpleStep in blocks of ten until movement falls to the threshold or the iteration cap is
 * reached. No state is kept between solutions, so any input change restarts the simulation from
 * the goals' own starting positions.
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
	public class KangarooZombie : GH_Component
		{
				
			public KangarooZombie()
				: base("ZombieSolver", "ZombieSolver",
				    "A version of the solver component which keeps all iterations internal, and outputs the final result",
				    "Kangaroo2", "Main")
			{
				
			}
			
			protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
			{
				
				pManager.AddGenericParameter("GoalObjects", "GoalObjects", "GoalObjects", GH_ParamAccess.tree);
				pManager[0].Optional = true;

				pManager.AddNumberParameter("Threshold", "Threshold", "Stop when average movement is less than this (default is 1e-10)", GH_ParamAccess.item, 1e-10);
				pManager.AddNumberParameter("Tolerance", "Tolerance", "Points closer than this distance will be combined into a single particle", GH_ParamAccess.item, 0.01);
				pManager.AddIntegerParameter("MaxIterations","MaxIterations","If the energy threshold has not been reached, it will stop after this many iterations",GH_ParamAccess.item,50000);


			}
			protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
			{
				pManager.AddIntegerParameter("I", "I", "Iterations", GH_ParamAccess.item);
				pManager.AddPointParameter("V", "V", "V", GH_ParamAccess.list);
				pManager.AddGenericParameter("O", "O", "GoalFunction Outputs", GH_ParamAccess.list);
			}

			protected override void SolveInstance(IGH_DataAccess DA)
			{
				
				// Created per solution, so results never depend on earlier runs.
				KangarooSolver.PhysicalSystem PS = new KangarooSolver.PhysicalSystem();
			
			
			double Th = 0;
				
				List<IGoal> GoalList = new List<IGoal>();
				
				// Nulls are skipped; each non-null item must wrap an IGoal or the casts throw.
				foreach(IGH_Goo G in Params.Input[0].VolatileData.AllData(true)){
					
					GH_ObjectWrapper GW = (GH_ObjectWrapper)G;
					GoalList.Add((IGoal)GW.Value);
				}
				
				DA.GetData<double>(1, ref Th);
				
				double Tol = 0;
				DA.GetData<double>(2, ref Tol);
				
				int maxits = 0;
      			DA.GetData<int>(3, ref maxits);
				
				
				// Every goal is indexed without a PIndex check, because the system is new each
				// time.
				foreach(IGoal G in GoalList)
				{
					PS.AssignPIndex(G,Tol);

				}
				
				if(GoalList.Count > 0)
				{
					// The iteration count of zero forces at least one block even when the fresh
					// system already reports a VSum at or below Th; after that, stepping stops
					// once VSum is at or below Th or the count reaches maxits.
					while((PS.GetvSum() > Th && PS.GetIterations() < maxits) || PS.GetIterations() == 0)
					{
						// The conditions are checked only after each block of ten steps, so the
						// final count can go past maxits; with maxits 50000, a check at 49995
						// still runs ten more steps.
						for(int o = 0; o < 10; o++)
						{PS.SimpleStep(GoalList);}
						
					}
				}
				
				// With no goals, no steps run and the outputs come from the empty fresh system.
				DA.SetData(0, PS.GetIterations());
				DA.SetDataList(1, PS.GetPositionsGH());
				DA.SetDataList(2, PS.GetOutput(GoalList));
				
			
			}

		protected override System.Drawing.Bitmap Icon
		{
			get
			{
				return Kangaroo2Component.Properties.Resources.zombie;
			}
		}

		public override Guid ComponentGuid
		{
			get
				{ return new Guid("{4408343B-577E-4FD8-96FF-DF7549189186}"); }
		}
		

		
		int GetInputCount(int ParamIndex)
		{
			return Params.Input[ParamIndex].SourceCount;
		}
		
		
	}
}
