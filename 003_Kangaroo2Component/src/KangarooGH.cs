/*
 * Runs a physical system as a Grasshopper solver component that keeps its particle state between
 * solutions and re-triggers itself to iterate. Each solution collects goals from the input tree
 * and reads the flags. It can then clear all particles, appends any new input points as particles,
 * and assigns particle indices to goals that lack them. It then restarts, takes one step or stops.
 * After solving, AfterSolveInstance schedules another solution while the run is still going and
 * the system's movement sum has not dropped below the threshold. The PS, Running and KE fields
 * carry state from SolveInstance into that check.
 */
using System;
using System.Collections.Generic;
using System.Timers;
using Grasshopper;
using Grasshopper.GUI;
using Grasshopper.GUI.Canvas;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Grasshopper.GUI.Gradient;
using Rhino.Geometry;
using Kangaroo2Component;
using System.Windows.Forms;
using System.Drawing;
using Grasshopper.Kernel.Special;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Attributes;
using Rhino.Geometry.Collections;
using Grasshopper.GUI.Base;
using Grasshopper.Kernel.Parameters.Hints;
using KangarooSolver;
using Grasshopper.Kernel.Data;


namespace Kangaroo2Component
{
	public class KangarooGH : GH_Component
	{
		public override GH_Exposure Exposure
		{
			// Hidden exposure keeps the component out of the toolbar panels, though it still works
			// when placed in a document.
			get { return GH_Exposure.hidden; }
		}

		/// <summary>
		/// Lives as long as the component, so particles and their indices survive between solutions
		/// until a Reset clears them.
		/// </summary>
		PhysicalSystem PS = new PhysicalSystem();
		/// <summary>
		/// Overwritten from the On input on each solution, then forced false by Reset, Restart or
		/// an empty goal list; AfterSolveInstance reads the final value.
		/// </summary>
		bool Running;
		/// <summary>
		/// Holds the Threshold input, used both as the step argument and as the stopping limit
		/// compared with GetvSum.
		/// </summary>
		double KE;

		public KangarooGH()
			: base("Solver", "Solver",
				"The main component where Goals are combined and applied",
				"Kangaroo2", "Main")
		{
		}

		protected override void RegisterInputParams(GH_InputParamManager pManager)
		{
			pManager.AddGenericParameter("GoalObjects", "GoalObjects", "GoalObjects", GH_ParamAccess.tree);
			pManager[0].Optional = true;
			pManager.AddPointParameter("Points", "Points", "Initial particle positions (only needed when giving Goals by index)", GH_ParamAccess.list);
			pManager[1].Optional = true;
			pManager.AddBooleanParameter("Reset", "Reset", "Hard Reset (completely rebuild the particle list and indexing)", GH_ParamAccess.item, false);
			pManager.AddBooleanParameter("Restart", "Restart", "Soft Reset (move particles back to initial positions, but without changing topology)", GH_ParamAccess.item, false);
			pManager.AddBooleanParameter("Parallel", "Parallel", "Whether to use multi-threading (This can speed calculation when you have very complex or numerous Goals, but may be slower for simple setups)", GH_ParamAccess.item, true);
			pManager.AddNumberParameter("Threshold", "Threshold", "Stop when average movement is less than this (default is 1e-15)", GH_ParamAccess.item, 1e-15);
			pManager.AddNumberParameter("Tolerance", "Tolerance", "Points closer than this distance will be combined into a single particle", GH_ParamAccess.item, 0.01);
			pManager.AddBooleanParameter("AddCurrent", "AddCurrent", "If true, new GoalObjects given by position will combine vertices with current particle positions, and if false, based on initial positions", GH_ParamAccess.item, false);
			pManager.AddBooleanParameter("On", "On", "If true, Kangaroo will continue to iterate until reaching the given threshold value", GH_ParamAccess.item, true); 
		}

		protected override void RegisterOutputParams(GH_OutputParamManager pManager)
		{
			pManager.AddPointParameter("V", "V", "V", GH_ParamAccess.list);
			pManager.AddGenericParameter("O", "O", "GoalFunction Outputs", GH_ParamAccess.list);
		}


