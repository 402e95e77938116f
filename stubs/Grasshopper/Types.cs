// Stand-in for the Grasshopper host SDK: goo (the wrappers data travels in between params).
using System;
using System.Drawing;
using Rhino.Geometry;

namespace Grasshopper.Kernel.Types
{
    public partial interface IGH_GooProxy { }

    public partial interface IGH_Goo
    {
        bool IsValid { get; }
        string IsValidWhyNot { get; }
        string TypeName { get; }
        string TypeDescription { get; }
        IGH_Goo Duplicate();
        IGH_GooProxy EmitProxy();
        bool CastFrom(object source);
        bool CastTo<T>(out T target);
        object ScriptVariable();
    }

    public partial interface IGH_GeometricGoo : IGH_Goo
    {
        /// <summary>
        /// Only duplication is declared here, while Grasshopper's geometric goo also carries
        /// bounding-box, Transform and Morph members.
        /// </summary>
        IGH_GeometricGoo DuplicateGeometry();
    }

    public abstract partial class GH_Goo<T> : IGH_Goo
    {
        protected T m_value;
        protected GH_Goo() { }
        protected GH_Goo(T value) { m_value = value; }
        public virtual T Value { get { return m_value; } set { m_value = value; } }
        public virtual bool IsValid { get { return m_value != null; } }
        public virtual string IsValidWhyNot { get { return IsValid ? string.Empty : "Invalid " + TypeName; } }
        public abstract string TypeName { get; }
        public abstract string TypeDescription { get; }
        public abstract IGH_Goo Duplicate();
        public virtual IGH_GooProxy EmitProxy() { return null; }
        public virtual object ScriptVariable() { return Value; }
        public override string ToString() { return m_value == null ? "Null " + TypeName : m_value.ToString(); }

        /// <summary>Takes the value from anything the converter turns into T.</summary>
        public virtual bool CastFrom(object source)
        {
            object v;
            if (!GH_Convert.TryConvert(source, typeof(T), out v)) return false;
            m_value = (T)v;
            return true;
        }
        public virtual bool CastTo<Q>(out Q target)
        {
            object v;
            bool ok = GH_Convert.TryConvert(m_value, typeof(Q), out v);
            target = ok ? (Q)v : default(Q);
            return ok;
        }
    }

    public abstract partial class GH_GeometricGoo<T> : GH_Goo<T>, IGH_GeometricGoo
    {
        protected GH_GeometricGoo() { }
        protected GH_GeometricGoo(T value) : base(value) { }
        public IGH_GeometricGoo DuplicateGeometry() { return (IGH_GeometricGoo)Duplicate(); }
        public override string TypeDescription { get { return "A " + TypeName.ToLowerInvariant(); } }
    }

    public partial class GH_Point : GH_GeometricGoo<Point3d>
    {
        public GH_Point() { }
        public GH_Point(Point3d p) : base(p) { }
        public override bool IsValid { get { return m_value.IsValid; } }
        public override string TypeName { get { return "Point"; } }
        public override IGH_Goo Duplicate() { return new GH_Point(m_value); }
        public override string ToString() { return string.Format("{{{0}, {1}, {2}}}", m_value.X, m_value.Y, m_value.Z); }
    }

    public partial class GH_Vector : GH_Goo<Vector3d>
    {
        public GH_Vector() { }
        public GH_Vector(Vector3d v) : base(v) { }
        public override bool IsValid { get { return m_value.IsValid; } }
        public override string TypeName { get { return "Vector"; } }
        public override string TypeDescription { get { return "A 3D vector"; } }
        public override IGH_Goo Duplicate() { return new GH_Vector(m_value); }
        public override string ToString() { return string.Format("{{{0}, {1}, {2}}}", m_value.X, m_value.Y, m_value.Z); }
    }

    public partial class GH_Number : GH_Goo<double>
    {
        public GH_Number() { }
        public GH_Number(double v) : base(v) { }
        public override bool IsValid { get { return !double.IsNaN(m_value); } }
        public override string TypeName { get { return "Number"; } }
        public override string TypeDescription { get { return "A double precision number"; } }
        public override IGH_Goo Duplicate() { return new GH_Number(m_value); }
    }

    public partial class GH_Integer : GH_Goo<int>
    {
        public GH_Integer() { }
        public GH_Integer(int v) : base(v) { }
        public override string TypeName { get { return "Integer"; } }
        public override string TypeDescription { get { return "A 32-bit integer"; } }
        public override IGH_Goo Duplicate() { return new GH_Integer(m_value); }
    }

