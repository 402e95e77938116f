/*
 * Grasshopper component that turns a list of force objects into an indexed particle system, steps
 * it with the chosen integrator and maps the moved particles back onto the input geometry. Each
 * solve first sorts the wrapped force objects into one list per type. On a reset it merges every
 * force point within the settings tolerance into one shared location list, whose positions become
 * the particle indices stored in parallel lists on m_psystem, and then seeds the particle arrays.
 * Every solve that gets past the input checks copies the live force parameters into those lists by
 * position, so element counts must match the last reset. Without a reset it integrates one step
 * and rewrites a copy of the geometry tree through m_loc_index, and when ActiveSimulation is set
 * each finished solve schedules the next one.
 */
using System.Collections.Generic;
using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Types;
using Grasshopper.GUI.Canvas;
using Grasshopper.Kernel.Types.Transforms;
using System.Windows.Forms;
using System.Reflection;
using Rhino;
using Rhino.Geometry;
using Rhino.Display;
using Rhino.DocObjects;
using System;
using System.Linq;
using System.Drawing;
using KangarooLib;
using Kangaroo;
using Kangaroo.NodeClass;



namespace GhKangaroo
{
    /// <summary>
    /// State persists between solves: m_psystem keeps the particles and the force index lists built
    /// at the last reset, m_form and the two flags decide where the reset signal comes from and
    /// whether solving repeats on its own.
    /// </summary>
    public class KangarooA : GH_Component
    { //C# class wrapper for the Kangaroo Grasshopper plugin

        /// <summary>
        /// Stays null unless assigned from outside this class; while it is non-null, SolveInstance
        /// takes the reset decision from the reset property instead of the SimulationReset input,
        /// and RemovedFromDocument detaches and closes it.
        /// </summary>
        internal GH_ActiveSimulationForm m_form = null;
        

        /// <summary>
        /// Primary exposure puts the component in the first section of its panel.
        /// </summary>
        public override GH_Exposure Exposure
        {
          get { return GH_Exposure.primary; }
        }

        /// <summary>
        /// Created once per component instance and reused across solves; a reset clears and refills
        /// it, while ordinary solves only overwrite entries in place, so the lengths of its lists
        /// reflect the force inputs seen at the last reset.
        /// </summary>
        public KangarooLib.ParticleSystem m_psystem = new KangarooLib.ParticleSystem();

        /// <summary>
        /// Passes name, nickname, the version-based description, and the tab and panel names to the
        /// base class; both flags start false, so no solution is scheduled and, while m_form is
        /// null, the SimulationReset input alone decides resets.
        /// </summary>
        public KangarooA()
            : base("KangarooPhysics", "Kangaroo", KangarooDescription(), "Kangaroo", "Kangaroo")
        {
            ActiveSimulation = false;
            reset = false;
        }

        static string KangarooDescription()
        {
            Version Version = typeof(KangarooA).Assembly.GetName().Version;
            string VersionString = String.Format("Kangaroo Physics Engine v{0}.{1}{2}{3}", Version.Major, Version.Minor, Version.Build, Version.Revision);
            return VersionString;
        }

        public override void CreateAttributes()
        {
            // Drawing and mouse handling of this component go through KangarooAAttributes, which
            // is given this instance.
            m_attributes = new KangarooAAttributes(this);
        }

        public override Guid ComponentGuid
        {
            // Grasshopper identifies the component type in saved definitions by this value, so it
            // has to stay the same for existing files to load the component.
            get { return new Guid("0db23e16-f91a-4105-3067-8d7ab0c60e4f"); }
        }

        protected override Bitmap Icon
        {
            get { return Properties.Resources.kangicon; }
        }

        /// <summary>
        /// When true, AfterSolveInstance queues another solution after every solve, which keeps the
        /// simulation stepping without user input; the constructor sets it false.
        /// </summary>
        public bool ActiveSimulation
        { get; set; }

        /// <summary>
        /// Consulted only while m_form is non-null, in place of the SimulationReset input;
        /// SolveInstance declares a local also named reset, so the code there writes this.reset to
        /// reach this property.
        /// </summary>
        public bool reset { get; set; }

        public override void RemovedFromDocument(GH_Document document)
        {
            // Only acts when a form is attached: the form's KangarooObject link is cleared before
            // Close, and m_form is set to null so later solves fall back to the SimulationReset
            // input and never touch a closed form.
            if (m_form != null)
            {
                m_form.KangarooObject = null;
                m_form.Close();
                m_form = null;
            }
        }
        
        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            // Inputs are read by index, fixed by registration order: 0 force objects, 1 anchor
            // points, 2 settings, 3 geometry, 4 reset; QuickGetPoints and every DA call in
            // SolveInstance depend on these numbers.
            pManager.AddGenericParameter("Force objects", "Force objects", "Add all force inputs here. Springs, PLaw, Bending...", GH_ParamAccess.list);
            pManager.AddPointParameter("AnchorPoints", "AnchorPoints", "Points which remain fixed during the simulation unless moved by you", GH_ParamAccess.list);
            pManager[1].Optional = true;
            // The settings parameter gets a default KOptions as persistent data, so an unconnected
            // settings input still yields options and SolveInstance can read Tolerance, TimeStep
            // and the rest.
            var settingsParam = new Kangaroo.Options.KOptionsParam();
            settingsParam.AddPersistentData(new Kangaroo.Options.KOptions());
            pManager.AddParameter(settingsParam, "Settings", "Settings", "Global Simulation Settings", GH_ParamAccess.item);
            // Tree access keeps the branch layout; the same layout is written back to GeometryOut
            // with items replaced.
            pManager.AddGenericParameter("Geometry", "Geometry", "Geometry to transform", GH_ParamAccess.tree);
            pManager[3].Optional = true;
            // Defaults to true, so a freshly placed component only builds the setup; simulation
            // steps happen once this input is false (or, with a form attached, once the reset
            // property is false).
            pManager.AddBooleanParameter("SimulationReset", "SimulationReset", "True to input the setup, False to run the simulation", GH_ParamAccess.item, true);
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            // Output indices 0 to 4 are the ones used by the SetData calls at the end of
            // SolveInstance, in the same order.
            pManager.Register_StringParam("Out", "Out", "Runtime messages");
            pManager.Register_IntegerParam("Iterations", "Iterations", "Iterations");
            pManager.Register_PointParam("ParticlesOut", "ParticlesOut", "ParticlesOut");
            pManager.Register_GenericParam("GeometryOut", "GeometryOut", "Geometry updated by the simulation");
            pManager.Register_DoubleParam("KE", "KE", "Total kinetic energy");
        }

        /// <summary>
        /// Works in three phases: sort the force objects by type, rebuild the particle system when
        /// a reset is requested, then refresh the force parameters and either seed the particle
        /// arrays (reset) or integrate one step (no reset). An invalid force object, an unsupported
        /// geometry type during setup or an unknown solver type ends the solve early with an error
        /// and no outputs set.
        /// </summary>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            //List which contains all outputs from Kangaroo (solver messages etc...)
            List<string> kanga_out = new List<string>(10);
            //list of points
            List<Point3d> forceLocations = new List<Point3d>();
            // Anchor points are read straight from the parameter's volatile data, flattened across
            // branches, instead of through DA; the same list is used to add anchor particles at
            // reset and is handed to the integrator on every step.
            List<Point3d> anchorPoints = QuickGetPoints(1);
            List<Point3d> positionList = new List<Point3d>();
            
            //Optional Input Parameters
            Kangaroo.Options.KOptions Settings = null;
            // Settings falls back to the persistent default KOptions when nothing is wired; the
            // sub-iteration count is the only message ever written to the Out output.
            DA.GetData(2, ref Settings);
            kanga_out.Add(Settings.SubIterations.ToString());
            
            // tol decides every point merge below: two force points closer than tol on every axis
            // (OrthoClose), or within tol in straight distance in the regions that use DistanceTo,
            // are treated as one particle.
            double tol = Settings.Tolerance;
            double kan_drag = Settings.Drag;
            double kan_timestep = Settings.TimeStep;
            double kan_settle = Settings.Settle;
            double kan_static = Settings.StaticFriction;
            double kan_kinetic = Settings.KineticFriction;
            double kan_tumble = Settings.Tumble;
            double kan_restitution = Settings.Restitution;
            bool kan_floor = Settings.Floor;
            bool kan_sound = Settings.Sound;
            int SubIterations = Settings.SubIterations;
            // Local copy of the SimulationReset input that hides the reset property inside this
            // method; it stays false if the input cannot be read.
            bool reset = false;
            List<GH_ObjectWrapper> WrapInputs = new List<GH_ObjectWrapper>();
            GH_Structure<IGH_Goo> geometry;
            GH_Structure<IGH_Goo> clonetree;

            // Force objects arrive wrapped; each Value is sorted by type in the loop below.
            DA.GetDataList(0, WrapInputs);
            DA.GetDataTree(3, out geometry);
            DA.GetData(4, ref reset);
            // clonetree is the tree sent to GeometryOut; a simulation step replaces its items with
            // new goo built from particle positions, while geometry itself is only read, at reset,
            // to collect positions.
            clonetree = geometry.ShallowDuplicate();
            
            //LISTS FOR INPUTS
            List<KSpring> SpringsIn = new List<KSpring>();
            // One list per force type, kept in input order; that order becomes the element order
            // of m_psystem's parallel lists and the index i used by the override loops after
            // setup.
            List<KSpring2> SpringsIn2 = new List<KSpring2>();
            List<KPlaw> PLawIn = new List<KPlaw>();
            List<KFDspring> FDspringsIn = new List<KFDspring>();
            List<KUForce> UniFIn = new List<KUForce>();
            List<KTLock> TLockIn = new List<KTLock>();
            List<KMirror> MirrorIn = new List<KMirror>();
            List<KBend> BendIn = new List<KBend>();
            List<KAlign> AlignIn = new List<KAlign>();
            List<KPressure> PressureIn = new List<KPressure>();
            List<KGas> GasIn = new List<KGas>();
            List<KWind> WindIn = new List<KWind>();
            List<KHydro> HydroIn = new List<KHydro>();
            List<KShear> ShearIn = new List<KShear>();
            List<KVortex> VortexIn = new List<KVortex>();
            List<KPlanar> PlanarIn = new List<KPlanar>();
            List<K4Equalize> EqualIn = new List<K4Equalize>();
            List<KPullToSurf> PullSIn = new List<KPullToSurf>();
            List<KPullToMesh> PullMIn = new List<KPullToMesh>();
            List<KPullCurve> PullCIn = new List<KPullCurve>();
            List<KCollideSurf> CollideSIn = new List<KCollideSurf>();
            List<KCollideMesh> CollideMIn = new List<KCollideMesh>();
            List<KRocket> RocketIn = new List<KRocket>();
            List<KLapSmooth> LapIn = new List<KLapSmooth>();
            List<KFair> FairIn = new List<KFair>();
            List<KLevelSet> LevelIn = new List<KLevelSet>();
            List<KDevelop> DevelopIn = new List<KDevelop>();
            List<KEqualizeN> EqNIn = new List<KEqualizeN>();
            List<KEqualizeAngles> EqAIn = new List<KEqualizeAngles>();
            List<KConic> ConicIn = new List<KConic>();
            List<KPointParticle> PointIn = new List<KPointParticle>();
            List<KAnchorSpring> AnchorSpringIn = new List<KAnchorSpring>();
            List<KEqualSums> EqSumIn = new List<KEqualSums>();
            List<KHinge> HingeIn = new List<KHinge>();
            List<KReMesh> ReMeshIn = new List<KReMesh>();
            List<KAnchorXYZ> AnchorXYZIn = new List<KAnchorXYZ>();
            List<KStressAlign> StressAlignIn = new List<KStressAlign>();
            List<KBoxCollide> BoxCIn = new List<KBoxCollide>();
            List<KLineLine> LLIn = new List<KLineLine>();
            List<KProj> ProjIn = new List<KProj>();
            List<KPointLine> PointLIn = new List<KPointLine>();
            List<KSphereCollide> SCollideIn = new List<KSphereCollide>();
            List<KTet> TetIn = new List<KTet>();
            List<KTri> TriIn = new List<KTri>();
            List<KRigidBody> RBIn = new List<KRigidBody>();
            List<KGString> GSIn = new List<KGString>();
            List<KSoap> SoapIn = new List<KSoap>();
            List<KTriWeight> TriWeightIn = new List<KTriWeight>();

