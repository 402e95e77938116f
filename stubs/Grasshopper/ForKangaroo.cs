// Stand-in for the Grasshopper host SDK: preview data and goo proxies, as part 002 calls them.
// Nothing is rendered; a proxy edits its owner goo in place. Also persistent data set by code or by the
// param's "Set one"/"Set multiple" menu items, integer named values, form placement and the archive reader/writer calls.
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using Rhino.Display;
using Rhino.Geometry;

namespace Grasshopper.Kernel
{
    public partial class GH_PreviewWireArgs
    {
        public GH_PreviewWireArgs(DisplayPipeline pipeline, Color color) { Pipeline = pipeline; Color = color; }
        public DisplayPipeline Pipeline { get; private set; }
        public Color Color { get; private set; }
    }

    public partial class GH_PreviewMeshArgs
    {
        public GH_PreviewMeshArgs(DisplayPipeline pipeline) { Pipeline = pipeline; }
        public DisplayPipeline Pipeline { get; private set; }
    }

    public partial interface IGH_PreviewData
    {
        BoundingBox ClippingBox { get; }
        void DrawViewportWires(GH_PreviewWireArgs args);
        void DrawViewportMeshes(GH_PreviewMeshArgs args);
    }
}

namespace Grasshopper.Kernel
{
    public abstract partial class GH_PersistentParam<T>
    {
        public void AddPersistentData(T data) { m_persistent.Append(data, new Data.GH_Path(0)); }

        /// <summary>The host's menu: each item prompts for values and, unless cancelled, makes them the persistent data.</summary>
        public override bool AppendMenuItems(ToolStripDropDown menu)
        {
            Menu_AppendItem(menu, "Set one " + TypeName, (s, e) => { T v = default(T); if (Prompt_Singular(ref v) == GH_GetterResult.success) SetPersistentData(v); });
            Menu_AppendItem(menu, "Set multiple " + TypeName + "s", (s, e) => { var l = new List<T>(); if (Prompt_Plural(ref l) == GH_GetterResult.success) SetPersistentData(l); });
            return true;
        }
    }
}

namespace Grasshopper.Kernel.Parameters
{
    public partial class Param_Integer
    {
        /// <summary>Names a value (the host shows the names in the param's menu); the stand-in shows no value list.</summary>
        public void AddNamedValue(string name, int value) { }
    }
}

namespace Grasshopper.GUI
{
    public static partial class GH_WindowsFormUtil
    {
        /// <summary>Places the form centred on the mouse cursor, kept inside the screen when asked.</summary>
        public static void CenterFormOnCursor(Form form, bool limitToScreen)
        {
            Point c = Cursor.Position;
            Rectangle r = new Rectangle(c.X - form.Width / 2, c.Y - form.Height / 2, form.Width, form.Height);
            if (limitToScreen)
            {
                Rectangle s = Screen.FromPoint(c).WorkingArea;
                r.X = System.Math.Max(s.Left, System.Math.Min(r.X, s.Right - r.Width));
                r.Y = System.Math.Max(s.Top, System.Math.Min(r.Y, s.Bottom - r.Height));
            }
            form.StartPosition = FormStartPosition.Manual;
            form.Location = r.Location;
        }
    }
}

namespace GH_IO.Serialization
{
    public partial interface GH_IReader
    {
        double GetDouble(string name);
        int GetInt32(string name);
        bool GetBoolean(string name);
        Types.GH_Point3D GetPoint3D(string name);
    }
    public partial interface GH_IWriter
    {
        void SetPoint3D(string name, Types.GH_Point3D value);
    }
}

namespace GH_IO.Types
{
    public partial struct GH_Point3D
    {
        public double x, y, z;
        public GH_Point3D(double x, double y, double z) { this.x = x; this.y = y; this.z = z; }
    }
}

namespace Grasshopper.Kernel.Types
{
    public abstract partial class GH_GooProxy<T> : IGH_GooProxy where T : IGH_Goo
    {
        protected GH_GooProxy(T owner) { Owner = owner; }
        public T Owner { get; private set; }
    }
}

namespace Grasshopper.Kernel.Types.Transforms
{
    public partial interface ITransform { }
}