    public partial class GH_Boolean : GH_Goo<bool>
    {
        public GH_Boolean() { }
        public GH_Boolean(bool v) : base(v) { }
        public override string TypeName { get { return "Boolean"; } }
        public override string TypeDescription { get { return "A boolean (true or false)"; } }
        public override IGH_Goo Duplicate() { return new GH_Boolean(m_value); }
        public override string ToString() { return m_value ? "True" : "False"; }
    }

    public partial class GH_String : GH_Goo<string>
    {
        public GH_String() { }
        public GH_String(string v) : base(v) { }
        public override string TypeName { get { return "Text"; } }
        public override string TypeDescription { get { return "A text string"; } }
        public override IGH_Goo Duplicate() { return new GH_String(m_value); }
    }

    public partial class GH_Colour : GH_Goo<Color>
    {
        public GH_Colour() { }
        public GH_Colour(Color c) : base(c) { }
        public override string TypeName { get { return "Colour"; } }
        public override string TypeDescription { get { return "An ARGB colour"; } }
        public override IGH_Goo Duplicate() { return new GH_Colour(m_value); }
    }

    public partial class GH_Line : GH_GeometricGoo<Line>
    {
        public GH_Line() { }
        public GH_Line(Line l) : base(l) { }
        public override bool IsValid { get { return m_value.IsValid; } }
        public override string TypeName { get { return "Line"; } }
        public override IGH_Goo Duplicate() { return new GH_Line(m_value); }
        public override string ToString() { return string.Format("Line (L:{0})", m_value.Length); }
    }

    public partial class GH_Plane : GH_GeometricGoo<Plane>
    {
        public GH_Plane() { }
        public GH_Plane(Plane p) : base(p) { }
        public override bool IsValid { get { return m_value.IsValid; } }
        public override string TypeName { get { return "Plane"; } }
        public override IGH_Goo Duplicate() { return new GH_Plane(m_value); }
    }

    /// <summary>Goo around Rhino geometry held by reference; a duplicate copies the geometry.</summary>
    public abstract partial class GH_RhinoGoo<T> : GH_GeometricGoo<T> where T : GeometryBase
    {
        protected GH_RhinoGoo() { }
        protected GH_RhinoGoo(T value) : base(value) { }
        public override bool IsValid { get { return m_value != null && m_value.IsValid; } }
        protected T Copy { get { return m_value == null ? null : (T)m_value.Duplicate(); } }
        /// <summary>
        /// The text is just the type name, for example "Mesh" for a GH_Mesh, whereas Grasshopper's
        /// own geometry goo describe the object itself, such as a mesh with its vertex and face
        /// counts.
        /// </summary>
        public override string ToString() { return m_value == null ? "Null " + TypeName : TypeName; }
    }

    public partial class GH_Curve : GH_RhinoGoo<Curve>
    {
        public GH_Curve() { }
        public GH_Curve(Curve c) : base(c) { }
        public override string TypeName { get { return "Curve"; } }
        public override IGH_Goo Duplicate() { return new GH_Curve(Copy); }
    }

    public partial class GH_Surface : GH_RhinoGoo<Surface>
    {
        public GH_Surface() { }
        public GH_Surface(Surface s) : base(s) { }
        public override string TypeName { get { return "Surface"; } }
        public override IGH_Goo Duplicate() { return new GH_Surface(Copy); }
    }

    public partial class GH_Brep : GH_RhinoGoo<Brep>
    {
        public GH_Brep() { }
        public GH_Brep(Brep b) : base(b) { }
        public override string TypeName { get { return "Brep"; } }
        public override IGH_Goo Duplicate() { return new GH_Brep(Copy); }
    }

    public partial class GH_Mesh : GH_RhinoGoo<Mesh>
    {
        public GH_Mesh() { }
        public GH_Mesh(Mesh m) : base(m) { }
        public override string TypeName { get { return "Mesh"; } }
        public override IGH_Goo Duplicate() { return new GH_Mesh(Copy); }
    }

    /// <summary>Wraps any object that has no goo type of its own; Value is that object itself.</summary>
    public partial class GH_ObjectWrapper : GH_Goo<object>
    {
        public GH_ObjectWrapper() { }
        public GH_ObjectWrapper(object o) : base(o) { }
        public override string TypeName { get { return m_value == null ? "Null" : m_value.GetType().Name; } }
        public override string TypeDescription { get { return "A wrapped " + TypeName; } }
        public override IGH_Goo Duplicate() { return new GH_ObjectWrapper(m_value); }
        public override bool CastFrom(object source)
        {
            IGH_Goo g = source as IGH_Goo;
            m_value = g != null ? g.ScriptVariable() : source;
            return true;
        }
    }
}
