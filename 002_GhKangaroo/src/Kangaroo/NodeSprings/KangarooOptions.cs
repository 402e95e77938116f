/*
 * Grasshopper component that gathers global simulation settings from its twelve inputs into one
 * KOptions object and sends it out through a KOptionsParam output. SolveInstance reads the inputs
 * by index in the order they are registered, turns the integer solver choice into a SolverType,
 * copies every value onto the new KOptions and emits it. The named values on the solver input and
 * the 0 to 3 mapping in SolveInstance have to list the same solvers.
 */
using System;
using Grasshopper.Kernel;
using Rhino.Geometry;
using GhKangaroo.Properties;
using System.Drawing;
using Kangaroo.Options;
using Grasshopper.Kernel.Parameters;

namespace Kangaroo.NodeSprings
{
    public class KangarooOptions : GH_Component
    {
        public KangarooOptions()
            : base("Kangaroo Settings", "Kangaroo Settings", "Kangaroo Settings", "Kangaroo","Kangaroo")
        {}

        public override GH_Exposure Exposure { get { return GH_Exposure.quarternary; } }
        public override Guid ComponentGuid
        {
            get { return new Guid("3AEE0D21-E730-472d-BBBC-ED14D1D835ED"); }
        }

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            // The tolerance default is read from the active Rhino document when the inputs are
            // registered, not on each solve.
            pManager.Register_DoubleParam("Tolerance", "Tolerance", "Input points less than this distance apart will be merged", Rhino.RhinoDoc.ActiveDoc.ModelAbsoluteTolerance);            
            pManager.Register_DoubleParam("TimeStep", "TimeStep", "How far the system moves through time with each iteration. Smaller values increase stability at the cost of speed", 0.01);            
            pManager.Register_IntegerParam("SubIterations", "SubIterations", "Number of timesteps per draw", 10);
            pManager.AddBooleanParameter("Floor", "Floor", "switches the floor plane on or off", GH_ParamAccess.item, false);
            pManager.Register_DoubleParam("Drag", "Drag", "Viscous drag applied to all Nodes", 1);
            pManager.Register_DoubleParam("Restitution", "Restitution", "Coefficient of restitution between Nodes and Floor (ie Bounciness)", 0.7);            
            pManager.Register_DoubleParam("StaticFriction", "StaticFriction", "Coefficient of static friction between Nodes and Floor", 10);
            pManager.Register_DoubleParam("KineticFriction", "KineticFriction", "Coefficient of kinetic friction between Nodes and Floor", 10);
            pManager.Register_DoubleParam("Settle", "Settle", "A cutoff speed for Nodes to stop bouncing", 2);
            pManager.Register_DoubleParam("Tumble", "Tumble", "A number between 0 and 1 affecting the retention of tangential velocity in floor collisions", 1);
            pManager.AddBooleanParameter("Sound", "Sound", "Switch sound effects on or off", GH_ParamAccess.item, false);
            pManager.Register_IntegerParam("Solver", "Solver", "0= VelocityVerlet, 1= YoshidaSymplectic  , 2= Archimedes  , 3= ArchimedesRK4", 0);            
                       
            // Inputs 0 to 10 are marked optional so the component still solves when any of them
            // holds no data; the solver input at index 11 is not.
            pManager[0].Optional = true;
            pManager[1].Optional = true;
            pManager[2].Optional = true;
            pManager[3].Optional = true;
            pManager[4].Optional = true;
            pManager[5].Optional = true;
            pManager[6].Optional = true;
            pManager[7].Optional = true;
            pManager[8].Optional = true;
            pManager[9].Optional = true;
            pManager[10].Optional = true;

            // The solver input is cast to Param_Integer so named values can be attached, letting a
            // user pick a solver by name; the numbers must match the branches in SolveInstance.
            Param_Integer param = pManager[11] as Param_Integer;
            param.AddNamedValue("VelocityVerlet", 0);
            param.AddNamedValue("YoshidaSymplectic", 1);
            param.AddNamedValue("Archimedes", 2);
            param.AddNamedValue("ArchimedesRK4", 3);
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            // The output uses the dedicated KOptionsParam type, so downstream components receive
            // the settings as one KOptions value.
            KOptionsParam Param = new KOptionsParam();
            pManager.RegisterParam(Param, "Settings", "Settings", "Global simulation settings");
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            KOptions opt = new KOptions();
            // These starting values are what the settings keep when GetData finds no data, so an
            // empty input gives zero or false rather than the registered default.
            double Tolerance = 0;
            double Drag = 0;
            double Restitution = 0;
            double StaticFriction = 0;
            double KineticFriction = 0;
            double Settle = 0;            
            double Tumble = 0;
            double TimeStep = 0;
            int iterations = 0;
            bool floor = false;
            bool sound = false;            
            int solver = 0;
            SolverType solvertype = SolverType.VelocityVerlet;

            // The indices here follow the registration order in RegisterInputParams; adding or
            // reordering inputs means changing both places together.
            DA.GetData<double>(0, ref Tolerance);
            DA.GetData<double>(1, ref TimeStep);
            DA.GetData<int>(2, ref iterations);
            DA.GetData<bool>(3, ref floor);
            DA.GetData<double>(4, ref Drag);
            DA.GetData<double>(5, ref Restitution);            
            DA.GetData<double>(6, ref StaticFriction);            
            DA.GetData<double>(7, ref KineticFriction);
            DA.GetData<double>(8, ref Settle);
            DA.GetData<double>(9, ref Tumble);
            DA.GetData<bool>(10, ref sound);
            DA.GetData<int>(11, ref solver);
            // Each value 0 to 3 picks one solver; any other value keeps the VelocityVerlet set at
            // declaration, so an input of 5 runs VelocityVerlet.
            if (solver == 0)
            {
                solvertype = SolverType.VelocityVerlet;
            }
            if (solver == 1)
            {
                solvertype = SolverType.YoshidaSymplectic;
            }
            if (solver == 2)
            {
                solvertype = SolverType.Archimedes;
            }
            if (solver == 3)
            {
                solvertype = SolverType.ArchimedesRK4;
            }
            opt.Tolerance = Tolerance;
            opt.Drag = Drag;
            opt.Restitution = Restitution;
            opt.StaticFriction = StaticFriction;
            opt.KineticFriction = KineticFriction;
            opt.Settle = Settle;
            opt.Tumble = Tumble;
            opt.TimeStep = TimeStep;
            // SubIterations takes the count read from input 2, the number of timesteps per draw.
            opt.SubIterations = iterations;
            opt.Floor = floor;
            opt.Sound = sound;
            opt.Solver = solvertype;
            
            // A fresh KOptions is built on every solve, so no settings carry over between
            // solutions.
            DA.SetData(0, opt);
        }

        protected override Bitmap Icon
        {
            get
            {
                return GhKangaroo.Properties.Resources.settings;
            }
        }
    }
}