            // Each wrapped value is tested against the types in this fixed order and goes into the
            // first list whose type it matches; a value of any other type, including a null Value,
            // falls through to the error branch.
            for(int i=0; i<WrapInputs.Count; i++) {
               
                
                if((WrapInputs[i].Value as KSpring) != null) 
                    SpringsIn.Add((KSpring)WrapInputs[i].Value); 
                
                else if((WrapInputs[i].Value as KSpring2) != null) 
                    SpringsIn2.Add((KSpring2)WrapInputs[i].Value);
                
                else if((WrapInputs[i].Value as KMirror) != null) 
                    MirrorIn.Add((KMirror)WrapInputs[i].Value);
                
                else if((WrapInputs[i].Value as KFDspring) != null) 
                    FDspringsIn.Add((KFDspring)WrapInputs[i].Value);
                
                else if((WrapInputs[i].Value as KTLock) != null) 
                    TLockIn.Add((KTLock)WrapInputs[i].Value);
                
                else if((WrapInputs[i].Value as KPlaw) != null) 
                    PLawIn.Add((KPlaw)WrapInputs[i].Value); 
                
                else if((WrapInputs[i].Value as KUForce) != null) 
                    UniFIn.Add((KUForce)WrapInputs[i].Value);
                
                else if((WrapInputs[i].Value as KBend) != null) 
                    BendIn.Add((KBend)WrapInputs[i].Value);
                
                else if((WrapInputs[i].Value as KAlign) != null) 
                    AlignIn.Add((KAlign)WrapInputs[i].Value);
                
                else if((WrapInputs[i].Value as KPressure) != null) 
                    PressureIn.Add((KPressure)WrapInputs[i].Value);
                
                else if((WrapInputs[i].Value as KGas) != null) 
                    GasIn.Add((KGas)WrapInputs[i].Value);
                
                else if((WrapInputs[i].Value as KWind) != null) 
                    WindIn.Add((KWind)WrapInputs[i].Value);
                
                else if((WrapInputs[i].Value as KHydro) != null) 
                    HydroIn.Add((KHydro)WrapInputs[i].Value);
                
                else if((WrapInputs[i].Value as KShear) != null) 
                    ShearIn.Add((KShear)WrapInputs[i].Value);
                
                else if((WrapInputs[i].Value as KVortex) != null) 
                    VortexIn.Add((KVortex)WrapInputs[i].Value);
                
                else if((WrapInputs[i].Value as KPlanar) != null) 
                    PlanarIn.Add((KPlanar)WrapInputs[i].Value);
                
                else if((WrapInputs[i].Value as K4Equalize) != null) 
                    EqualIn.Add((K4Equalize)WrapInputs[i].Value);
                
                else if((WrapInputs[i].Value as KEqualizeN) != null) 
                    EqNIn.Add((KEqualizeN)WrapInputs[i].Value);
                
                else if((WrapInputs[i].Value as KEqualizeAngles) != null) 
                    EqAIn.Add((KEqualizeAngles)WrapInputs[i].Value);
                
                else if((WrapInputs[i].Value as KPullToSurf) != null) 
                    PullSIn.Add((KPullToSurf)WrapInputs[i].Value);
                
                else if((WrapInputs[i].Value as KPullToMesh) != null) 
                    PullMIn.Add((KPullToMesh)WrapInputs[i].Value);
                
                else if((WrapInputs[i].Value as KPullCurve) != null) 
                    PullCIn.Add((KPullCurve)WrapInputs[i].Value);
                
                else if((WrapInputs[i].Value as KCollideSurf) != null) 
                    CollideSIn.Add((KCollideSurf)WrapInputs[i].Value);
                
                else if((WrapInputs[i].Value as KCollideMesh) != null) 
                    CollideMIn.Add((KCollideMesh)WrapInputs[i].Value);
                
                else if((WrapInputs[i].Value as KRocket) != null) 
                    RocketIn.Add((KRocket)WrapInputs[i].Value);
                
                else if((WrapInputs[i].Value as KLapSmooth) != null) 
                    LapIn.Add((KLapSmooth)WrapInputs[i].Value);
                
                else if((WrapInputs[i].Value as KFair) != null) 
                    FairIn.Add((KFair)WrapInputs[i].Value);
                
                else if((WrapInputs[i].Value as KLevelSet) != null) 
                    LevelIn.Add((KLevelSet)WrapInputs[i].Value);
                
                else if((WrapInputs[i].Value as KDevelop) != null) 
                    DevelopIn.Add((KDevelop)WrapInputs[i].Value);
                
                else if((WrapInputs[i].Value as KConic) != null) 
                    ConicIn.Add((KConic)WrapInputs[i].Value);
                
                else if((WrapInputs[i].Value as KPointParticle) != null) 
                    PointIn.Add((KPointParticle)WrapInputs[i].Value);
                
                else if((WrapInputs[i].Value as KAnchorSpring) != null) 
                    AnchorSpringIn.Add((KAnchorSpring)WrapInputs[i].Value);
                
                else if((WrapInputs[i].Value as KEqualSums) != null) 
                    EqSumIn.Add((KEqualSums)WrapInputs[i].Value);
                
                else if((WrapInputs[i].Value as KHinge) != null) 
                    HingeIn.Add((KHinge)WrapInputs[i].Value);
                
                else if((WrapInputs[i].Value as KReMesh) != null) 
                    ReMeshIn.Add((KReMesh)WrapInputs[i].Value);
                
                else if((WrapInputs[i].Value as KAnchorXYZ) != null)
                    AnchorXYZIn.Add((KAnchorXYZ)WrapInputs[i].Value);
                
                else if ((WrapInputs[i].Value as KStressAlign) != null)
                    StressAlignIn.Add((KStressAlign)WrapInputs[i].Value);
                
                else if ((WrapInputs[i].Value as KBoxCollide) != null)
                    BoxCIn.Add((KBoxCollide)WrapInputs[i].Value);
                
                else if ((WrapInputs[i].Value as KLineLine) != null)
                    LLIn.Add((KLineLine)WrapInputs[i].Value);
                
                else if ((WrapInputs[i].Value as KProj) != null)
                    ProjIn.Add((KProj)WrapInputs[i].Value);

                else if ((WrapInputs[i].Value as KPointLine) != null)
                    PointLIn.Add((KPointLine)WrapInputs[i].Value);
                
                else if ((WrapInputs[i].Value as KSphereCollide) != null)
                    SCollideIn.Add((KSphereCollide)WrapInputs[i].Value);
                
                else if ((WrapInputs[i].Value as KTet) != null)
                    TetIn.Add((KTet)WrapInputs[i].Value);
                
                else if ((WrapInputs[i].Value as KTri) != null)
                    TriIn.Add((KTri)WrapInputs[i].Value);

                else if ((WrapInputs[i].Value as KRigidBody) != null)
                    RBIn.Add((KRigidBody)WrapInputs[i].Value);
                
                else if ((WrapInputs[i].Value as KGString) != null)
                    GSIn.Add((KGString)WrapInputs[i].Value);
                
                else if ((WrapInputs[i].Value as KSoap) != null)
                    SoapIn.Add((KSoap)WrapInputs[i].Value);
                
                else if ((WrapInputs[i].Value as KTriWeight) != null)
                    TriWeightIn.Add((KTriWeight)WrapInputs[i].Value);

                else
                {
                    // Returning here skips setup, simulation and all SetData calls, so the outputs
                    // stay empty for this solve and the error names the offending item index.
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "An invalid type was connected to the Force objects input, check item " + i);
                    return;
                }
            }
         
            
            //ADD DATA TO PARTICLE LIST
            if ((m_form != null && this.reset) || (m_form == null && reset != false))
            {   
                // Setup runs when a form is attached and its reset property is true, or when no
                // form exists and the SimulationReset input is true; otherwise m_psystem keeps its
                // current lists and only the parameter refresh and one integration step follow.
                m_psystem.m_settle = kan_settle;

                // Positive restitution and tumble are stored as their square roots, so 0.25
                // becomes 0.5 and 1 stays 1; zero or negative values are passed through unchanged
                // instead of producing NaN from Math.Sqrt.
                if (kan_restitution > 0) { m_psystem.m_restitution = Math.Sqrt(kan_restitution); }
                else { m_psystem.m_restitution = kan_restitution; }
                if (kan_tumble > 0) { m_psystem.m_tumble = Math.Sqrt(kan_tumble); }
                else { m_psystem.m_tumble = kan_tumble; }


                // Clearing the system before refilling lets every parallel list start at length
                // zero; several regions below read entry i back right after adding it, which is
                // only correct when that list held i entries before element i.
                m_psystem.Clear();
                //remove all previous input points
                forceLocations.Clear();

                #region inputs

                #region box collide
                // Box collide is processed first, so its corner points receive the lowest particle
                // indices. Each element stores eleven settings and four point indices, one each in
                // the A1, A2, B1 and B2 lists, so entry i of all fifteen lists describes box
                // element i.
                for (int i = 0; i < BoxCIn.Count; i++)
                {
                    //pass all specific BoxCollide settings to the specific BoxCollide solvers
                    m_psystem.m_BoxCollide_strength.Add(BoxCIn[i].Strength);
                    m_psystem.m_BoxCollide_VolumePreserve.Add(BoxCIn[i].VolumePreserve);
                    m_psystem.m_BoxCollideAX.Add(BoxCIn[i].AX);
                    m_psystem.m_BoxCollideAY.Add(BoxCIn[i].AY);
                    m_psystem.m_BoxCollideAZ.Add(BoxCIn[i].AZ);
                    m_psystem.m_BoxCollideBX.Add(BoxCIn[i].BX);
                    m_psystem.m_BoxCollideBY.Add(BoxCIn[i].BY);
                    m_psystem.m_BoxCollideBZ.Add(BoxCIn[i].BZ);
                    m_psystem.m_BoxCollide_A_Volume.Add(BoxCIn[i].A_Volume);
                    m_psystem.m_BoxCollide_B_Volume.Add(BoxCIn[i].B_Volume);
                    m_psystem.m_BoxCollide_DimPreserve.Add(BoxCIn[i].DimPreserve);

                    // Merge pattern used by most regions: find the first stored location within
                    // tol on every axis and record its index, otherwise append the point and
                    // record the new last index. Appends wait until all searches of the element
                    // are done, so two corners of one box that coincide only with each other still
                    // become two separate particles.
                    bool A1Found = false;
                    bool A2Found = false;
                    bool B1Found = false;
                    bool B2Found = false;
                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to KAlign solver 
                        if (OrthoClose(BoxCIn[i].A1, forceLocations[k], tol))
                        {
                            m_psystem.m_BoxCollideA1.Add(k);
                            A1Found = true;
                            break;
                        }

                    }
                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to KAlign solver 
                        if (OrthoClose(BoxCIn[i].A2, forceLocations[k], tol))
                        {
                            m_psystem.m_BoxCollideA2.Add(k);
                            A2Found = true;
                            break;
                        }

                    }
                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to KAlign solver 
                        if (OrthoClose(BoxCIn[i].B1, forceLocations[k], tol))
                        {
                            m_psystem.m_BoxCollideB1.Add(k);
                            B1Found = true;
                            break;
                        }

                    }
                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to KAlign solver 
                        if (OrthoClose(BoxCIn[i].B2, forceLocations[k], tol))
                        {
                            m_psystem.m_BoxCollideB2.Add(k);
                            B2Found = true;
                            break;
                        }

                    }
                    // Example: with 10 stored locations and neither A1 nor A2 matched, A1 is
                    // appended at index 10 and A2 at index 11, and those numbers go into the A1
                    // and A2 lists.
                    if (!A1Found)
                    {
                        forceLocations.Add(BoxCIn[i].A1);
                        m_psystem.m_BoxCollideA1.Add(forceLocations.Count - 1); //else add current point index 
                    }
                    if (!A2Found)
                    {
                        forceLocations.Add(BoxCIn[i].A2);
                        m_psystem.m_BoxCollideA2.Add(forceLocations.Count - 1); //else add current point index 
                    }
                    if (!B1Found)
                    {
                        forceLocations.Add(BoxCIn[i].B1);
                        m_psystem.m_BoxCollideB1.Add(forceLocations.Count - 1); //else add current point index 
                    }
                    if (!B2Found)
                    {
                        forceLocations.Add(BoxCIn[i].B2);
                        m_psystem.m_BoxCollideB2.Add(forceLocations.Count - 1); //else add current point index 
                    }
                }
                #endregion
                #region element points

                // Free particles are merged into the location list but record no index here; their
                // initial velocity and mass are applied by position later, when the particle
                // arrays are seeded.
                for (int i = 0; i < PointIn.Count; i++)
                {
                    bool closeFound = false;
                    for (int j = 0; j < forceLocations.Count; j++)
                    {
                        if (OrthoClose(PointIn[i].Position, forceLocations[j], tol))
                        {
                            closeFound = true;
                            break;
                        }
                    }
                    if (!closeFound) { forceLocations.Add(PointIn[i].Position); }
                }
                #endregion
                #region mirror
                // Mirror elements hold a strength and four point indices in m_mirrA to m_mirrD, so
                // entry i of all five lists belongs to mirror element i.
                for (int i = 0; i < MirrorIn.Count; i++)
                {
                    //pass all specific Mirror settings to the specific Mirror solvers
                    m_psystem.m_mirrstrength.Add(MirrorIn[i].MirrorStrength);


                    bool closeFoundA = false;
                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to mirror solver 
                        if (OrthoClose(MirrorIn[i].MirrorA, forceLocations[k], tol))
                        {
                            m_psystem.m_mirrA.Add(k);
                            closeFoundA = true;
                            break;
                        }

                    }

                    bool closeFoundB = false;
                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to mirror solver 
                        if (OrthoClose(MirrorIn[i].MirrorB, forceLocations[k], tol))
                        {
                            m_psystem.m_mirrB.Add(k);
                            closeFoundB = true;
                            break;
                        }

                    }


                    bool closeFoundC = false;
                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to mirror solver 
                        if (OrthoClose(MirrorIn[i].MirrorC, forceLocations[k], tol))
                        {
                            m_psystem.m_mirrC.Add(k);
                            closeFoundC = true;
                            break;
                        }

                    }

                    bool closeFoundD = false;
                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to mirror solver 
                        if (OrthoClose(MirrorIn[i].MirrorD, forceLocations[k], tol))
                        {
                            m_psystem.m_mirrD.Add(k);
                            closeFoundD = true;
                            break;
                        }

                    }

                    // Unmatched points are appended in A, B, C, D order, so a mirror with no
                    // existing points receives four consecutive new indices.
                    if (!closeFoundA)
                    {
                        forceLocations.Add(MirrorIn[i].MirrorA);
                        m_psystem.m_mirrA.Add(forceLocations.Count - 1); //else add current point index 
                    }

                    if (!closeFoundB)
                    {
                        forceLocations.Add(MirrorIn[i].MirrorB);
                        m_psystem.m_mirrB.Add(forceLocations.Count - 1);//else add current point index 
                    }

                    if (!closeFoundC)
                    {
                        forceLocations.Add(MirrorIn[i].MirrorC);
                        m_psystem.m_mirrC.Add(forceLocations.Count - 1); //else add current point index 
                    }

                    if (!closeFoundD)
                    {
                        forceLocations.Add(MirrorIn[i].MirrorD);
                        m_psystem.m_mirrD.Add(forceLocations.Count - 1);//else add current point index 
                    }


                }
                #endregion
                #region LineLine
                // Line-line elements store strength, upper and lower cutoff, offset, exponent and
                // a distance check, plus the two endpoints of each of the two lines.
                for (int i = 0; i < LLIn.Count; i++)
                {
                    //pass all specific lineline settings to the specific LL solvers
                    m_psystem.m_LL_Strength.Add(LLIn[i].Strength);
                    m_psystem.m_LL_UCutoff.Add(LLIn[i].UpperCutoff);
                    m_psystem.m_LL_LCutoff.Add(LLIn[i].LowerCutoff);
                    m_psystem.m_LL_Offset.Add(LLIn[i].Offset);
                    m_psystem.m_LL_Exponent.Add(LLIn[i].Exponent);
                    // The distance check is the length of the first line plus the length of the
                    // second plus the offset, taken from the input endpoints: lengths 3 and 4 with
                    // offset 0.5 give 7.5. The override loop refreshes the other five values but
                    // leaves this one at its setup value.
                    m_psystem.m_LL_DistanceCheck.Add(LLIn[i].L1_EndA.DistanceTo(LLIn[i].L1_EndB) + LLIn[i].L2_EndA.DistanceTo(LLIn[i].L2_EndB) + LLIn[i].Offset);


                    bool L1AFound = false;
                    bool L1BFound = false;
                    bool L2AFound = false;
                    bool L2BFound = false;

                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to KAlign solver 
                        if (OrthoClose(LLIn[i].L1_EndA, forceLocations[k], tol))
                        {
                            m_psystem.m_LL_L1A.Add(k);
                            L1AFound = true;
                            break;
                        }

                    }
                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to KAlign solver 
                        if (OrthoClose(LLIn[i].L1_EndB, forceLocations[k], tol))
                        {
                            m_psystem.m_LL_L1B.Add(k);
                            L1BFound = true;
                            break;
                        }

                    }
                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to KAlign solver 
                        if (OrthoClose(LLIn[i].L2_EndA, forceLocations[k], tol))
                        {
                            m_psystem.m_LL_L2A.Add(k);
                            L2AFound = true;
                            break;
                        }

                    }
                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to KAlign solver 
                        if (OrthoClose(LLIn[i].L2_EndB, forceLocations[k], tol))
                        {
                            m_psystem.m_LL_L2B.Add(k);
                            L2BFound = true;
                            break;
                        }

                    }

                    if (!L1AFound)
                    {
                        forceLocations.Add(LLIn[i].L1_EndA);
                        m_psystem.m_LL_L1A.Add(forceLocations.Count - 1); //else add current point index 
                    }
                    if (!L1BFound)
                    {
                        forceLocations.Add(LLIn[i].L1_EndB);
                        m_psystem.m_LL_L1B.Add(forceLocations.Count - 1);//else add current point index 
                    }
                    if (!L2AFound)
                    {
                        forceLocations.Add(LLIn[i].L2_EndA);
                        m_psystem.m_LL_L2A.Add(forceLocations.Count - 1); //else add current point index 
                    }
                    if (!L2BFound)
                    {
                        forceLocations.Add(LLIn[i].L2_EndB);
                        m_psystem.m_LL_L2B.Add(forceLocations.Count - 1);//else add current point index 
                    }
                }
                #endregion
                #region spring
                // Springs of both types and anchor springs share one set of lists (stiffness,
                // damping, length, cutoffs, plasticity, start, end, broken); these springs are
                // added first, so spring i of this type is entry i of every shared list.
                for (int i = 0; i < SpringsIn.Count; i++)
                {
                    //pass all spring specific settings to the specific spring solvers
                    m_psystem.m_spring_stiff.Add(SpringsIn[i].SpringStiffnesses);
                    m_psystem.m_spring_damp.Add(SpringsIn[i].SpringDampings);
                    m_psystem.m_spring_length.Add(SpringsIn[i].SpringLengths);
                    // One signed cutoff picks which bound is used: 0 clears both, a positive value
                    // becomes the upper cutoff with lower 0, and a negative value becomes the
                    // lower cutoff after a sign flip, so -2.5 gives upper 0 and lower 2.5.
                    if (SpringsIn[i].SpringCutoffs == 0) { m_psystem.m_spring_upperCutoff.Add(0); m_psystem.m_spring_lowerCutoff.Add(0); }
                    else if (SpringsIn[i].SpringCutoffs > 0) { m_psystem.m_spring_upperCutoff.Add(SpringsIn[i].SpringCutoffs); m_psystem.m_spring_lowerCutoff.Add(0); }
                    else { m_psystem.m_spring_upperCutoff.Add(0); m_psystem.m_spring_lowerCutoff.Add(-1 * SpringsIn[i].SpringCutoffs); }
                    m_psystem.m_spring_plasticity.Add(SpringsIn[i].SpringPlasticity);

                    bool closeFoundStart = false;
                    bool closeFoundEnd = false;

                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to spring solver 
                        if (OrthoClose(SpringsIn[i].SpringStart, forceLocations[k], tol))
                        {
                            m_psystem.m_spring_start.Add(k);
                            closeFoundStart = true;
                            break;
                        }

                    }

                    for (int k = 0; k < forceLocations.Count; k++)
                    {
                        if (OrthoClose(SpringsIn[i].SpringEnd, forceLocations[k], tol))
                        {
                            m_psystem.m_spring_end.Add(k);
                            closeFoundEnd = true;
                            break;
                        }

                    }
                    if (!closeFoundStart)
                    {
                        forceLocations.Add(SpringsIn[i].SpringStart);
                        m_psystem.m_spring_start.Add(forceLocations.Count-1); //else add current point index 
                    }
                    
                    if (!closeFoundEnd)
                    {
                        forceLocations.Add(SpringsIn[i].SpringEnd);
                        m_psystem.m_spring_end.Add(forceLocations.Count-1);//else add current point index 
                    }

                    // Each spring starts unbroken; adding this flag per spring keeps
                    // m_spring_broken the same length as the other shared spring lists.
                    m_psystem.m_spring_broken.Add(false);

                }
                

                // The second spring type appends to the same shared lists right after the first,
                // so its element i lands at index SpringsIn.Count + i, the offset the override
                // loop uses. Its cutoffs arrive as separate upper and lower values and are stored
                // as given.
                for (int i = 0; i < SpringsIn2.Count; i++)
                {
                    //pass all spring specific settings to the specific spring solvers
                    m_psystem.m_spring_stiff.Add(SpringsIn2[i].SpringStiffnesses);
                    m_psystem.m_spring_damp.Add(SpringsIn2[i].SpringDampings);
                    m_psystem.m_spring_length.Add(SpringsIn2[i].SpringLengths);
                    m_psystem.m_spring_upperCutoff.Add(SpringsIn2[i].SpringUpperCutoff);
                    m_psystem.m_spring_lowerCutoff.Add(SpringsIn2[i].SpringLowerCutoff);
                    m_psystem.m_spring_plasticity.Add(SpringsIn2[i].SpringPlasticity);

                    bool closeFoundStart = false;
                    bool closeFoundEnd = false;

                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to spring solver 
                        if (OrthoClose(SpringsIn2[i].SpringStart, forceLocations[k], tol))
                        {

                            m_psystem.m_spring_start.Add(k);
                            closeFoundStart = true;
                            break;
                        }

                    }

                    for (int k = 0; k < forceLocations.Count; k++)
                    {
                        if (OrthoClose(SpringsIn2[i].SpringEnd, forceLocations[k], tol))
                        {
                            m_psystem.m_spring_end.Add(k);
                            closeFoundEnd = true;
                            break;
                        }

                    }

                    if (!closeFoundStart)
                    {
                        forceLocations.Add(SpringsIn2[i].SpringStart);
                        m_psystem.m_spring_start.Add(forceLocations.Count-1); //else add current point index 
                    }
                    if (!closeFoundEnd)
                    {
                        forceLocations.Add(SpringsIn2[i].SpringEnd);
                        m_psystem.m_spring_end.Add(forceLocations.Count-1);//else add current point index 
                    }
                    m_psystem.m_spring_broken.Add(false);
                }
                #endregion

                #region FDspring
                // FD springs use their own lists for damping, rest length, stiffness and target
                // force, separate from the shared spring lists, with start and end indices matched
                // as for ordinary springs.
                for (int i = 0; i < FDspringsIn.Count; i++)
                {
                    //pass all spring specific settings to the specific spring solvers
                    m_psystem.m_FDdamping.Add(FDspringsIn[i].FDspringDamp);
                    m_psystem.m_FDrestLength.Add(FDspringsIn[i].FDspringRestLength);
                    m_psystem.m_FDstiffness.Add(FDspringsIn[i].FDspringStiff);
                    m_psystem.m_FDtargetForce.Add(FDspringsIn[i].FDspringTargForce);

                    bool closeFoundStart = false;
                    bool closeFoundEnd = false;

                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to spring solver 
                        if (OrthoClose(FDspringsIn[i].FDspringStart, forceLocations[k], tol))
                        {
                            m_psystem.m_FDspringStart.Add(k);
                            closeFoundStart = true;
                            break;
                        }

                    }

                    for (int k = 0; k < forceLocations.Count; k++)
                    {
                        if (OrthoClose(FDspringsIn[i].FDspringEnd, forceLocations[k], tol))
                        {
                            m_psystem.m_FDspringEnd.Add(k);
                            closeFoundEnd = true;
                            break;
                        }

                    }
                    if (!closeFoundStart)
                    {
                        forceLocations.Add(FDspringsIn[i].FDspringStart);
                        m_psystem.m_FDspringStart.Add(forceLocations.Count-1); //else add current point index 
                    }
                    if (!closeFoundEnd)
                    {
                        forceLocations.Add(FDspringsIn[i].FDspringEnd);
                        m_psystem.m_FDspringEnd.Add(forceLocations.Count-1);//else add current point index 
                    }
                }
                #endregion

                #region plaw
                // Power-law elements store exponent, strength, cutoff and a derived cutoff value,
                // plus start and end indices.
                for (int i = 0; i < PLawIn.Count; i++)
                {
                    //pass all plaw specific settings to the specific spring solvers
                    m_psystem.m_plaw_exponent.Add(PLawIn[i].PlawExponent);
                    m_psystem.m_plaw_strength.Add(PLawIn[i].PlawStrength);
                    m_psystem.m_plaw_cutoff.Add(PLawIn[i].PlawCutoff);
                    // Reads back entry i of m_plaw_cutoff, which is the cutoff just added only
                    // because the list held exactly i entries before this element; the result is
                    // stored alongside in m_pcutoff_sq.
                    m_psystem.m_pcutoff_sq.Add(Kangaroo.Utility.KUtil.Sqr(m_psystem.m_plaw_cutoff[i]));

                    bool closeFoundStart = false;
                    bool closeFoundEnd = false;

                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to plaw solver 
                        if (OrthoClose(PLawIn[i].PlawStart, forceLocations[k], tol))
                        {
                            m_psystem.m_plaw_start.Add(k);
                            closeFoundStart = true;
                            break;
                        }

                    }

                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to plaw solver 
                        if ((OrthoClose(PLawIn[i].PlawEnd, forceLocations[k], tol)))
                        {
                            m_psystem.m_plaw_end.Add(k);
                            closeFoundEnd = true;
                            break;
                        }

                    }
                    if (!closeFoundStart)
                    {
                        forceLocations.Add(PLawIn[i].PlawStart);
                        m_psystem.m_plaw_start.Add(forceLocations.Count-1); //else add new point index 
                    }
                    if (!closeFoundEnd)
                    {
                        forceLocations.Add(PLawIn[i].PlawEnd);
                        m_psystem.m_plaw_end.Add(forceLocations.Count-1);//else add new point index 
                    }

                }
                #endregion

                #region UnaryForce
                // Unary forces attach one vector to one particle; the same m_uforcevector list is
                // also passed directly to the Archimedes integrator during simulation.
                for (int i = 0; i < UniFIn.Count; i++)
                {
                    m_psystem.m_uforcevector.Add(UniFIn[i].UForceVector);

                    bool closeFoundStart = false;

                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to plaw solver 
                        if (OrthoClose(UniFIn[i].UForceStart, forceLocations[k], tol))
                        {
                            m_psystem.m_unary.Add(k);
                            closeFoundStart = true;
                            break;
                        }

                    }

                    if (!closeFoundStart)
                    {
                        forceLocations.Add(UniFIn[i].UForceStart);
                        m_psystem.m_unary.Add(forceLocations.Count-1);//else add current point index 
                    }
                }
                #endregion

                #region ProjF
                // Projection elements store a vector and two particle indices; the vector is
                // refreshed each solve by the override loop, the indices only at reset.
                for (int i = 0; i < ProjIn.Count; i++)
                {
                    m_psystem.m_ProjV.Add(ProjIn[i].KProjV);

                    bool closeFoundStart = false;
                    bool closeFoundEnd = false;

                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to spring solver 
                        if (OrthoClose(ProjIn[i].KProjP1, forceLocations[k], tol))
                        {
                            m_psystem.m_ProjFP1.Add(k);
                            closeFoundStart = true;
                            break;
                        }

                    }

                    for (int k = 0; k < forceLocations.Count; k++)
                    {
                        if (OrthoClose(ProjIn[i].KProjP2, forceLocations[k], tol))
                        {
                            m_psystem.m_ProjFP2.Add(k);
                            closeFoundEnd = true;
                            break;
                        }

                    }
                    if (!closeFoundStart)
                    {
                        forceLocations.Add(ProjIn[i].KProjP1);
                        m_psystem.m_ProjFP1.Add(forceLocations.Count-1); //else add current point index 
                    }
                    if (!closeFoundEnd)
                    {
                        forceLocations.Add(ProjIn[i].KProjP2);
                        m_psystem.m_ProjFP2.Add(forceLocations.Count-1);//else add current point index 
                    }
                }
                #endregion

                #region Tet
                // Tetrahedra store Young's modulus, Poisson's ratio, four vertex indices and two
                // tensors precomputed from the input vertex positions.
                for (int i = 0; i < TetIn.Count; i++)
                {
                    m_psystem.m_Tet_E.Add(TetIn[i].Young);
                    m_psystem.m_Tet_Nu.Add(TetIn[i].Poiss);

                    bool V0CloseFound = false;
                    bool V1CloseFound = false;
                    bool V2CloseFound = false;
                    bool V3CloseFound = false;

                    // Unlike the single-point searches, this scan does not stop at a match: each
                    // stored location is tested against V0, V1, V2 and V3 in that order and
                    // credited to the first one it is close to, and the loop only stops early at a
                    // location that matches none of them once all four flags are set.
                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to spring solver 
                        if (OrthoClose(TetIn[i].V0, forceLocations[k], tol))
                        {
                            m_psystem.m_Tet_V0.Add(k);
                            V0CloseFound = true;
                        }
                        else if (OrthoClose(TetIn[i].V1, forceLocations[k], tol))
                        {
                            m_psystem.m_Tet_V1.Add(k);
                            V1CloseFound = true;
                        }
                        else if (OrthoClose(TetIn[i].V2, forceLocations[k], tol))
                        {
                            m_psystem.m_Tet_V2.Add(k);
                            V2CloseFound = true;
                        }
                        else if (OrthoClose(TetIn[i].V3, forceLocations[k], tol))
                        {
                            m_psystem.m_Tet_V3.Add(k);
                            V3CloseFound = true;
                        } else if (V0CloseFound && V1CloseFound && V2CloseFound && V3CloseFound) break; //if true, all points have been found, break the loop;

                    }
                    if (!V0CloseFound)
                    {
                        forceLocations.Add(TetIn[i].V0);
                        m_psystem.m_Tet_V0.Add(forceLocations.Count - 1); //else add current point index 
                    }
                    if (!V1CloseFound)
                    {
                        forceLocations.Add(TetIn[i].V1);
                        m_psystem.m_Tet_V1.Add(forceLocations.Count - 1);//else add current point index 
                    }
                    if (!V2CloseFound)
                    {
                        forceLocations.Add(TetIn[i].V2);
                        m_psystem.m_Tet_V2.Add(forceLocations.Count - 1);//else add current point index 
                    }
                    if (!V3CloseFound)
                    {
                        forceLocations.Add(TetIn[i].V3);
                        m_psystem.m_Tet_V3.Add(forceLocations.Count - 1);//else add current point index 
                    }



                    // D1 and D2 below are built from Young's modulus and Poisson's ratio.
                    double young = TetIn[i].Young;
                    double poisson = TetIn[i].Poiss;

                    // Edge vectors run from V0 to the other three vertices and use the input
                    // positions, not the merged locations.
                    Vector3d[] EM = new Vector3d[3];
                    EM[0] = new Vector3d(TetIn[i].V1 - TetIn[i].V0);
                    EM[1] = new Vector3d(TetIn[i].V2 - TetIn[i].V0);
                    EM[2] = new Vector3d(TetIn[i].V3 - TetIn[i].V0);

                    //calc volume
                    double vol = EM[0] * Vector3d.CrossProduct(EM[1], EM[2]);

                    // vol is the scalar triple product, the determinant of the three edges and six
                    // times the signed tetrahedron volume; a flat tetrahedron gives 0 and makes
                    // detInv infinite, and mirrored vertex order makes it negative.
                    double detInv = 1.0 / vol;

                    //calc wedges
                    Vector3d[] WM = new Vector3d[3];
                    for (int c = 0; c < 3; c++)
                    {
                        // Each wedge is the cross product of the other two edges divided by the
                        // determinant, which yields the dual basis: WM[c]·EM[c] = 1 and WM[c] is
                        // perpendicular to the other two edges. With edges along the unit axes,
                        // vol is 1 and WM equals EM.
                        WM[c] = Vector3d.CrossProduct(EM[(c + 1) % 3], EM[(c + 2) % 3]) * detInv;
                    }

                    //calc 
                    double[,] G = new double[3, 3];
                    double[,] HM = new double[3, 3];


                    for (int k = 0; k < 3; k++)
                    {
                        for (int j2 = 0; j2 < 3; j2++)
                        {
                            // G collects dot products of the edges, the rest metric in edge
                            // coordinates, and HM those of the dual vectors; since the dual
                            // vectors form the inverse of the edge matrix, HM is the inverse of G.
                            HM[k, j2] = WM[k] * WM[j2];
                            G[k, j2] = EM[k] * EM[j2];

                        }
                    }

                    // D1 is the Lamé constant Eν/((1+ν)(1−2ν)) and D2 = E/(1+ν) is twice the shear
                    // modulus; E = 1000 and ν = 0.25 give D1 = 400 and D2 = 800. A ratio of 0.5
                    // makes the D1 denominator zero.
                    double D1 = young * poisson / ((1.0 + poisson) * (1 - 2 * poisson));
                    double D2 = young / (1.0 + poisson);

                    double[, , ,] D = new double[3, 3, 3, 3];

                    for (int k = 0; k < 3; k++)
                    {
                        for (int l = 0; l < 3; l++)
                        {

                            for (int m = 0; m < 3; m++)
                            {

                                for (int n = 0; n < 3; n++)
                                {
                                    // Elasticity tensor in edge coordinates, built only from HM
                                    // and the two constants: D[k,l,m,n] = D1·HM[k,l]·HM[m,n] +
                                    // D2·HM[k,m]·HM[l,n], 81 entries per tetrahedron.
                                    D[k, l, m, n] = D1 * HM[k, l] * HM[m, n] + D2 * HM[k, m] * HM[l, n];
                                }
                            }
                        }
                    }

                    // Both tensors are added together, so entry i of the metric and elasticity
                    // lists matches m_Tet_E[i] and the four vertex index lists.
                    m_psystem.m_Tet_MetricTensor.Add(G);
                    m_psystem.m_Tet_Elasticity.Add(D);
                }
                #endregion
                #region Tri
                // Triangles store the same material constants and three vertex indices, and get 2D
                // versions of the metric and elasticity tensors.
                for (int i = 0; i < TriIn.Count; i++)
                {
                    m_psystem.m_Tri_E.Add(TriIn[i].Young);
                    m_psystem.m_Tri_Nu.Add(TriIn[i].Poiss);


                    bool V0CloseFound = false;
                    bool V1CloseFound = false;
                    bool V2CloseFound = false;

                    // Same scanning rule as for tetrahedra: each location is credited to the first
                    // of V0, V1, V2 it is close to, and the scan continues past matches.
                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to spring solver 
                        if (OrthoClose(TriIn[i].V0, forceLocations[k], tol))
                        {
                            m_psystem.m_Tri_V0.Add(k);
                            V0CloseFound = true;
                        }
                        else if (OrthoClose(TriIn[i].V1, forceLocations[k], tol))
                        {
                            m_psystem.m_Tri_V1.Add(k);
                            V1CloseFound = true;
                        }
                        else if (OrthoClose(TriIn[i].V2, forceLocations[k], tol))
                        {
                            m_psystem.m_Tri_V2.Add(k);
                            V2CloseFound = true;
                        }
                        else if (V0CloseFound && V1CloseFound && V2CloseFound)
                            break;
                    }
                    if (!V0CloseFound)
                    {
                        forceLocations.Add(TriIn[i].V0);
                        m_psystem.m_Tri_V0.Add(forceLocations.Count - 1); //else add current point index 
                    }
                    if (!V1CloseFound)
                    {
                        forceLocations.Add(TriIn[i].V1);
                        m_psystem.m_Tri_V1.Add(forceLocations.Count - 1);//else add current point index 
                    }
                    if (!V2CloseFound)
                    {
                        forceLocations.Add(TriIn[i].V2);
                        m_psystem.m_Tri_V2.Add(forceLocations.Count - 1);//else add current point index 
                    }
                    double young = TriIn[i].Young;
                    double poisson = TriIn[i].Poiss;

                    Vector3d[] EM = new Vector3d[2];
                    EM[0] = new Vector3d(TriIn[i].V1 - TriIn[i].V0);
                    EM[1] = new Vector3d(TriIn[i].V2 - TriIn[i].V0);

                    // Inverse edge lengths from the input positions; a zero-length edge makes them
                    // infinite.
                    double invLength0 = 1 / EM[0].Length;
                    double invLength1 = 1 / EM[1].Length;

                    //calc wedges
                    Vector3d[] WM = new Vector3d[2];
                    // Operators bind left to right, so the subtracted term is ((EM[0]·EM[1]) /
                    // |EM[1]|²)·EM[1], the part of EM[0] along EM[1]; what remains is the in-plane
                    // part of EM[0] perpendicular to EM[1]. WM_1 is built the same way with the
                    // edges swapped.
                    Vector3d WM_0 = EM[0] - invLength1 * invLength1 * EM[0] * EM[1] * EM[1];
                    Vector3d WM_1 = EM[1] - invLength0 * invLength0 * EM[1] * EM[0] * EM[0];
                    WM_0.Unitize();
                    WM_1.Unitize();
                    // After unitizing, each wedge is scaled by the inverse length of its own edge:
                    // perpendicular edges (2,0,0) and (0,3,0) give wedges (0.5,0,0) and (0,1/3,0).
                    WM[0] = WM_0 * invLength0;
                    WM[1] = WM_1 * invLength1;

                    //calc 
                    double[,] G = new double[2, 2];
                    double[,] HM = new double[2, 2];


                    // As for tetrahedra, HM holds dot products of the wedges and G those of the
                    // edges, now as 2×2 matrices.
                    for (int k = 0; k < 2; k++)
                    {

                        for (int j2 = 0; j2 < 2; j2++)
                        {
                            HM[k, j2] = WM[k] * WM[j2];
                            G[k, j2] = EM[k] * EM[j2];
                        }
                    }

                    // Same Lamé-type constants as for tetrahedra; the tensor below has 2×2×2×2 =
                    // 16 entries.
                    double D1 = young * poisson / ((1.0 + poisson) * (1 - 2 * poisson));
                    double D2 = young / (1.0 + poisson);

                    double[, , ,] D = new double[2, 2, 2, 2];

                    for (int k = 0; k < 2; k++)
                    {
                        for (int l = 0; l < 2; l++)
                        {

                            for (int m = 0; m < 2; m++)
                            {

                                for (int n = 0; n < 2; n++)
                                {
                                    D[k, l, m, n] = D1 * HM[k, l] * HM[m, n] + D2 * HM[k, m] * HM[l, n];
                                }
                            }
                        }
                    }
                    // Added per triangle so entry i lines up with m_Tri_E, m_Tri_Nu and the three
                    // vertex index lists.
                    m_psystem.m_Tri_MetricTensor.Add(G);
                    m_psystem.m_Tri_Elasticity.Add(D);
                }
                #endregion
                #region soap
                // Soap film elements store warp and weft stresses with three corner indices,
                // matched with the same continuing scan as triangles.
                for (int i = 0; i < SoapIn.Count; i++)
                {
                    m_psystem.m_SoapWarp.Add(SoapIn[i].WarpStress);
                    m_psystem.m_SoapWeft.Add(SoapIn[i].WeftStress);

                    bool P0CloseFound = false;
                    bool P1CloseFound = false;
                    bool P2CloseFound = false;

                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to spring solver 
                        if (OrthoClose(SoapIn[i].P0, forceLocations[k], tol))
                        {
                            m_psystem.m_SoapP0.Add(k);
                            P0CloseFound = true;
                        }
                        else if (OrthoClose(SoapIn[i].P1, forceLocations[k], tol))
                        {
                            m_psystem.m_SoapP1.Add(k);
                            P1CloseFound = true;
                        }
                        else if (OrthoClose(SoapIn[i].P2, forceLocations[k], tol))
                        {
                            m_psystem.m_SoapP2.Add(k);
                            P2CloseFound = true;
                        }
                        else if (P0CloseFound && P1CloseFound && P2CloseFound)
                            break;
                    }
                    if (!P0CloseFound)
                    {
                        forceLocations.Add(SoapIn[i].P0);
                        m_psystem.m_SoapP0.Add(forceLocations.Count - 1); //else add current point index 
                    }
                    if (!P1CloseFound)
                    {
                        forceLocations.Add(SoapIn[i].P1);
                        m_psystem.m_SoapP1.Add(forceLocations.Count - 1);//else add current point index 
                    }
                    if (!P2CloseFound)
                    {
                        forceLocations.Add(SoapIn[i].P2);
                        m_psystem.m_SoapP2.Add(forceLocations.Count - 1);//else add current point index 
                    }
                }
                #endregion
                #region triWeight
                // Weighted triangle elements store a cotan value and a weight with three corner
                // indices, matched with the same continuing scan.
                for (int i = 0; i < TriWeightIn.Count; i++)
                {
                    m_psystem.m_TriWeightCotan.Add(TriWeightIn[i].Cotan);
                    m_psystem.m_TriWeightWeight.Add(TriWeightIn[i].Weight);

                    bool P0CloseFound = false;
                    bool P1CloseFound = false;
                    bool P2CloseFound = false;

                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to spring solver 
                        if (OrthoClose(TriWeightIn[i].P0, forceLocations[k], tol))
                        {
                            m_psystem.m_TriWeightP0.Add(k);
                            P0CloseFound = true;
                        }
                        else if (OrthoClose(TriWeightIn[i].P1, forceLocations[k], tol))
                        {
                            m_psystem.m_TriWeightP1.Add(k);
                            P1CloseFound = true;
                        }
                        else if (OrthoClose(TriWeightIn[i].P2, forceLocations[k], tol))
                        {
                            m_psystem.m_TriWeightP2.Add(k);
                            P2CloseFound = true;
                        }
                        else if (P0CloseFound && P1CloseFound && P2CloseFound)
                            break;
                    }
                    if (!P0CloseFound)
                    {
                        forceLocations.Add(TriWeightIn[i].P0);
                        m_psystem.m_TriWeightP0.Add(forceLocations.Count - 1); //else add current point index 
                    }
                    if (!P1CloseFound)
                    {
                        forceLocations.Add(TriWeightIn[i].P1);
                        m_psystem.m_TriWeightP1.Add(forceLocations.Count - 1);//else add current point index 
                    }
                    if (!P2CloseFound)
                    {
                        forceLocations.Add(TriWeightIn[i].P2);
                        m_psystem.m_TriWeightP2.Add(forceLocations.Count - 1);//else add current point index 
                    }
                }
                #endregion
                #region rigidbody
                // Rigid bodies store a stiffness, four frame particles, vertex positions relative
                // to the frame and the particle indices of attached vertices.
                for (int i = 0; i < RBIn.Count; i++)
                {
                    m_psystem.m_RB_strength.Add(RBIn[i].Stiffness);


                    // The frame is always appended as four new locations with no merge test, the
                    // origin then the tips of the unit X, Y and Z axes, so every body adds four
                    // particles; their masses are set by position when the arrays are seeded.
                    forceLocations.Add(RBIn[i].BodyFrame.Origin);

                    m_psystem.m_RB_CofM.Add(forceLocations.Count - 1);


                    forceLocations.Add(RBIn[i].BodyFrame.PointAt(1,0,0));
                    m_psystem.m_RB_X.Add(forceLocations.Count - 1);


                    forceLocations.Add(RBIn[i].BodyFrame.PointAt(0, 1, 0));
                    m_psystem.m_RB_Y.Add(forceLocations.Count - 1);


                    forceLocations.Add(RBIn[i].BodyFrame.PointAt(0, 0, 1));
                    m_psystem.m_RB_Z.Add(forceLocations.Count - 1);


                    // Each vertex is mapped from BodyFrame onto WorldXY, giving coordinates
                    // relative to the frame: a vertex two units along the frame X axis from its
                    // origin becomes (2,0,0).
                    List<Vector3d> relativeVerts = new List<Vector3d>();
                    List<int> attachedIndices = new List<int>();
                    for (int k = 0; k < RBIn[i].Verts.Count; k++)
                    {
                        Point3d vert = RBIn[i].Verts[k];
                        Transform transform = Transform.PlaneToPlane(RBIn[i].BodyFrame, Plane.WorldXY);
                        vert.Transform(transform);
                        relativeVerts.Add((Vector3d)vert);

                        //add point forces for rigid body
                        for (int j = 0; j < forceLocations.Count; j++)
                        {   //if close point is found, add closest points index to bending solver 
                            // Vertices are only looked up, never appended; a vertex with no match
                            // adds nothing to attachedIndices while relativeVerts still gains an
                            // entry, so the two lists line up only when every vertex matches a
                            // stored location.
                            if (OrthoClose(RBIn[i].Verts[k], forceLocations[j], tol))
                            {
                                attachedIndices.Add(j);
                                break;
                            }
                        }
                    }
                    // Stored per body, so m_RB_relative[i] and m_RB_attached[i] belong to the same
                    // body as m_RB_strength[i].
                    m_psystem.m_RB_relative.Add(relativeVerts);
                    m_psystem.m_RB_attached.Add(attachedIndices);
                }
                #endregion
                #region translation lock
                // Translation locks store a translation value and two particle indices.
                for (int i = 0; i < TLockIn.Count; i++)
                {
                    //pass all tlock specific settings to the specific tlock solvers
                    m_psystem.m_TLockTrans.Add(TLockIn[i].KTLTrans);


                    bool closeFoundStart = false;
                    bool closeFoundEnd = false;

                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to spring solver 
                        if (OrthoClose(TLockIn[i].KTLPoint1, forceLocations[k], tol))
                        {
                            m_psystem.m_Tlock1.Add(k);
                            closeFoundStart = true;
                            break;
                        }

                    }

                    for (int k = 0; k < forceLocations.Count; k++)
                    {
                        if (OrthoClose(TLockIn[i].KTLPoint2, forceLocations[k], tol))
                        {
                            m_psystem.m_Tlock2.Add(k);
                            closeFoundEnd = true;
                            break;
                        }

                    }
                    if (!closeFoundStart)
                    {
                        forceLocations.Add(TLockIn[i].KTLPoint1);
                        m_psystem.m_Tlock1.Add(forceLocations.Count-1); //else add current point index 
                    }
                    if (!closeFoundEnd)
                    {
                        forceLocations.Add(TLockIn[i].KTLPoint2);
                        m_psystem.m_Tlock2.Add(forceLocations.Count-1);//else add current point index 
                    }
                }
                #endregion
                #region bending
                // Bending elements store a strength and a chord mode value with three points,
                // searched in the order Bend1, Bend2, Bend3.
                for (int i = 0; i < BendIn.Count; i++)
                {   //pass all bending specific settings to the specific bending solvers
                    m_psystem.m_bendstiff.Add(BendIn[i].BendStrength);
                    m_psystem.m_bendChordMd.Add(BendIn[i].BendChordMd);


                    //check whether first connection point is already in forcelocations 
                    bool closeFoundB1 = false;
                    bool closeFoundB2 = false;
                    bool closeFoundB3 = false;
                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to bending solver 
                        if (OrthoClose(BendIn[i].Bend1, forceLocations[k], tol))
                        {
                            m_psystem.m_bend1.Add(k);
                            closeFoundB1 = true;
                            break;
                        }
                    }
                    //check whether second connection point is already in forcelocations 
                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to bending solver 
                        if (OrthoClose(BendIn[i].Bend2, forceLocations[k], tol))
                        {
                            m_psystem.m_bend2.Add(k);
                            closeFoundB2 = true;
                            break;
                        }
                    }
                    //check whether third connection point is already in forcelocations 
                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to bending solver 
                        if (OrthoClose(BendIn[i].Bend3, forceLocations[k], tol))
                        {
                            m_psystem.m_bend3.Add(k);
                            closeFoundB3 = true;
                            break;
                        }
                    }

                    if (!closeFoundB1)
                    {
                        forceLocations.Add(BendIn[i].Bend1);
                        m_psystem.m_bend1.Add(forceLocations.Count-1); //else add new point index 
                    }
                    if (!closeFoundB2)
                    {
                        forceLocations.Add(BendIn[i].Bend2);
                        m_psystem.m_bend2.Add(forceLocations.Count-1);//else add new point index 
                    }
                    if (!closeFoundB3)
                    {
                        forceLocations.Add(BendIn[i].Bend3);
                        m_psystem.m_bend3.Add(forceLocations.Count-1);//else add new point index 
                    }
                }
                #endregion
                #region pressure `
                // Pressure elements store one strength and three corner indices.
                for (int i = 0; i < PressureIn.Count; i++)
                {//pass all pressure specific settings to the specific pressure solvers
                    m_psystem.m_pressure.Add(PressureIn[i].PressureStrength);
                    bool closeFoundP1 = false;
                    bool closeFoundP2 = false;
                    bool closeFoundP3 = false;
                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to pressure solver 
                        if (OrthoClose(PressureIn[i].Pressure1, forceLocations[k], tol))
                        {
                            m_psystem.m_press1.Add(k);
                            closeFoundP1 = true;
                            break;
                        }
                    }
                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to pressure solver 
                        if (OrthoClose(PressureIn[i].Pressure2, forceLocations[k], tol))
                        {
                            m_psystem.m_press2.Add(k);
                            closeFoundP2 = true;
                            break;
                        }
                    }
                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to pressure solver 
                        if (OrthoClose(PressureIn[i].Pressure3, forceLocations[k], tol))
                        {
                            m_psystem.m_press3.Add(k);
                            closeFoundP3 = true;
                            break;
                        }
                    }
                    if (!closeFoundP1)
                    {
                        forceLocations.Add(PressureIn[i].Pressure1);
                        m_psystem.m_press1.Add(forceLocations.Count-1); //else add new point index 
                    }
                    if (!closeFoundP2)
                    {
                        forceLocations.Add(PressureIn[i].Pressure2);
                        m_psystem.m_press2.Add(forceLocations.Count-1);//else add new point index 
                    }
                    if (!closeFoundP3)
                    {
                        forceLocations.Add(PressureIn[i].Pressure3);
                        m_psystem.m_press3.Add(forceLocations.Count-1);//else add new point index 
                    }
                }
                #endregion
                #region wind
                // Wind elements store vector, relative flag, strength and waterline with three
                // corner indices; later solves refresh only the vector and strength.
                for (int i = 0; i < WindIn.Count; i++)
                {   //pass all pressure specific settings to the specific pressure solvers
                    m_psystem.m_windvector.Add(WindIn[i].WindVec);
                    m_psystem.m_windRel.Add(WindIn[i].WindRel);
                    m_psystem.m_windStrength.Add(WindIn[i].WindStrength);
                    m_psystem.m_windWaterline.Add(WindIn[i].WindWaterline);
                    bool closeFoundP1 = false;
                    bool closeFoundP2 = false;
                    bool closeFoundP3 = false;
                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to wind solver 
                        if (OrthoClose(WindIn[i].Wind1, forceLocations[k], tol))
                        {
                            m_psystem.m_wind1.Add(k);
                            closeFoundP1 = true;
                            break;
                        }
                    }
                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to wind solver 
                        if (OrthoClose(WindIn[i].Wind2, forceLocations[k], tol))
                        {
                            m_psystem.m_wind2.Add(k);
                            closeFoundP2 = true;
                            break;
                        }
                    }
                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to wind solver 
                        if (OrthoClose(WindIn[i].Wind3, forceLocations[k], tol))
                        {
                            m_psystem.m_wind3.Add(k);
                            closeFoundP3 = true;
                            break;
                        }
                    }
                    if (!closeFoundP1)
                    {
                        forceLocations.Add(WindIn[i].Wind1);
                        m_psystem.m_wind1.Add(forceLocations.Count-1); //else add new point index 
                    }
                    if (!closeFoundP2)
                    {
                        forceLocations.Add(WindIn[i].Wind2);
                        m_psystem.m_wind2.Add(forceLocations.Count-1);//else add new point index 
                    }
                    if (!closeFoundP3)
                    {
                        forceLocations.Add(WindIn[i].Wind3);
                        m_psystem.m_wind3.Add(forceLocations.Count-1);//else add new point index 
                    }
                }
                #endregion
                #region hydro
                // Hydro uses straight distance instead of OrthoClose. The two tests differ:
                // offsets of 0.8·tol on every axis pass OrthoClose but are about 1.39·tol apart,
                // so they fail here, which means a point can merge in one region and not in
                // another.
                for (int i = 0; i < HydroIn.Count; i++)
                {   //pass all pressure specific settings to the specific pressure solvers
                    m_psystem.m_hydroDensity.Add(HydroIn[i].HydroDensity);
                    bool closeFoundP1 = false;
                    bool closeFoundP2 = false;
                    bool closeFoundP3 = false;

                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to pressure solver 
                        if (HydroIn[i].Hydro1.DistanceTo(forceLocations[k]) < tol)
                        {
                            m_psystem.m_hydro1.Add(k);
                            closeFoundP1 = true;
                            break;
                        }
                    }
                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to pressure solver 
                        if (HydroIn[i].Hydro2.DistanceTo(forceLocations[k]) < tol)
                        {
                            m_psystem.m_hydro2.Add(k);
                            closeFoundP2 = true;
                            break;
                        }
                    }
                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to pressure solver 
                        if (HydroIn[i].Hydro3.DistanceTo(forceLocations[k]) < tol)
                        {
                            m_psystem.m_hydro3.Add(k);
                            closeFoundP3 = true;
                            break;
                        }
                    }
                    if (!closeFoundP1)
                    {
                        forceLocations.Add(HydroIn[i].Hydro1);
                        m_psystem.m_hydro1.Add(forceLocations.Count-1); //else add new point index 
                    }
                    if (!closeFoundP2)
                    {
                        forceLocations.Add(HydroIn[i].Hydro2);
                        m_psystem.m_hydro2.Add(forceLocations.Count-1);//else add new point index 
                    }
                    if (!closeFoundP3)
                    {
                        forceLocations.Add(HydroIn[i].Hydro3);
                        m_psystem.m_hydro3.Add(forceLocations.Count-1);//else add new point index 
                    }
                }
                #endregion
                #region shear
                // Shear elements store strength, rest height, cutoff, exponent and a derived
                // cutoff value, with start, end and a third point.
                for (int i = 0; i < ShearIn.Count; i++)
                {
                    m_psystem.m_shearStrength.Add(ShearIn[i].ShearStrength);
                    m_psystem.m_shearHeight.Add(ShearIn[i].RestHeight);
                    m_psystem.m_shearCutoff.Add(ShearIn[i].ShearCutoff);
                    m_psystem.m_shearExponent.Add(ShearIn[i].ShearExponent);
                    // Reads back entry i of m_shearCutoff, valid only because the list held i
                    // entries before this element.
                    m_psystem.m_shearcutoff_sq.Add(Kangaroo.Utility.KUtil.Sqr(m_psystem.m_shearCutoff[i]));
                    bool closeFoundStart = false;
                    bool closeFoundEnd = false;
                    bool closeFoundP = false;
                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to plaw solver 
                        if (OrthoClose(ShearIn[i].NStart, forceLocations[k], tol))
                        {
                            m_psystem.m_shearStart.Add(k);
                            closeFoundStart = true;
                            break;
                        }

                    }

                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to plaw solver 

                        if (OrthoClose(ShearIn[i].NEnd, forceLocations[k], tol))
                        {
                            m_psystem.m_shearEnd.Add(k);
                            closeFoundEnd = true;
                            break;
                        }

                    }
                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to plaw solver 

                        if (OrthoClose(ShearIn[i].ShearPt, forceLocations[k], tol))
                        {
                            m_psystem.m_shearPoint.Add(k);
                            closeFoundP = true;
                            break;
                        }

                    }
                    if (!closeFoundStart)
                    {
                        forceLocations.Add(ShearIn[i].NStart);
                        m_psystem.m_shearStart.Add(forceLocations.Count-1); //else add new point index 
                    }
                    if (!closeFoundEnd)
                    {
                        forceLocations.Add(ShearIn[i].NEnd);
                        m_psystem.m_shearEnd.Add(forceLocations.Count-1);//else add new point index
                    }
                    if (!closeFoundP)
                    {
                        forceLocations.Add(ShearIn[i].ShearPt);
                        m_psystem.m_shearPoint.Add(forceLocations.Count-1);//else add new point index 
                    }
                }
                #endregion
               
                #region vortex
                // Vortex elements store strength, cutoff, exponent and a derived cutoff value with
                // start, end and a third point, all matched by straight distance.
                for (int i = 0; i < VortexIn.Count; i++)
                {
                    m_psystem.m_VortexStrength.Add(VortexIn[i].VStrength);
                    m_psystem.m_VortexCutoff.Add(VortexIn[i].VCutoff);
                    m_psystem.m_VortexExponent.Add(VortexIn[i].VExponent);
                    // Same read-back of entry i as for shear and power law.
                    m_psystem.m_VortexCutoff_sq.Add(Kangaroo.Utility.KUtil.Sqr(m_psystem.m_VortexCutoff[i]));
                    bool closeFoundStart = false;
                    bool closeFoundEnd = false;
                    bool closeFoundP = false;


                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to plaw solver 
                        if (VortexIn[i].VStart.DistanceTo(forceLocations[k])<tol)
                        {
                            m_psystem.m_VortexStart.Add(k);
                            closeFoundStart = true;
                            break;
                        }

                    }

                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to plaw solver 

                        if (VortexIn[i].VEnd.DistanceTo(forceLocations[k])<tol)
                        {
                            m_psystem.m_VortexEnd.Add(k);
                            closeFoundEnd = true;
                            break;
                        }

                    }
                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to plaw solver 

                        if (VortexIn[i].VPt.DistanceTo(forceLocations[k]) < tol)
                        {
                            m_psystem.m_VortexPoint.Add(k);
                            closeFoundP = true;
                            break;
                        }

                    }
                    if (!closeFoundStart)
                    {
                        forceLocations.Add(VortexIn[i].VStart);
                        m_psystem.m_VortexStart.Add(forceLocations.Count-1); //else add new point index 
                    }
                    if (!closeFoundEnd)
                    {
                        forceLocations.Add(VortexIn[i].VEnd);
                        m_psystem.m_VortexEnd.Add(forceLocations.Count-1);//else add new point index
                    }
                    if (!closeFoundP)
                    {
                        forceLocations.Add(VortexIn[i].VPt);
                        m_psystem.m_VortexPoint.Add(forceLocations.Count-1);//else add new point index 
                    }
                }
                #endregion
                
                #region planar
                // Planar elements store a strength and four points, searched in order Planar1 to
                // Planar4.
                for (int i = 0; i < PlanarIn.Count; i++)
                {   //pass all planar specific settings to the specific bending solvers
                    m_psystem.m_Planrstrength.Add(PlanarIn[i].PlanarStrength);


                    //check whether first connection point is already in forcelocations 
                    bool closeFoundP1 = false;
                    bool closeFoundP2 = false;
                    bool closeFoundP3 = false;
                    bool closeFoundP4 = false;
                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to bending solver 
                        if (OrthoClose(PlanarIn[i].Planar1, forceLocations[k], tol))
                        {
                            m_psystem.m_planr1.Add(k);
                            closeFoundP1 = true;
                            break;
                        }
                    }
                    //check whether second connection point is already in forcelocations 
                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to bending solver 
                        if (OrthoClose(PlanarIn[i].Planar2, forceLocations[k], tol))
                        {
                            m_psystem.m_planr2.Add(k);
                            closeFoundP2 = true;
                            break;
                        }
                    }
                    //check whether third connection point is already in forcelocations 
                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to bending solver 
                        if (OrthoClose(PlanarIn[i].Planar3, forceLocations[k], tol))
                        {
                            m_psystem.m_planr3.Add(k);
                            closeFoundP3 = true;
                            break;
                        }
                    }
                    //check whether 4th connection point is already in forcelocations 
                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to bending solver 
                        if (OrthoClose(PlanarIn[i].Planar4, forceLocations[k], tol))
                        {
                            m_psystem.m_planr4.Add(k);
                            closeFoundP4 = true;
                            break;
                        }
                    }
                    if (!closeFoundP1)
                    {
                        forceLocations.Add(PlanarIn[i].Planar1);
                        m_psystem.m_planr1.Add(forceLocations.Count-1); //else add new point index 
                    }
                    if (!closeFoundP2)
                    {
                        forceLocations.Add(PlanarIn[i].Planar2);
                        m_psystem.m_planr2.Add(forceLocations.Count-1);//else add new point index 
                    }
                    if (!closeFoundP3)
                    {
                        forceLocations.Add(PlanarIn[i].Planar3);
                        m_psystem.m_planr3.Add(forceLocations.Count-1);//else add new point index 
                    }
                    if (!closeFoundP4)
                    {
                        forceLocations.Add(PlanarIn[i].Planar4);
                        m_psystem.m_planr4.Add(forceLocations.Count-1);//else add new point index 
                    }
                }
                #endregion
                #region conic
                // Conic elements store one strength and five points, matched by straight distance.
                for (int i = 0; i < ConicIn.Count; i++)
                {
                    m_psystem.m_Conicstrength.Add(ConicIn[i].ConicStrength);


                    bool closeFound0 = false;
                    bool closeFound1 = false;
                    bool closeFound2 = false;
                    bool closeFound3 = false;
                    bool closeFound4 = false;


                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to spring solver 
                        if (ConicIn[i].Conic0.DistanceTo(forceLocations[k]) < tol)
                        {

                            m_psystem.m_conic0.Add(k);
                            closeFound0 = true;
                            break;
                        }

                    }

                    for (int k = 0; k < forceLocations.Count; k++)
                    {
                        if (ConicIn[i].Conic1.DistanceTo(forceLocations[k]) < tol)
                        {
                            m_psystem.m_conic1.Add(k);
                            closeFound1 = true;
                            break;
                        }

                    }

                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to spring solver 
                        if (ConicIn[i].Conic2.DistanceTo(forceLocations[k]) < tol)
                        {
                            m_psystem.m_conic2.Add(k);
                            closeFound2 = true;
                            break;
                        }

                    }

                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to spring solver 
                        if (ConicIn[i].Conic3.DistanceTo(forceLocations[k]) < tol)
                        {
                            m_psystem.m_conic3.Add(k);
                            closeFound3 = true;
                            break;
                        }

                    }

                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to spring solver 
                        if (ConicIn[i].Conic4.DistanceTo(forceLocations[k]) < tol)
                        {
                            m_psystem.m_conic4.Add(k);
                            closeFound4 = true;
                            break;
                        }

                    }
                    if (!closeFound0)
                    {
                        forceLocations.Add(ConicIn[i].Conic0);
                        m_psystem.m_conic0.Add(forceLocations.Count-1); //else add new point index 
                    }
                    if (!closeFound1)
                    {
                        forceLocations.Add(ConicIn[i].Conic1);
                        m_psystem.m_conic1.Add(forceLocations.Count-1);//else add new point index 
                    }
                    if (!closeFound2)
                    {
                        forceLocations.Add(ConicIn[i].Conic2);
                        m_psystem.m_conic2.Add(forceLocations.Count-1); //else add new point index 
                    }
                    if (!closeFound3)
                    {
                        forceLocations.Add(ConicIn[i].Conic3);
                        m_psystem.m_conic3.Add(forceLocations.Count-1);//else add new point index 
                    }
                    if (!closeFound4)
                    {
                        forceLocations.Add(ConicIn[i].Conic4);
                        m_psystem.m_conic4.Add(forceLocations.Count-1);//else add new point index 
                    }

                }
                #endregion
                #region equalize 
                // Four-line equalize elements store one strength and eight indices, the start and
                // end of each of four lines.
                for (int i = 0; i < EqualIn.Count; i++)
                {
                    m_psystem.m_Eqstrength.Add(EqualIn[i].EqStrength);

                    bool closeFound1 = false;
                    bool closeFound2 = false;
                    bool closeFound3 = false;
                    bool closeFound4 = false;
                    bool closeFound5 = false;
                    bool closeFound6 = false;
                    bool closeFound7 = false;
                    bool closeFound8 = false;

                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to spring solver 
                        if (OrthoClose(EqualIn[i].Eq1Start, forceLocations[k], tol))
                        {
                            m_psystem.m_Eq1_start.Add(k);
                            closeFound1 = true;
                            break;
                        }

                    }
                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to spring solver 
                        if (OrthoClose(EqualIn[i].Eq1End, forceLocations[k], tol))
                        {
                            m_psystem.m_Eq1_end.Add(k);
                            closeFound2 = true;
                            break;
                        }

                    }
                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to spring solver 
                        if (OrthoClose(EqualIn[i].Eq2Start, forceLocations[k], tol))
                        {
                            m_psystem.m_Eq2_start.Add(k);
                            closeFound3 = true;
                            break;
                        }

                    }
                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to spring solver 
                        if (OrthoClose(EqualIn[i].Eq2End, forceLocations[k], tol))
                        {
                            m_psystem.m_Eq2_end.Add(k);
                            closeFound4 = true;
                            break;
                        }

                    }
                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to spring solver 
                        if (OrthoClose(EqualIn[i].Eq3Start, forceLocations[k], tol))
                        {
                            m_psystem.m_Eq3_start.Add(k);
                            closeFound5 = true;
                            break;
                        }

                    }
                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to spring solver 
                        if (OrthoClose(EqualIn[i].Eq3End, forceLocations[k], tol))
                        {
                            m_psystem.m_Eq3_end.Add(k);
                            closeFound6 = true;
                            break;
                        }

                    }
                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to spring solver 
                        if (OrthoClose(EqualIn[i].Eq4Start, forceLocations[k], tol))
                        {
                            m_psystem.m_Eq4_start.Add(k);
                            closeFound7 = true;
                            break;
                        }

                    }
                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to spring solver 
                        if (OrthoClose(EqualIn[i].Eq4End, forceLocations[k], tol))
                        {
                            m_psystem.m_Eq4_end.Add(k);
                            closeFound8 = true;
                            break;
                        }

                    }

                    if (!closeFound1)
                    {
                        forceLocations.Add(EqualIn[i].Eq1Start);
                        m_psystem.m_Eq1_start.Add(forceLocations.Count-1); //else add new point index 
                    }
                    if (!closeFound2)
                    {
                        forceLocations.Add(EqualIn[i].Eq1End);
                        m_psystem.m_Eq1_end.Add(forceLocations.Count-1);//else add new point index
                    }
                    if (!closeFound3)
                    {
                        forceLocations.Add(EqualIn[i].Eq2Start);
                        m_psystem.m_Eq2_start.Add(forceLocations.Count-1); //else add new point index 
                    }
                    if (!closeFound4)
                    {
                        forceLocations.Add(EqualIn[i].Eq2End);
                        m_psystem.m_Eq2_end.Add(forceLocations.Count-1);//else add new point index
                    }
                    if (!closeFound5)
                    {
                        forceLocations.Add(EqualIn[i].Eq3Start);
                        m_psystem.m_Eq3_start.Add(forceLocations.Count-1); //else add new point index 
                    }
                    if (!closeFound6)
                    {
                        forceLocations.Add(EqualIn[i].Eq3End);
                        m_psystem.m_Eq3_end.Add(forceLocations.Count-1);//else add new point index
                    }
                    if (!closeFound7)
                    {
                        forceLocations.Add(EqualIn[i].Eq4Start);
                        m_psystem.m_Eq4_start.Add(forceLocations.Count-1);
                    }
                    if (!closeFound8)
                    {
                        forceLocations.Add(EqualIn[i].Eq4End);
                        m_psystem.m_Eq4_end.Add(forceLocations.Count-1);
                    }
                }
                #endregion
                #region pull
                // Pull-to-surface stores strength, target surface and a list of particle indices.
                // Pull points are only looked up, never added, so one matching no location stored
                // so far is left out.
                for (int i = 0; i < PullSIn.Count; i++)
                {   //pass all pull specific settings to the specific bending solvers
                    m_psystem.m_Pullstrength.Add(PullSIn[i].PullStrength);
                    m_psystem.m_constraint.Add(PullSIn[i].TargetSurf);
                    //collect all indexes of pullpoints
                    List<int> temp = new List<int>();
                    m_psystem.m_srf_constraint.Add(temp);
                    // The location loop is outer, so indices come out in location order rather
                    // than pull point order, and a location close to several pull points is listed
                    // once per match.
                    for (int j = 0; j < forceLocations.Count; j++)
                    {
                        for (int k = 0; k < PullSIn[i].Pullpoints.Count; k++)
                        {
                            if (OrthoClose(PullSIn[i].Pullpoints[k], forceLocations[j], tol))
                            {
                                m_psystem.m_srf_constraint[i].Add(j);
                            }
                        }
                    }
                }
                #endregion
                #region sphere
                // Sphere collision stores one radius per element and a list of center indices, in
                // center order, each the first matching location; centers with no match are left
                // out.
                for (int i = 0; i < SCollideIn.Count; i++)
                {
                    m_psystem.m_sphere_coll_rad.Add(SCollideIn[i].Radius);
                    List<int> temp = new List<int>();
                    m_psystem.m_sphere_coll_centers.Add(temp);
                    for (int j = 0; j < SCollideIn[i].Centers.Count; j++)
                    {
                        for (int k = 0; k < forceLocations.Count; k++)
                        {
                            if (OrthoClose(SCollideIn[i].Centers[j], forceLocations[k], tol))
                            {
                                m_psystem.m_sphere_coll_centers[i].Add(k);
                                break;
                            }
                        }
                    }


                }
                #endregion
               
                #region pullM
                // Same lookup as pull-to-surface with a target mesh and straight-distance
                // matching; indices follow location order.
                for (int i = 0; i < PullMIn.Count; i++)
                {   //pass all pull specific settings to the specific bending solvers
                    m_psystem.m_PullMstrength.Add(PullMIn[i].PullStrength);
                    m_psystem.m_constraintM.Add(PullMIn[i].TargetMesh);
                    //collect all indexes of pullpoints
                    List<int> temp = new List<int>();
                    m_psystem.m_mesh_constraint.Add(temp);
                    for (int j = 0; j < forceLocations.Count; j++)
                    {
                        for (int k = 0; k < PullMIn[i].Pullpoints.Count; k++)
                        {
                            if ((PullMIn[i].Pullpoints[k]).DistanceTo(forceLocations[j]) < tol)
                            {
                                m_psystem.m_mesh_constraint[i].Add(j);
                            }
                        }
                    }
                }
                #endregion
                #region pullC
                // Same lookup with a target curve and straight-distance matching; indices follow
                // location order.
                for (int i = 0; i < PullCIn.Count; i++)
                {
                    m_psystem.m_PullCstrength.Add(PullCIn[i].PullCStrength);
                    m_psystem.m_pullcurve.Add(PullCIn[i].PullCurve);
                    //collect all indexes of pullpoints
                    List<int> temp = new List<int>();
                    m_psystem.m_pullcurvepoint.Add(temp);
                    for (int j = 0; j < forceLocations.Count; j++)
                    {
                        for (int k = 0; k < PullCIn[i].PullCurvePoints.Count; k++)
                        {
                            if ((PullCIn[i].PullCurvePoints[k]).DistanceTo(forceLocations[j]) < tol)
                            {
                                m_psystem.m_pullcurvepoint[i].Add(j);
                            }
                        }
                    }
                }
                #endregion
                #region gas
                // Gas elements store a constant, a volume and three index lists; each vertex maps
                // to its first matching location and unmatched vertices are skipped, so the three
                // lists can end up with different lengths.
                for (int i = 0; i < GasIn.Count; i++)
                {
                    m_psystem.m_GasK.Add(GasIn[i].GasConstant);
                    m_psystem.m_GasVol.Add(GasIn[i].Volume);
                    List<int> v0 = new List<int>();
                    List<int> v1 = new List<int>();
                    List<int> v2 = new List<int>();
                    m_psystem.m_GasV0.Add(v0);
                    m_psystem.m_GasV1.Add(v1);
                    m_psystem.m_GasV2.Add(v2);
                    for (int k = 0; k < GasIn[i].Vertex0.Count; k++)
                    {
                        for (int j = 0; j < forceLocations.Count; j++)
                        {
                            if (OrthoClose(GasIn[i].Vertex0[k], forceLocations[j], tol))
                            {
                                m_psystem.m_GasV0[i].Add(j);
                                break;
                            }
                        }
                    }
                    for (int k = 0; k < GasIn[i].Vertex1.Count; k++)
                    {
                        for (int j = 0; j < forceLocations.Count; j++)
                        {
                            if (OrthoClose(GasIn[i].Vertex1[k], forceLocations[j], tol))
                            {
                                m_psystem.m_GasV1[i].Add(j);
                                break;
                            }
                        }
                    }
                    for (int k = 0; k < GasIn[i].Vertex2.Count; k++)
                    {
                        for (int j = 0; j < forceLocations.Count; j++)
                        {
                            if (OrthoClose(GasIn[i].Vertex2[k], forceLocations[j], tol))
                            {
                                m_psystem.m_GasV2[i].Add(j);
                                break;
                            }
                        }
                    }
                }
                #endregion
                #region surface collide
                // Surface collision stores the solid, a hardness and the indices of collide points
                // found by straight distance, in location order.
                for (int i = 0; i < CollideSIn.Count; i++)
                {
                    m_psystem.m_collidesurf.Add(CollideSIn[i].SolidSurf);
                    m_psystem.m_CollideHardness.Add(CollideSIn[i].SurfHardness);
                    List<int> temp = new List<int>();
                    m_psystem.m_srf_collide.Add(temp);
                    for (int j = 0; j < forceLocations.Count; j++)
                    {
                        for (int k = 0; k < CollideSIn[i].Collidepoints.Count; k++)
                        {
                            if ((CollideSIn[i].Collidepoints[k]).DistanceTo(forceLocations[j]) < tol)
                            {
                                m_psystem.m_srf_collide[i].Add(j);
                            }
                        }
                    }
                    List<bool> inside = new List<bool>();
                    // One flag per collide point, in input order, from SolidSurf.IsPointInside
                    // with a fixed 0.001 tolerance; the flags follow Collidepoints, not the index
                    // list built just above.
                    for (int j = 0; j < CollideSIn[i].Collidepoints.Count; j++)
                    {
                        if (CollideSIn[i].SolidSurf.IsPointInside(CollideSIn[i].Collidepoints[j], 0.001, false)) inside.Add(true);
                        else inside.Add(false);
                    }
                    m_psystem.m_inside.Add(inside);
                }
                #endregion
                #region mesh collide 
                // Mesh collision stores mesh, hardness, traction, the matched particle indices and
                // one inside flag per collide point.
                for (int i = 0; i < CollideMIn.Count; i++)
                {
                    m_psystem.m_CollideMesh.Add(CollideMIn[i].SolidMesh);
                    m_psystem.m_CollideMHardness.Add(CollideMIn[i].MeshHardness);
                    m_psystem.m_CollideMTraction.Add(CollideMIn[i].MeshTraction);
                    List<int> temp = new List<int>();
                    m_psystem.m_mesh_collide.Add(temp);
                    for (int j = 0; j < forceLocations.Count; j++)
                    {
                        for (int k = 0; k < CollideMIn[i].Collidepoints.Count; k++)
                        {
                            if ((CollideMIn[i].Collidepoints[k]).DistanceTo(forceLocations[j]) < tol)
                            {
                                m_psystem.m_mesh_collide[i].Add(j);
                            }
                        }
                    }
                    List<bool> inside = new List<bool>();
                    for (int j = 0; j < CollideMIn[i].Collidepoints.Count; j++)
                    {
                        Point3d p = CollideMIn[i].Collidepoints[j];
                        Point3d fp = new Point3d();
                        Vector3d n = new Vector3d();

                        CollideMIn[i].SolidMesh.ClosestPoint(p, out fp, out n, 0);

                        // The vector from the point to its closest mesh point, dotted with the
                        // normal there: for normal (0,0,1), closest point (0,0,0) and point
                        // (0,0,-1) the dot is 1, so the point is flagged inside.
                        double dot = (fp.X - p.X) * n.X + (fp.Y - p.Y) * n.Y + (fp.Z - p.Z) * n.Z;

                        if (dot > 0) inside.Add(true);
                        else inside.Add(false);
                    }
                    m_psystem.m_mesh_inside.Add(inside);
                }
                #endregion
                #region rhinomesh
                // Remesh elements store a strength, a duplicate of the input mesh and the particle
                // indices of its vertices, in location order; matching reads the input mesh, not
                // the duplicate.
                for (int i = 0; i < ReMeshIn.Count; i++)
                {
                    m_psystem.m_ReMeshStrength.Add(ReMeshIn[i].ReMeshStrength);
                    m_psystem.m_ReMeshMesh.Add(ReMeshIn[i].ReMeshMesh.DuplicateMesh());
                    List<int> temp = new List<int>();
                    m_psystem.m_ReMeshVertices.Add(temp);
                    for (int j = 0; j < forceLocations.Count; j++)
                    {
                        for (int k = 0; k < ReMeshIn[i].ReMeshMesh.Vertices.Count; k++)
                        {
                            if (((Point3d)ReMeshIn[i].ReMeshMesh.Vertices[k]).DistanceTo(forceLocations[j]) < tol)
                            {
                                m_psystem.m_ReMeshVertices[i].Add(j);
                            }
                        }
                    }

                }
                #endregion
                #region rocket 
                // Rocket elements scan all locations without stopping, so every location near the
                // thrust start or end adds an index, and m_rocket1 and m_rocket2 only stay one per
                // element when each end matches exactly one location.
                for (int i = 0; i < RocketIn.Count; i++)
                {
                    m_psystem.m_rocketStrength.Add(RocketIn[i].ThrustStrength);
                    for (int k = 0; k < forceLocations.Count; k++)
                    {
                        if (RocketIn[i].ThrustLineStart.DistanceTo(forceLocations[k]) < tol)
                        {
                            m_psystem.m_rocket1.Add(k);
                        }
                        if (RocketIn[i].ThrustLineEnd.DistanceTo(forceLocations[k]) < tol)
                        {
                            m_psystem.m_rocket2.Add(k);
                        }
                    }
                }
                #endregion
                #region equalize sums
                // Equal-sum elements scan all locations for each of four points and add an index
                // for every match.
                for (int i = 0; i < EqSumIn.Count; i++)
                {
                    m_psystem.m_EqSumStrength.Add(EqSumIn[i].Strength);
                    for (int k = 0; k < forceLocations.Count; k++)
                    {
                        if (OrthoClose(EqSumIn[i].Point1, forceLocations[k], tol)) m_psystem.m_EqSumPoint1.Add(k);
                        if (OrthoClose(EqSumIn[i].Point2, forceLocations[k], tol)) m_psystem.m_EqSumPoint2.Add(k);
                        if (OrthoClose(EqSumIn[i].Point3, forceLocations[k], tol)) m_psystem.m_EqSumPoint3.Add(k);
                        if (OrthoClose(EqSumIn[i].Point4, forceLocations[k], tol)) m_psystem.m_EqSumPoint4.Add(k);
                    }
                }
                #endregion
                #region hinges
                // Hinges store strength and rest angle with four points, each added once per
                // matching location.
                for (int i = 0; i < HingeIn.Count; i++)
                {
                    m_psystem.m_HingesStrength.Add(HingeIn[i].Strength);
                    m_psystem.m_HingesRestAngle.Add(HingeIn[i].RestAngle);
                    for (int k = 0; k < forceLocations.Count; k++)
                    {
                        if (OrthoClose(HingeIn[i].Point1, forceLocations[k], tol)) m_psystem.m_HingesPoint1.Add(k);
                        if (OrthoClose(HingeIn[i].Point2, forceLocations[k], tol)) m_psystem.m_HingesPoint2.Add(k);
                        if (OrthoClose(HingeIn[i].Point3, forceLocations[k], tol)) m_psystem.m_HingesPoint3.Add(k);
                        if (OrthoClose(HingeIn[i].Point4, forceLocations[k], tol)) m_psystem.m_HingesPoint4.Add(k);
                    }
                }
                #endregion
                #region align
                // Align elements store strength, exponent, cutoff, the derived cutoff value read
                // back from entry i, and an angle range, with four points matched by straight
                // distance.
                for (int i = 0; i < AlignIn.Count; i++)
                {
                    m_psystem.m_alignstrength.Add(AlignIn[i].AlignStrength);
                    m_psystem.m_alignexponent.Add(AlignIn[i].AlignExponent);
                    m_psystem.m_aligncutoff.Add(AlignIn[i].AlignCutoff);
                    m_psystem.m_acutoff_sq.Add(Kangaroo.Utility.KUtil.Sqr(m_psystem.m_aligncutoff[i]));
                    m_psystem.m_alignanglerange.Add(AlignIn[i].AlignAngleRange);
                    for (int k = 0; k < forceLocations.Count; k++)
                    {
                        if (AlignIn[i].Align1.DistanceTo(forceLocations[k])<tol) m_psystem.m_align1.Add(k);
                        if (AlignIn[i].Align2.DistanceTo(forceLocations[k]) < tol) m_psystem.m_align2.Add(k);
                        if (AlignIn[i].Align3.DistanceTo(forceLocations[k]) < tol) m_psystem.m_align3.Add(k);
                        if (AlignIn[i].Align4.DistanceTo(forceLocations[k]) < tol) m_psystem.m_align4.Add(k);
                    }
                }
                #endregion
                #region laplacian smooth
                // Laplacian smoothing stores strength, the InvNcount from the input and a
                // weighting; the center gets an index for every match and neighbours are collected
                // in neighbour order.
                for (int i = 0; i < LapIn.Count; i++)
                {
                    m_psystem.m_LapStrength.Add(LapIn[i].LStrength);
                    m_psystem.m_InvNcount.Add(LapIn[i].InvNcount);
                    m_psystem.m_LapWeighting.Add(LapIn[i].Weighting);
                    List<int> neighbours = new List<int>();
                    for (int k = 0; k < forceLocations.Count; k++)
                    {
                        if (OrthoClose(LapIn[i].Center, forceLocations[k], tol))
                        {
                            m_psystem.m_LapCenter.Add(k);
                        }
                    }
                    for (int k = 0; k < LapIn[i].Neighbours.Count; k++)
                    {
                        for (int j = 0; j < forceLocations.Count; j++)
                        {
                            if (OrthoClose(LapIn[i].Neighbours[k], forceLocations[j], tol))
                            {
                                neighbours.Add(j);
                            }
                        }
                    }
                    m_psystem.m_LapNeighbours.Add(neighbours);
                }
                #endregion
                #region gstring
                // Curve-following string elements store strength, the geometry and a spacing, with
                // a center index and a neighbour list in neighbour order.
                for (int i = 0; i < GSIn.Count; i++)
                {
                    m_psystem.m_GS_strength.Add(GSIn[i].Strength);
                    m_psystem.m_GS_Geo.Add(GSIn[i].Geo);
                    m_psystem.m_GS_Space.Add(GSIn[i].Spacing);

                    for (int j = 0; j < forceLocations.Count; j++)
                    {

                        if (OrthoClose(GSIn[i].Centre, forceLocations[j], tol))
                        {
                            m_psystem.m_GS_Centre.Add(j);
                        }
                    }
                    List<int> neighbours = new List<int>();
                    for (int k = 0; k < GSIn[i].Neighbours.Count; k++)
                    {
               
                        for (int j = 0; j < forceLocations.Count; j++)
                        {
                            if(OrthoClose(GSIn[i].Neighbours[k], forceLocations[j], tol))
                            neighbours.Add(j);
                        }
                    }
                    m_psystem.m_GS_Neighbours.Add(neighbours);
                }
                #endregion
                #region fair
                // Fairing stores strength, InvNcount and weighting; here the location loop is
                // outer, so neighbours come out in location order, unlike the Laplacian smoothing.
                for (int i = 0; i < FairIn.Count; i++)
                {
                    m_psystem.m_FairStrength.Add(FairIn[i].FStrength);
                    m_psystem.m_FairInvNcount.Add(FairIn[i].InvNcount);
                    m_psystem.m_FairWeighting.Add(FairIn[i].Weighting);
                    List<int> neighbours = new List<int>();
                    for (int k = 0; k < forceLocations.Count; k++)
                    {
                        if (OrthoClose(FairIn[i].Center, forceLocations[k], tol))
                        {
                            m_psystem.m_FairCenter.Add(k);
                        }


                        for (int j = 0; j < FairIn[i].Neighbours.Count; j++)
                        {


                            if (OrthoClose(FairIn[i].Neighbours[j], forceLocations[k], tol))
                            {
                                neighbours.Add(k);

                            }
                        }
                    }

                    m_psystem.m_FairNeighbours.Add(neighbours);
                }
                #endregion
                #region level set
                // Level set elements store threshold and strength, charge indices in location
                // order and a surface point index per match.
                for (int i = 0; i < LevelIn.Count; i++)
                {
                    m_psystem.m_LevelThreshold.Add(LevelIn[i].Threshold);
                    m_psystem.m_LevelStrength.Add(LevelIn[i].Strength);
                    List<int> charges = new List<int>();
                    for (int j = 0; j < forceLocations.Count; j++)
                    {

                        for (int k = 0; k < LevelIn[i].Charges.Count; k++)
                        {
                            if (LevelIn[i].Charges[k].DistanceTo(forceLocations[j])<tol)
                            {
                                charges.Add(j);
                            }
                        }
                        if (LevelIn[i].SurfacePt.DistanceTo(forceLocations[j])<tol)
                            m_psystem.m_LevelSetPoint.Add(j);


                    }
                    m_psystem.m_LevelSetCharges.Add(charges);
                }
                #endregion
                #region develop
                // Developable elements store a strength, a center index per match and neighbours
                // in neighbour order, all by straight distance.
                for (int i = 0; i < DevelopIn.Count; i++)
                {
                    m_psystem.m_developStrength.Add(DevelopIn[i].DStrength);
                    List<int> neighbours = new List<int>();
                    for (int k = 0; k < forceLocations.Count; k++)
                    {
                        if (DevelopIn[i].Center.DistanceTo(forceLocations[k])<tol)
                        {
                            m_psystem.m_developCenter.Add(k);
                        }
                    }

                    for (int j = 0; j < DevelopIn[i].Neighbours.Count; j++)
                    {
                        for (int k = 0; k < forceLocations.Count; k++)
                        {
                            if (DevelopIn[i].Neighbours[j].DistanceTo(forceLocations[k])<tol)
                            {
                                neighbours.Add(k);
                            }
                        }
                    }

                    m_psystem.m_developNeighbours.Add(neighbours);
                }
                #endregion
                #region equalize N
                // Each start is paired with the end at the same position k, so EqNEnds needs at
                // least as many items as EqNStarts; both lists gain one index per matching
                // location.
                for (int i = 0; i < EqNIn.Count; i++)
                {
                    m_psystem.m_EqNStrength.Add(EqNIn[i].EqNStrength);

                    List<int> linestarts = new List<int>();
                    List<int> lineends = new List<int>();
                    for (int k = 0; k < EqNIn[i].EqNStarts.Count; k++)
                    {
                        for (int j = 0; j < forceLocations.Count; j++)
                        {
                            if (OrthoClose(EqNIn[i].EqNStarts[k], forceLocations[j], tol))
                            {
                                linestarts.Add(j);
                            }
                            if (OrthoClose(EqNIn[i].EqNEnds[k], forceLocations[j], tol))
                            {
                                lineends.Add(j);
                            }
                        }
                    }

                    m_psystem.m_EqNLineStarts.Add(linestarts);
                    m_psystem.m_EqNLineEnds.Add(lineends);

                }
                #endregion
                #region equalize angles
                // Start, joint and final points are read at the same position k, so EqAJoint and
                // EqAFinal need at least as many items as EqAStart.
                for (int i = 0; i < EqAIn.Count; i++)
                {

                    m_psystem.m_EqAngStrength.Add(EqAIn[i].EqAStrength);

                    List<int> firsts = new List<int>();
                    List<int> joints = new List<int>();
                    List<int> finals = new List<int>();
                    for (int k = 0; k < EqAIn[i].EqAStart.Count; k++)
                    {
                        for (int j = 0; j < forceLocations.Count; j++)
                        {
                            if (OrthoClose(EqAIn[i].EqAStart[k], forceLocations[j], tol))
                            {
                                firsts.Add(j);
                            }
                            if (OrthoClose(EqAIn[i].EqAJoint[k], forceLocations[j], tol))
                            {
                                joints.Add(j);
                            }
                            if (OrthoClose(EqAIn[i].EqAFinal[k], forceLocations[j], tol))
                            {
                                finals.Add(j);
                            }
                        }
                    }
                    m_psystem.m_EqAngStart.Add(firsts);
                    m_psystem.m_EqAngJoint.Add(joints);
                    m_psystem.m_EqAngFinal.Add(finals);

                }
                #endregion
                #region stress align
                // Starts and Ends are read at the same position k, so Ends needs at least as many
                // items as Starts; matching uses straight distance.
                for (int i = 0; i < StressAlignIn.Count; i++)
                {
                    m_psystem.m_StressAlign_strength.Add(StressAlignIn[i].Strength);

                    List<int> starts = new List<int>();
                    List<int> ends = new List<int>();

                    for (int k = 0; k < StressAlignIn[i].Starts.Count; k++)
                    {
                        for (int j = 0; j < forceLocations.Count; j++)
                        {
                            if (StressAlignIn[i].Starts[k].DistanceTo(forceLocations[j])<tol)
                            {
                                starts.Add(j);
                            }
                            if (StressAlignIn[i].Ends[k].DistanceTo(forceLocations[j])<tol)
                            {
                                ends.Add(j);
                            }
                        }
                    }

                    m_psystem.m_StressAlign_starts.Add(starts);
                    m_psystem.m_StressAlign_ends.Add(ends);

                }
                #endregion
                #region anchors
                // Anchors are merged or appended only after all the lookup-only regions above, so
                // an anchor that matches no force point becomes its own particle that none of
                // those regions can refer to.
                for (int i = 0; i < anchorPoints.Count; i++)
                {
                    //if anchor point exist already do not add this point to the array of unique locations
                    bool closeFound = false;
                    for (int j = 0; j < forceLocations.Count; j++)
                    {
                        if (OrthoClose(anchorPoints[i], forceLocations[j], tol))
                        {
                            m_psystem.m_anchors.Add(j);
                            closeFound = true;
                            break;
                        }
                    }
                    if (!closeFound)
                    {
                        forceLocations.Add(anchorPoints[i]);
                        m_psystem.m_anchors.Add(forceLocations.Count-1);
                    }
                }
                #endregion
                #region pline
                // Point-to-line elements store strength, upper cutoff and offset, a list of pulled
                // point indices (first match each) and start and end indices added for every
                // match.
                for (int i = 0; i < PointLIn.Count; i++)
                {
                    m_psystem.m_PL_strength.Add(PointLIn[i].Strength);
                    m_psystem.m_PL_Ucutoff.Add(PointLIn[i].UpperCutoff);
                    m_psystem.m_PL_Offset.Add(PointLIn[i].Offset);

                    List<int> pullPts = new List<int>();
                    for (int j = 0; j < PointLIn[i].PullPts.Count; j++)
                    {
                        for (int k = 0; k < forceLocations.Count; k++)
                        {
                            if (OrthoClose(PointLIn[i].PullPts[j], forceLocations[k], tol))
                            {
                                pullPts.Add(k);
                                break;
                            }
                        }
                    }
                    m_psystem.m_PL_Pts.Add(pullPts);
                    for (int k = 0; k < forceLocations.Count; k++)
                    {
                        if (OrthoClose(PointLIn[i].Start, forceLocations[k], tol))
                        {
                            m_psystem.m_PL_S.Add(k);
                        }

                        if (OrthoClose(PointLIn[i].End, forceLocations[k], tol))
                        {
                            m_psystem.m_PL_E.Add(k);
                        }
                    }

                }
                #endregion
                
                //add points obtained from clone tree to the unique locations
                foreach (List<IGH_Goo> branch in geometry.Branches)
                {
                    // Positions are collected in branch and item order: a point gives one, a line
                    // two, a polyline-like curve its vertices, any other curve its start and end,
                    // a mesh its vertices and a vector its coordinates as a point. The simulation
                    // step later walks the same tree in the same order.
                    for (int b = 0; b < branch.Count; b++)
                    {

                        // Null items add no positions, and the update loop skips them the same
                        // way, so both walks stay aligned.
                        if (branch[b] != null)
                        {
                            if (branch[b] is GH_Point)
                            {
                                GH_Point ghPoint = (GH_Point)branch[b];
                                positionList.Add(ghPoint.Value);
                            }
                            else if (branch[b] is GH_Line)
                            {
                                GH_Line ghLine = (GH_Line)branch[b];
                                positionList.Add(ghLine.Value.From);
                                positionList.Add(ghLine.Value.To);
                            }
                            else if (branch[b] is GH_Curve)
                            {
                                GH_Curve curvetoPolyCurve = new GH_Curve();
                                curvetoPolyCurve = (GH_Curve)branch[b];

                                Curve cv = curvetoPolyCurve.Value;
                                Polyline pl = new Polyline();


                                // TryGetPolyline decides how many positions a curve contributes;
                                // the update step calls it again on the same curve and must get
                                // the same answer.
                                if (cv.TryGetPolyline(out pl))
                                {

                                    for (int j = 0; j < pl.Count; j++)
                                    {
                                        positionList.Add(new Point3d(pl[j]));
                                    }
                                }
                                else
                                {
                                    positionList.Add(new Point3d(cv.PointAtStart));
                                    positionList.Add(new Point3d(cv.PointAtEnd));
                                }
                            }
                            else if (branch[b] is GH_Mesh)
                            {
                                GH_Mesh ghMesh = (GH_Mesh)branch[b];
                                for (int j = 0; j < ghMesh.Value.Vertices.Count; j++)
                                {
                                    positionList.Add(new Point3d(ghMesh.Value.Vertices[j]));
                                }
                            }
                            else if (branch[b] is GH_Vector)
                            {
                                GH_Vector ghVector = (GH_Vector)branch[b];
                                positionList.Add(new Point3d(ghVector.Value));
                            }
                            else { AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Geometry type not yet supported"); return; }
                        } 
                    }
                }

                //create index list to transform forces back
                for (int i = 0; i < positionList.Count; i++)
                {
                    // Geometry positions are not added as particles; each must coincide with a
                    // location already created by some force. Every matching location is appended,
                    // and the update step reads one entry per position in order, so the mapping
                    // stays aligned only when each position matches exactly one location.
                    for (int j = 0; j < forceLocations.Count; j++)
                    {
                        if (OrthoClose(positionList[i], forceLocations[j], tol))
                        {
                            m_psystem.m_loc_index.Add(j);

                        }
                    }
                }

                #region anchorspring
                // Anchor springs come after both spring types in the shared spring lists, so
                // anchor spring i sits at index SpringsIn.Count + SpringsIn2.Count + i.
                for (int i = 0; i < AnchorSpringIn.Count; i++)
                {
                    m_psystem.m_spring_stiff.Add(AnchorSpringIn[i].AnchorSpringStrength);
                    // Fixed values: damping 10, no cutoffs, rest length 0 and no plasticity; the
                    // sticky value starts at 0 and is set from the input by the override loop.
                    m_psystem.m_spring_damp.Add(10.0);
                    m_psystem.m_spring_upperCutoff.Add(0);
                    m_psystem.m_spring_lowerCutoff.Add(0);
                    m_psystem.m_spring_length.Add(0.0);
                    m_psystem.m_spring_plasticity.Add(0.0);
                    m_psystem.m_anchorspringsticky.Add(0.0);
                   
                    

                    //check whether first connection point is already in forcelocations 
                    bool closeFoundStart = false;
                    

                    for (int k = 0; k < forceLocations.Count; k++)
                    {   //if close point is found, add closest points index to plaw solver 
                        if (OrthoClose(AnchorSpringIn[i].AnchorSpringPt, forceLocations[k], tol))
                        {
                            m_psystem.m_spring_start.Add(k);
                            closeFoundStart = true;
                            break;
                        }

                        

                    }
                    if (!closeFoundStart)
                    {
                        forceLocations.Add(AnchorSpringIn[i].AnchorSpringPt);
                        m_psystem.m_spring_start.Add(forceLocations.Count-1); //else add new point index 
                    }
                    // The end is always a new location at the same position, recorded both as the
                    // spring end and in m_fixedanchors; with rest length 0 this spring ties the
                    // merged particle to that copy.
                    forceLocations.Add(AnchorSpringIn[i].AnchorSpringPt);
                    m_psystem.m_spring_end.Add(forceLocations.Count - 1);
                    m_psystem.m_fixedanchors.Add(forceLocations.Count-1);
                    m_psystem.m_spring_broken.Add(false);


                }
                #endregion
                #region anchorXYZ
                // XYZ anchors store three fix values and one particle index, merged by straight
                // distance or appended.
                for (int i = 0; i < AnchorXYZIn.Count; i++)
                {
                    m_psystem.m_anchorX.Add(AnchorXYZIn[i].XFix);
                    m_psystem.m_anchorY.Add(AnchorXYZIn[i].YFix);
                    m_psystem.m_anchorZ.Add(AnchorXYZIn[i].ZFix);
                    bool closeFound = false;
                    for (int j = 0; j < forceLocations.Count; j++)
                    {
                        if (AnchorXYZIn[i].Position.DistanceTo(forceLocations[j])<tol)
                        {
                            m_psystem.m_anchorXYZ.Add(j);
                            closeFound = true;
                            break;
                        }
                    }

                    if (!closeFound)
                    {
                        forceLocations.Add(AnchorXYZIn[i].Position);
                        m_psystem.m_anchorXYZ.Add(forceLocations.Count-1);
                    }
                }
                #endregion
                #endregion
            }

            #region override inputs
            //override inputs on already constructed kForces
            for (int i = 0; i < SCollideIn.Count; i++)
            {
                // Everything from here runs on every solve that reaches it. The override loops
                // copy current input values into existing entries by element index, which assumes
                // each force type still has the elements it had at the last reset; indices and
                // topology are not rebuilt here.
                m_psystem.m_sphere_coll_rad[i] = SCollideIn[i].Radius;
            }


            for (int i = 0; i < ProjIn.Count; i++)
            {
                m_psystem.m_ProjV[i] = ProjIn[i].KProjV;
            }


            for (int i = 0; i < PointLIn.Count; i++)
            {
                m_psystem.m_PL_strength[i] = PointLIn[i].Strength;
                m_psystem.m_PL_Ucutoff[i] = PointLIn[i].UpperCutoff;
                m_psystem.m_PL_Offset[i] = PointLIn[i].Offset;
            }


            for (int i = 0; i < SpringsIn.Count; i++)
            {
                // The rest length is only replaced while the stored plasticity is 0, so a plastic
                // spring keeps its current stored length; the plasticity itself is then
                // overwritten from the input.
                if (m_psystem.m_spring_plasticity[i] == 0.0) m_psystem.m_spring_length[i] = SpringsIn[i].SpringLengths;
                m_psystem.m_spring_stiff[i] = SpringsIn[i].SpringStiffnesses;
                m_psystem.m_spring_damp[i] = SpringsIn[i].SpringDampings;
                if (SpringsIn[i].SpringCutoffs == 0) { m_psystem.m_spring_upperCutoff[i] = 0; m_psystem.m_spring_lowerCutoff[i] = 0; }
                else if (SpringsIn[i].SpringCutoffs > 0) { m_psystem.m_spring_upperCutoff[i] = SpringsIn[i].SpringCutoffs; m_psystem.m_spring_lowerCutoff[i] = 0; }
                else { m_psystem.m_spring_upperCutoff[i] = 0; m_psystem.m_spring_lowerCutoff[i] = -1 * SpringsIn[i].SpringCutoffs; }
                m_psystem.m_spring_plasticity[i] = SpringsIn[i].SpringPlasticity;
            }


            //second spring type follows the first one in the shared spring lists
            for (int i = 0; i < SpringsIn2.Count; i++)
            {
                // s skips past the first spring type in the shared lists: with 5 springs of the
                // first type, element 0 of the second type is shared entry 5.
                int s = i + SpringsIn.Count;
                if(m_psystem.m_spring_plasticity[s]==0.0)m_psystem.m_spring_length[s] = SpringsIn2[i].SpringLengths;
                m_psystem.m_spring_stiff[s] = SpringsIn2[i].SpringStiffnesses;
                m_psystem.m_spring_damp[s] = SpringsIn2[i].SpringDampings;
                m_psystem.m_spring_plasticity[s] = SpringsIn2[i].SpringPlasticity;
                m_psystem.m_spring_upperCutoff[s] = SpringsIn2[i].SpringUpperCutoff;
                m_psystem.m_spring_lowerCutoff[s] = SpringsIn2[i].SpringLowerCutoff;
            }


            for (int i = 0; i < FDspringsIn.Count; i++)
            {
                // Only the target force and rest length of FD springs are refreshed; damping and
                // stiffness keep their setup values.
                m_psystem.m_FDtargetForce[i] = FDspringsIn[i].FDspringTargForce;
                m_psystem.m_FDrestLength[i] = FDspringsIn[i].FDspringRestLength;
            }


            for (int i = 0; i < LLIn.Count; i++)
            {
                m_psystem.m_LL_Strength[i] = LLIn[i].Strength;
                m_psystem.m_LL_UCutoff[i] = LLIn[i].UpperCutoff;
                m_psystem.m_LL_LCutoff[i] = LLIn[i].LowerCutoff;
                m_psystem.m_LL_Offset[i] = LLIn[i].Offset;
                m_psystem.m_LL_Exponent[i] = LLIn[i].Exponent;
            }


            for (int i = 0; i < PLawIn.Count; i++)
            {
                m_psystem.m_plaw_exponent[i] = PLawIn[i].PlawExponent;
                m_psystem.m_plaw_strength[i] = PLawIn[i].PlawStrength;
                m_psystem.m_plaw_cutoff[i] = PLawIn[i].PlawCutoff;
                // The derived cutoff value is recomputed from the refreshed cutoff, as in setup.
                m_psystem.m_pcutoff_sq[i] = Kangaroo.Utility.KUtil.Sqr(m_psystem.m_plaw_cutoff[i]);
            }


            for (int i = 0; i < UniFIn.Count; i++)
            {
                m_psystem.m_uforcevector[i] = UniFIn[i].UForceVector;
            }


            for (int i = 0; i < TLockIn.Count; i++)
            {

                m_psystem.m_TLockTrans[i] = TLockIn[i].KTLTrans;
            }


            for (int i = 0; i < MirrorIn.Count; i++)
            {
                m_psystem.m_mirrstrength[i] = MirrorIn[i].MirrorStrength;

            }


            for (int i = 0; i < BendIn.Count; i++)
            {
                m_psystem.m_bendstiff[i] = BendIn[i].BendStrength;
                m_psystem.m_bendChordMd[i] = BendIn[i].BendChordMd;
            }


            for (int i = 0; i < PressureIn.Count; i++)
            {
                m_psystem.m_pressure[i] = PressureIn[i].PressureStrength;
            }

            for (int i = 0; i < GasIn.Count; i++)
            {
                m_psystem.m_GasK[i] = GasIn[i].GasConstant;
                m_psystem.m_GasVol[i] = GasIn[i].Volume;
            }

            for (int i = 0; i < WindIn.Count; i++)
            {
                // Only the vector and strength are refreshed; the relative flag and waterline stay
                // as stored at setup.
                m_psystem.m_windvector[i] = WindIn[i].WindVec;
                m_psystem.m_windStrength[i] = WindIn[i].WindStrength;
            }


            for (int i = 0; i < HydroIn.Count; i++)
            {
                m_psystem.m_hydroDensity[i] = HydroIn[i].HydroDensity;

            }


            for (int i = 0; i < ShearIn.Count; i++)
            {
                m_psystem.m_shearStrength[i] = ShearIn[i].ShearStrength;
                m_psystem.m_shearHeight[i] = ShearIn[i].RestHeight;
                m_psystem.m_shearCutoff[i] = ShearIn[i].ShearCutoff;
                // Recomputed from the refreshed cutoff, as at setup.
                m_psystem.m_shearcutoff_sq[i] = Kangaroo.Utility.KUtil.Sqr(m_psystem.m_shearCutoff[i]);
            }



            for (int i = 0; i < VortexIn.Count; i++)
            {
                m_psystem.m_VortexStrength[i] = VortexIn[i].VStrength;
                m_psystem.m_VortexCutoff[i] = VortexIn[i].VCutoff;
                // Recomputed from the refreshed cutoff, as at setup.
                m_psystem.m_VortexCutoff_sq[i] = Kangaroo.Utility.KUtil.Sqr(m_psystem.m_VortexCutoff[i]);
            }

            for (int i = 0; i < PlanarIn.Count; i++)
            {
                m_psystem.m_Planrstrength[i] = PlanarIn[i].PlanarStrength;
            }

            for (int i = 0; i < ConicIn.Count; i++)
            {
                m_psystem.m_Conicstrength[i] = ConicIn[i].ConicStrength;
            }

            for (int i = 0; i < EqualIn.Count; i++)
            {
                m_psystem.m_Eqstrength[i] = EqualIn[i].EqStrength;
            }

            for (int i = 0; i < EqNIn.Count; i++)
            {
                m_psystem.m_EqNStrength[i] = EqNIn[i].EqNStrength;
            }

            for (int i = 0; i < EqAIn.Count; i++)
            {
                m_psystem.m_EqAngStrength[i] = EqAIn[i].EqAStrength;
            }


            for (int i = 0; i < PullSIn.Count; i++)
            {   
                m_psystem.m_Pullstrength[i] = PullSIn[i].PullStrength;
                // Replacing the surface lets the target move without a reset, while the list of
                // pulled particle indices stays as built.
                m_psystem.m_constraint[i] = PullSIn[i].TargetSurf;
            }


            for (int i = 0; i < PullMIn.Count; i++)
            {   
                m_psystem.m_PullMstrength[i] = PullMIn[i].PullStrength;
                // Same as for surfaces: the target mesh can change, the pulled indices cannot.
                m_psystem.m_constraintM[i] = PullMIn[i].TargetMesh;                    
            }


                for (int i = 0; i < PullCIn.Count; i++)
                {
                    // Strength and curve are refreshed; the curve point indices remain those found
                    // at reset.
                    m_psystem.m_PullCstrength[i] = PullCIn[i].PullCStrength;
                    m_psystem.m_pullcurve[i] = PullCIn[i].PullCurve;
                }


            for (int i = 0; i < CollideSIn.Count; i++)
            {
                // Solid and hardness are refreshed; the inside flags stay as computed at setup.
                m_psystem.m_collidesurf[i] = CollideSIn[i].SolidSurf;
                m_psystem.m_CollideHardness[i] = CollideSIn[i].SurfHardness;

            }


            for (int i = 0; i < CollideMIn.Count; i++)
            {
                m_psystem.m_CollideMesh[i] = CollideMIn[i].SolidMesh;
                m_psystem.m_CollideMHardness[i] = CollideMIn[i].MeshHardness;
                m_psystem.m_CollideMTraction[i] = CollideMIn[i].MeshTraction;
            }


            for (int i = 0; i < RocketIn.Count; i++)
            {
                m_psystem.m_rocketStrength[i] = RocketIn[i].ThrustStrength;
            }

            for (int i = 0; i < AlignIn.Count; i++)
            {
                m_psystem.m_alignstrength[i] = AlignIn[i].AlignStrength;
                m_psystem.m_aligncutoff[i] = AlignIn[i].AlignCutoff;
                // The derived cutoff value is recomputed from the refreshed cutoff, as at setup.
                m_psystem.m_acutoff_sq[i] = Kangaroo.Utility.KUtil.Sqr(m_psystem.m_aligncutoff[i]);
                m_psystem.m_alignanglerange[i] = AlignIn[i].AlignAngleRange;
            }

            for (int i = 0; i < LapIn.Count; i++)
            {
                m_psystem.m_LapStrength[i] = LapIn[i].LStrength;
                m_psystem.m_LapWeighting[i] = LapIn[i].Weighting;
            }

            for (int i = 0; i < FairIn.Count; i++)
            {
                m_psystem.m_FairStrength[i] = FairIn[i].FStrength;
            }

            for (int i = 0; i < DevelopIn.Count; i++)
            {
                m_psystem.m_developStrength[i] = DevelopIn[i].DStrength;
            }

            for (int i = 0; i < LevelIn.Count; i++)
            {
                m_psystem.m_LevelThreshold[i] = LevelIn[i].Threshold;
                m_psystem.m_LevelStrength[i] = LevelIn[i].Strength;
            }
            
            for (int i = 0; i < EqSumIn.Count; i++)
            {
                m_psystem.m_EqSumStrength[i] = EqSumIn[i].Strength;
            }
            
            for (int i = 0; i < HingeIn.Count; i++)
            {
                m_psystem.m_HingesRestAngle[i] = HingeIn[i].RestAngle;
                m_psystem.m_HingesStrength[i] = HingeIn[i].Strength;
            }
            
            for (int i = 0; i < StressAlignIn.Count; i++)
            {
                m_psystem.m_StressAlign_strength[i] = StressAlignIn[i].Strength;
            }

            for (int i = 0; i < GSIn.Count; i++)
            {
                m_psystem.m_GS_strength[i] = GSIn[i].Strength;
                m_psystem.m_GS_Space[i] = GSIn[i].Spacing;
            }

            //for non growing topology programs
            for (int i = 0; i < SoapIn.Count; i++)
            {
                // Only warp and weft stresses are refreshed; the corner indices keep the topology
                // from the last reset.
                m_psystem.m_SoapWarp[i] = SoapIn[i].WarpStress;
                m_psystem.m_SoapWeft[i] = SoapIn[i].WeftStress;
            }

            for (int i = 0; i < TriWeightIn.Count; i++)
            {
                m_psystem.m_TriWeightWeight[i] = TriWeightIn[i].Weight;
                m_psystem.m_TriWeightCotan[i] = TriWeightIn[i].Cotan;
            }


            //override anchorsprings strength, the remainder we can keep
            for (int i = 0; i < AnchorSpringIn.Count; i++)
            {
                // Offset past both spring types: with 5 and 3 springs of those types, anchor
                // spring 0 is shared entry 8. The sticky value uses its own list, so it takes i
                // directly.
                m_psystem.m_spring_stiff[i + SpringsIn.Count + SpringsIn2.Count] = AnchorSpringIn[i].AnchorSpringStrength;
                m_psystem.m_anchorspringsticky[i] = AnchorSpringIn[i].AnchorSpringSticky;
            }

            for (int i = 0; i < AnchorXYZIn.Count; i++)
            {
                m_psystem.m_anchorX[i] = AnchorXYZIn[i].XFix;
                m_psystem.m_anchorY[i] = AnchorXYZIn[i].YFix;
                m_psystem.m_anchorZ[i] = AnchorXYZIn[i].ZFix;
            }
            #endregion


            // Holds the particle positions sent to ParticlesOut: the merged locations after a
            // reset, the integrated positions after a step.
            List<Point3d> tempPoints = new List<Point3d>(forceLocations.Count);
            double[][] particles_out;
            // particles_out refers to the same row arrays as m_psystem.m_particles, so assigning
            // or writing its rows below changes the system's particles.
            particles_out = m_psystem.m_particles;
            
           
            //clear 
            if (m_form != null && this.reset || ((m_form == null) && (reset != false)))
            {
                // Same reset test as before setup, so this branch runs exactly when the lists were
                // rebuilt in this solve; the iteration count starts again from 0.
                m_psystem.m_iteration = 0;
                //clear particle location
                for (int i = 0; i <= 11; i++)
                {
                    // Twelve rows, each one entry per location, are allocated for the new particle
                    // count; this needs m_particles to have at least 12 rows.
                    particles_out[i] = new double[forceLocations.Count]; //initialise array
                }

                for (int j = 0; j < forceLocations.Count; j++)
                {
                    particles_out[3][j] = 0;
                    particles_out[4][j] = 0;
                    particles_out[5][j] = 0;
                    particles_out[9][j] = 1.0;
                }


                // Row layout used from here: 0 to 2 position, 3 to 5 velocity, 6 to 8 the vector
                // read back for vector geometry, 9 to 11 the mass-derived factors; every particle
                // starts at rest with factor 0.5.
                for (int j = 0; j < forceLocations.Count; j++)
                {
                    particles_out[0][j] = forceLocations[j].X;
                    particles_out[1][j] = forceLocations[j].Y;
                    particles_out[2][j] = forceLocations[j].Z;
                    particles_out[3][j] = 0.0;
                    particles_out[4][j] = 0.0;
                    particles_out[5][j] = 0.0;
                    particles_out[6][j] = 0.0;
                    particles_out[7][j] = 0.0;
                    particles_out[8][j] = 0.0;
                    particles_out[9][j] = 0.5;
                    // Row 10 is row 9 times the time step and row 11 is row 10 times it again:
                    // with row 9 at 0.5 and time step 0.1, rows 10 and 11 are 0.05 and 0.005.
                    particles_out[10][j] = particles_out[9][j] * kan_timestep;
                    particles_out[11][j] = particles_out[10][j] * kan_timestep;
                    tempPoints.Add(forceLocations[j]);
                }

                // Free particles give their initial velocity and mass to every location within tol
                // of their position, and each such index is recorded in m_PointParticles.
                for (int i = 0; i < PointIn.Count; i++)
                {
                    for (int j = 0; j < forceLocations.Count; j++)
                    {
                        if (((PointIn[i].Position)).DistanceTo(forceLocations[j])<tol)
                        {
                            particles_out[3][j] = PointIn[i].InitialVelocity.X;
                            particles_out[4][j] = PointIn[i].InitialVelocity.Y;
                            particles_out[5][j] = PointIn[i].InitialVelocity.Z;
                            // The factor becomes 0.5 divided by the mass, so mass 2 with time step
                            // 0.1 gives 0.25, 0.025 and 0.0025; a mass of 0 gives an infinite
                            // factor.
                            particles_out[9][j] = 0.5 / (PointIn[i].Mass);
                            particles_out[10][j] = particles_out[9][j] * kan_timestep;
                            particles_out[11][j] = particles_out[10][j] * kan_timestep;
                            m_psystem.m_PointParticles.Add(j);                                                      
                        }
                    }
                }

                // Frame particles of rigid bodies get factors from the body's inertia components
                // (axis tips) and mass (origin), found again by position; any other location
                // within tol of a frame point is given the same factor.
                for (int i = 0; i < RBIn.Count; i++)
                {
                    for (int j = 0; j < forceLocations.Count; j++)
                    {
                        if (((RBIn[i].BodyFrame.PointAt(1,0,0))).DistanceTo(forceLocations[j]) < tol)
                        {
                            particles_out[9][j] = 0.5 / (RBIn[i].Inertia.X);
                            particles_out[10][j] = particles_out[9][j] * kan_timestep;
                            particles_out[11][j] = particles_out[10][j] * kan_timestep;
                        }

                        if (((RBIn[i].BodyFrame.PointAt(0,1,0))).DistanceTo(forceLocations[j]) < tol)
                        {
                            particles_out[9][j] = 0.5 / (RBIn[i].Inertia.Y);
                            particles_out[10][j] = particles_out[9][j] * kan_timestep;
                            particles_out[11][j] = particles_out[10][j] * kan_timestep;
                        }

                        if (((RBIn[i].BodyFrame.PointAt(0,0,1))).DistanceTo(forceLocations[j]) < tol)
                        {
                            particles_out[9][j] = 0.5 / (RBIn[i].Inertia.Z);
                            particles_out[10][j] = particles_out[9][j] * kan_timestep;
                            particles_out[11][j] = particles_out[10][j] * kan_timestep;
                        }

                        if (((RBIn[i].BodyFrame.Origin)).DistanceTo(forceLocations[j]) < tol)
                        {
                            particles_out[9][j] = 0.5 / (RBIn[i].Mass);
                            particles_out[10][j] = particles_out[9][j] * kan_timestep;
                            particles_out[11][j] = particles_out[10][j] * kan_timestep;
                        }
                    }
                }
            }

            //simulate 
            else
            {
                // Simulation step: the system is advanced with the stored lists and the refreshed
                // parameters, then the cloned geometry is rebuilt from the new positions.
                tempPoints.Clear();

                // The settings pick one of four integrators; all get drag, floor, friction, sound
                // flag, anchors, sub-iterations and time step, and an unknown solver type ends the
                // solve with no outputs set.
                switch (Settings.Solver)
                {
                    case Kangaroo.Options.SolverType.VelocityVerlet:
                        m_psystem.IntegrateVV(kan_drag, kan_floor, kan_static, kan_kinetic, kan_sound, anchorPoints, SubIterations, kan_timestep);
                        break;

                    case Kangaroo.Options.SolverType.YoshidaSymplectic:
                        m_psystem.IntegrateY6(kan_drag, kan_floor, kan_static, kan_kinetic, kan_sound, anchorPoints, SubIterations, kan_timestep);
                        break;

                    case Kangaroo.Options.SolverType.Archimedes:
                        // Only this integrator also gets the unary force vectors as an argument.
                        m_psystem.IntegrateArchimedes(m_psystem.m_uforcevector, kan_drag, kan_floor, kan_static, kan_kinetic, kan_sound, anchorPoints, SubIterations, kan_timestep);
                        break;

                    case Kangaroo.Options.SolverType.ArchimedesRK4:
                        m_psystem.IntegrateArchimedesRK(kan_drag, kan_floor, kan_static, kan_kinetic, kan_sound, anchorPoints, SubIterations, kan_timestep);
                        break;

                    default:
                        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Unknown Solver Type");
                        return;
                }

                // Number of particles taken from the length of position row 0 after integration.
                int particleCount = particles_out[0].Length;
                
                //update loc for specifically add points
                int c = 0;
                // c walks m_loc_index in the order positions were collected at reset, one entry
                // per position; it stays in step only while the tree has the same items, curve
                // types and mesh vertex counts as at that reset.
                for (int i = 0; i < clonetree.Branches.Count; i++)
                {

                    List<IGH_Goo> branch = clonetree.Branches[i];

                    for (int j = 0; j <= branch.Count - 1; j++)
                    {

                        if (branch[j] != null)
                        {
                            if (branch[j] is GH_Point)
                            {
                                // A point is replaced by its particle's current position.
                                Point3d newpoint = new Point3d(m_psystem.m_particles[0][m_psystem.m_loc_index[c]], m_psystem.m_particles[1][m_psystem.m_loc_index[c]],
                                                                m_psystem.m_particles[2][m_psystem.m_loc_index[c]]);
                                c++;

                                GH_Point tempp = new GH_Point(newpoint);
                                branch[j] = tempp;
                            }
                            else if (branch[j] is GH_Line)
                            {
                                // A line takes two consecutive entries, start then end, as it did
                                // when positions were collected.
                                Point3d start = new Point3d(m_psystem.m_particles[0][m_psystem.m_loc_index[c]], m_psystem.m_particles[1][m_psystem.m_loc_index[c]],
                                                                m_psystem.m_particles[2][m_psystem.m_loc_index[c]]);
                                c++;
                                Point3d end = new Point3d(m_psystem.m_particles[0][m_psystem.m_loc_index[c]], m_psystem.m_particles[1][m_psystem.m_loc_index[c]],
                                                                m_psystem.m_particles[2][m_psystem.m_loc_index[c]]);
                                c++;
                                Line bIn = new Line(start, end);
                                GH_Line temp = new GH_Line(bIn);
                                branch[j] = temp;
                            }
                            else if (branch[j] is GH_Curve)
                            {
                                GH_Curve curvetoPolyCurve = new GH_Curve();
                                curvetoPolyCurve = (GH_Curve)branch[j];

                                Curve cv = curvetoPolyCurve.Value;
                                Polyline pl = new Polyline();


                                // A polyline-like curve gets each vertex moved to its particle and
                                // is rebuilt as a PolylineCurve, one entry per vertex.
                                if (cv.TryGetPolyline(out pl))
                                {

                                    for (int k = 0; k < pl.Count; k++)
                                    {
                                        Point3d vertex = new Point3d(m_psystem.m_particles[0][m_psystem.m_loc_index[c]], m_psystem.m_particles[1][m_psystem.m_loc_index[c]],
                                                                        m_psystem.m_particles[2][m_psystem.m_loc_index[c]]);
                                        pl[k] = vertex;
                                        c++;
                                    }
                                    PolylineCurve ncv = new PolylineCurve(pl);
                                    GH_Curve temp = new GH_Curve(ncv);
                                    branch[j] = temp;
                                }
                                else
                                {
                                    // Any other curve was represented only by its ends, so it
                                    // comes back as a straight GH_Line between the two moved end
                                    // particles.
                                    Point3d start = new Point3d(m_psystem.m_particles[0][m_psystem.m_loc_index[c]], m_psystem.m_particles[1][m_psystem.m_loc_index[c]],
                                                                    m_psystem.m_particles[2][m_psystem.m_loc_index[c]]);
                                    c++;
                                    Point3d end = new Point3d(m_psystem.m_particles[0][m_psystem.m_loc_index[c]], m_psystem.m_particles[1][m_psystem.m_loc_index[c]],
                                                                    m_psystem.m_particles[2][m_psystem.m_loc_index[c]]);
                                    c++;
                                    Line bIn = new Line(start, end);
                                    GH_Line temp = new GH_Line(bIn);
                                    branch[j] = temp;
                                }
                            }
                            else if (branch[j] is GH_Vector)
                            {
                                // Vector items take rows 6 to 8 of their particle, not its
                                // position, so a vector output carries those row values.
                                Vector3d newpoint = new Vector3d(m_psystem.m_particles[6][m_psystem.m_loc_index[c]], m_psystem.m_particles[7][m_psystem.m_loc_index[c]],
                                                                m_psystem.m_particles[8][m_psystem.m_loc_index[c]]);
                                c++;

                                GH_Vector temp = new GH_Vector(newpoint);
                                branch[j] = temp;
                            }
                            else if (branch[j] is GH_Mesh)
                            {
                                // The mesh is cast and duplicated, then each vertex in index order
                                // takes its particle's position, narrowed to float for Point3f.
                                GH_Mesh inMesh = new GH_Mesh();
                                inMesh = (GH_Mesh)branch[j];
                                Mesh outMesh = new Mesh();
                                inMesh.CastTo<Mesh>(out outMesh);
                                outMesh = outMesh.DuplicateMesh();

                                for (int k = 0; k < outMesh.Vertices.Count; k++)
                                {
                                    Point3f vertex = new Point3f((float)m_psystem.m_particles[0][m_psystem.m_loc_index[c]], (float)m_psystem.m_particles[1][m_psystem.m_loc_index[c]],
                                                    (float)m_psystem.m_particles[2][m_psystem.m_loc_index[c]]);
                                    outMesh.Vertices[k] = vertex;
                                    c++;
                                }
                                // Face and vertex normals are recomputed after the vertices move.
                                outMesh.FaceNormals.ComputeFaceNormals();
                                outMesh.Normals.ComputeNormals();
                                GH_Mesh temp = new GH_Mesh();
                                temp.CastFrom(outMesh);
                                branch[j] = temp;
                            }

                        }

                    }
                }

                // ParticlesOut lists every particle in index order after the step.
                for (int i = 0; i < particleCount; i++)
                {
                    tempPoints.Add(new Point3d(particles_out[0][i], particles_out[1][i], particles_out[2][i]));
                }

            }

            // Outputs in registration order: messages, iteration count, particle positions, the
            // updated geometry tree (on a reset an unchanged duplicate of the input) and the
            // kinetic energy value.
            DA.SetDataList(0, kanga_out);
            DA.SetData(1, m_psystem.m_iteration);
            DA.SetDataList(2, tempPoints);
            DA.SetDataTree(3, clonetree);
            DA.SetData(4, m_psystem.m_KE);
        }
        

        protected override void AfterSolveInstance()
        {
            // Nothing is scheduled unless ActiveSimulation is true, so the component then solves
            // only when its inputs change.
            if (!ActiveSimulation) { return; }
            GH_Document doc = OnPingDocument();
            if (doc != null)
            {
                 // Queues a new document solution about 5 milliseconds ahead; the callback runs
                 // before that solution and expires this component so it is solved again, and that
                 // solve schedules the next one, which keeps the simulation running.
                 GH_Document.GH_ScheduleDelegate d = new GH_Document.GH_ScheduleDelegate(ScheduleCallback);
                doc.ScheduleSolution(5, d);
            }
        }

        private void ScheduleCallback(GH_Document doc)
        {
            // false marks the component expired without starting a solution right away; the
            // scheduled solution does the recompute.
            ExpireSolution(false);
        }

        //list of functions 
        private List<Point3d> QuickGetPoints(int ParamIndex)
        {
            //Perform a quick type cast operation to get point data.
            Grasshopper.Kernel.Parameters.Param_Point inputPoint = Params.Input[ParamIndex] as Grasshopper.Kernel.Parameters.Param_Point;
            // Returns null when input ParamIndex is not a point parameter or its data is not a
            // point tree; an empty list comes back when the parameter holds no points.
            if (inputPoint == null) { return null; }

            GH_Structure<GH_Point> points = inputPoint.VolatileData as GH_Structure<GH_Point>;
            if (points == null) { return null; }

            List<Point3d> posts = new List<Point3d>(points.DataCount);
            // AllData(true) walks every branch and skips null items, so the tree becomes one flat
            // list in branch order.
            foreach (GH_Point point in points.AllData(true))
            {
                posts.Add(point.Value);
            }
            return posts;
        }

        //orthographic tolerance function to attest points are close
        private bool OrthoClose(Point3d Point1, Point3d Point2, double t)
        {
            // Box test, not a distance: each coordinate difference must be strictly below t. With
            // t 0.01, offsets (0.009, 0.009, 0.009) pass although the points are about 0.0156
            // apart, an offset of exactly 0.01 on one axis fails, and t 0 never passes, so every
            // point then becomes its own particle.
            if(System.Math.Abs(Point1.X - Point2.X) < t && System.Math.Abs(Point1.Y - Point2.Y) < t &&  System.Math.Abs(Point1.Z - Point2.Z) < t) return true; else return false;
        }
       
    }
   
    

}
