/*
 * Carries the solver and floor-collision settings of a simulation as a Grasshopper data value, so
 * they can travel through wires. The parameterless constructor fills in defaults and takes the
 * tolerance from the active Rhino document. Copies are made field by field, either through the
 * copy constructor or through the reflection-based cast. A nested proxy exposes each field to
 * Grasshopper's property grid under numbered categories and writes edits straight into the owning
 * instance.
 */
using System;
using System.ComponentModel;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Types;
using Rhino;
using GH_IO;
using GH_IO.Serialization;

namespace Kangaroo.Options
{
  public class KOptions : IGH_Goo, GH_ISerializable
  {
    /// <summary>
    /// Defaults are a time step of 0.01 with 10 sub-iterations, the VelocityVerlet solver, and the
    /// floor and sound both switched off.
    /// </summary>
    public KOptions()
    {
      Tolerance = RhinoDoc.ActiveDoc.ModelAbsoluteTolerance;
      Drag = 1.0;
      Restitution = 0.7;
      StaticFriction = 10;
      KineticFriction = 10;
      Settle = 2;
      Tumble = 1.0;
      TimeStep = 0.01;
      SubIterations = 10;
      Floor = false;
      Sound = false;
      Solver = SolverType.VelocityVerlet;
    }

    /// <summary>
    /// Copies every field, including Tolerance, so duplicating never consults the active document.
    /// </summary>
    public KOptions(KOptions KOpt)
    {
      Tolerance = KOpt.Tolerance;
      Drag = KOpt.Drag;
      Restitution = KOpt.Restitution;
      StaticFriction = KOpt.StaticFriction;
      KineticFriction = KOpt.KineticFriction;
      Settle = KOpt.Settle;
      Tumble = KOpt.Tumble;
      TimeStep = KOpt.TimeStep;
      SubIterations = KOpt.SubIterations;
      Floor = KOpt.Floor;
      Sound = KOpt.Sound;
      Solver = KOpt.Solver;
    }

    public KOptions DuplicateOptions()
    {
      return new KOptions(this);
    }

    IGH_GooProxy IGH_Goo.EmitProxy()
    {
      return new KOptionsProxy(this);
    }

    /// <summary>
    /// Each property reads and writes the owner's field directly, so a grid edit changes the
    /// instance the proxy was made for, not a copy. The number prefixes in the category names set
    /// the order in which the groups appear.
    /// </summary>
    public class KOptionsProxy : GH_GooProxy<KOptions>
    {
      public KOptionsProxy(KOptions nOwner) : base(nOwner)
      {
      }

      [Description("System Tolerance"), Category("1. Main Properties")]
      public double Tolerance
      {
        get { return Owner.Tolerance; }
        set { Owner.Tolerance = value; }
      }

      [Category("1. Main Properties"), Description("How far the system moves through time with each iteration. Smaller values increase stability at the cost of speed")]
      public double TimeStep
      {
        get { return Owner.TimeStep; }
        set { Owner.TimeStep = value; }
      }

      [Description("Number of time steps per redraw"), Category("1. Main Properties")]
      public int SubIterations
      {
        get { return Owner.SubIterations; }
        set { Owner.SubIterations = value; }
      }

      [Description("Solver Used to control the simulation"), Category("1. Main Properties")]
      public SolverType Solver
      {
        get { return Owner.Solver; }
        set { Owner.Solver = value; }
      }

      [Description("switches the floor plane on or off"), Category("2. Floor Properties")]
      public bool Floor
      {
        get { return Owner.Floor; }
        set { Owner.Floor = value; }
      }

      [Category("2. Floor Properties"), Description("Viscous drag applied to all Nodes")]
      public double Drag
      {
        get { return Owner.Drag; }
        set { Owner.Drag = value; }
      }

      [Description("Coefficient of restitution between Nodes and Floor (ie Bounciness)"), Category("2. Floor Properties")]
      public double Restitution
      {
        get { return Owner.Restitution; }
        set { Owner.Restitution = value; }
      }

