// Stand-in for the Rhino host SDK (RhinoCommon): the host application and its active document.
// Other parts' files add their members in partial declarations.
using System;

namespace Rhino
{
    public partial class RhinoDoc
    {
        static RhinoDoc s_active = new RhinoDoc();
        public static RhinoDoc ActiveDoc { get { return s_active; } }
        public double ModelAbsoluteTolerance { get; set; } = 0.001;
        public double ModelAngleToleranceRadians { get; set; } = Math.PI / 180.0;
    }

    public static partial class RhinoApp
    {
        public static void WriteLine(string message) { Console.WriteLine(message); }
        public static void WriteLine(string format, params object[] args) { Console.WriteLine(format, args); }
        public static void Write(string message) { Console.Write(message); }
    }
}

namespace Rhino.DocObjects
{
    public partial class ObjectAttributes
    {
        public string Name { get; set; }
    }
}

namespace Rhino.Display
{
    /// <summary>Display colours; nothing is rendered by the stand-in.</summary>
    public static partial class ColorConverters { }
}

namespace Rhino.Geometry.Collections
{
    /// <summary>Holds the mesh list types (other stand-in files).</summary>
    public static partial class CollectionsNamespace { }
}