		protected override void SolveInstance(IGH_DataAccess DA)
		{
			bool Restart = false, Reset = false, Parallel = false;
			double Tol = 0;
			bool AddCurrent = false;
			var Goals = new List<IGoal>();

			// AllData(true) flattens the tree and skips nulls; each remaining item must be a
			// GH_ObjectWrapper holding an IGoal or the casts throw.
			foreach (var o in Params.Input[0].VolatileData.AllData(true))
			{
				var g = (GH_ObjectWrapper)o;
				Goals.Add((IGoal)g.Value);
			}

			DA.GetData(2, ref Reset);
			DA.GetData(3, ref Restart);
			DA.GetData(4, ref Parallel);
			// Input 5 (Threshold) goes into KE and input 6 (Tolerance) into Tol,
			// which is the merge distance used for index assignment.
			DA.GetData(5, ref KE);
			DA.GetData(6, ref Tol);
			DA.GetData(7, ref AddCurrent);
			DA.GetData(8, ref Running);

			if (Reset)
			{
				// Only goals with PPos set have their indices cleared, so they are matched again
				// against the rebuilt particle list; goals that only have indices keep them.
				foreach (IGoal g in Goals) if (g.PPos != null)  g.PIndex = null;
				PS.ClearParticles();
				Running = false;
			}

			// Only points beyond the current particle count are appended, each with mass 1; with
			// 10 particles and 12 points, points 10 and 11 are added.
			var Points = QuickGetPoints(1);
			if (Points.Count > PS.ParticleCount())
			{
				for (int i = PS.ParticleCount(); i < Points.Count; i++) PS.AddParticle(Points[i], 1);
			}

			foreach (IGoal g in Goals)
			{
				// Goals that already have indices are skipped, so matching by Tol happens once per
				// goal object until a Reset clears it.
				if (g.PIndex == null) PS.AssignPIndex(g, Tol, AddCurrent);
			}

			// The non-short-circuit | tests both flags; indices are assigned first, so a Reset
			// rebuilds particles and then sends them to initial positions.
			if (Restart | Reset)
			{
				PS.Restart();
				Running = false;
			}
			else if (Goals.Count>0 && Running) PS.Step(Goals, Parallel, KE);
			else Running = false;

			// Both outputs are written on every path, so positions still show when no step ran.
			DA.SetDataList(0, PS.GetPositionsGH());
			DA.SetDataList(1, PS.GetOutput(Goals));
		}


		protected override void AfterSolveInstance()
		{
			// With KE = 1e-15, iteration continues while GetvSum() is at least 1e-15 and On
			// remains true.
			if (!Running || PS.GetvSum() < KE) return;

			GH_Document doc = OnPingDocument();
			if (doc == null) return;

			// Requests a new solution after a 1 ms delay; the callback expires this component so
			// that solution recomputes it, forming the loop.
			doc.ScheduleSolution(1, ScheduleCallback);
		}

		private void ScheduleCallback(GH_Document doc)
		{
			// Passing false only marks the component expired; the already scheduled document
			// solution does the recompute.
			ExpireSolution(false);
		}

		protected override Bitmap Icon
		{
			get
			{
				return Properties.Resources.kangicon;
			}
		}

		public override Guid ComponentGuid
		{
			// Grasshopper uses this Guid to identify the component in saved documents, so changing
			// it breaks existing files.
			get { return new Guid("{a54d250e-e285-4f38-9fb3-8dd9c886c659}"); }
		}

		/// <summary>
		/// Returns the points in flattened tree order, or null if the input is not a Param_Point or
		/// its data is not a GH_Structure of GH_Point.
		/// </summary>
		private List<Point3d> QuickGetPoints(int ParamIndex)
		{
			var p = Params.Input[ParamIndex] as Param_Point;
			if (p == null) return null;
			var d = p.VolatileData as GH_Structure<GH_Point>;
			if (d == null) return null;
			var rc = new List<Point3d>(d.DataCount);
			foreach (var src in d.AllData(true))
			{
				GH_Point dest = (GH_Point)src;
				rc.Add(dest.Value);
			}
			return rc;
		}

		private int GetInputCount(int ParamIndex)
		{
			// Counts the wires feeding the input, not the data items.
			return this.Params.Input[ParamIndex].SourceCount;
		}
	}
}