      [Category("2. Floor Properties"), Description("Coefficient of static friction between Nodes and Floor")]
      public double StaticFriction
      {
        get { return Owner.StaticFriction; }
        set { Owner.StaticFriction = value; }
      }

      [Description("Coefficient of kinetic friction between Nodes and Floor"), Category("2. Floor Properties")]
      public double KineticFriction
      {
        get { return Owner.KineticFriction; }
        set { Owner.KineticFriction = value;
        Owner.KineticFriction = value;}
      }

      [Description("A cutoff speed for Nodes to stop bouncing"), Category("2. Floor Properties")]
      public double Settle
      {
        get { return Owner.Settle; }
        set { Owner.Settle = value; }
      }

      [Category("2. Floor Properties"), Description("A number between 0 and 1 affecting the retention of tangential velocity in floor collisions")]
      public double Tumble
      {
        get { return Owner.Tumble; }
        set { Owner.Tumble = value; }
      }

      [Category("3. Extra Properties"), Description("Switch sound effects on or off")]
      public bool Sound
      {
        get { return Owner.Sound; }
        set { Owner.Sound = value; }
      }
    }

    public override string ToString()
    {
      return "Kangaroo Options";
    }

    /// <summary>
    /// Accepts only a source of exactly this runtime type; null, a subclass or any other object
    /// returns false. Every public field is then copied by reflection, so new public fields are
    /// included without editing this method.
    /// </summary>
    bool IGH_Goo.CastFrom(object source)
    {
      if (source == null || !source.GetType().Equals(GetType())) return false;
      foreach (System.Reflection.FieldInfo f in GetType().GetFields()) f.SetValue(this, f.GetValue(source));
      return true;
    }

    /// <summary>
    /// No conversion to another type is offered: target stays at its default, and false reports
    /// that the cast failed.
    /// </summary>
    bool IGH_Goo.CastTo<T>(out T target)
    {
      target = default(T);
      return false;
    }

    IGH_Goo IGH_Goo.Duplicate()
    {
      return DuplicateOptions();
    }

    bool IGH_Goo.IsValid
    {
      get { return true; }
    }

    string IGH_Goo.IsValidWhyNot
    {
      get { return ""; }
    }

    object IGH_Goo.ScriptVariable()
    {
      return this;
    }

    string IGH_Goo.TypeDescription
    {
      get { return "Extra options"; }
    }

    string IGH_Goo.TypeName
    {
      get { return "Kangaroo Options"; }
    }

    /// <summary>
    /// Each value is looked up under its field's name, with SubIterations and Solver stored as
    /// integers. An integer with no matching SolverType member still casts without error. Tolerance
    /// is not read, so it keeps its value from before the call.
    /// </summary>
    public bool Read(GH_IReader reader)
    {
      Drag = reader.GetDouble("Drag");
      Restitution = reader.GetDouble("Restitution");
      StaticFriction = reader.GetDouble("StaticFriction");
      KineticFriction = reader.GetDouble("KineticFriction");
      Settle = reader.GetDouble("Settle");
      Tumble = reader.GetDouble("Tumble");
      TimeStep = reader.GetDouble("TimeStep");
      SubIterations = reader.GetInt32("SubIterations");
      Floor = reader.GetBoolean("Floor");
      Sound = reader.GetBoolean("Sound");
      Solver = (SolverType)reader.GetInt32("Solver");
      return true;
    }

    bool GH_ISerializable.Read(GH_IReader reader)
    {
      return true;
    }

    bool GH_ISerializable.Write(GH_IWriter writer)
    {
      return true;
    }

    /// <summary>
    /// These are public fields rather than properties, which lets CastFrom find and copy them
    /// through GetFields.
    /// </summary>
    public double Tolerance;
    public double Drag;
    public double Restitution;
    public double StaticFriction;
    public double KineticFriction;
    public double Settle;
    public double Tumble;
    public double TimeStep;
    public int SubIterations;
    public bool Floor;
    public bool Sound;
    public SolverType Solver;
  }
}
