// Stand-in for the Rhino host SDK (RhinoCommon): the host application and its active document, with its layers,
// objects and command line. Other parts' files add their members in partial declarations.
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using Rhino.DocObjects;
using Rhino.DocObjects.Tables;
using Rhino.Geometry;

namespace Rhino
{
    public partial class RhinoDoc
    {
        static RhinoDoc s_active = new RhinoDoc();
        public static RhinoDoc ActiveDoc { get { return s_active; } }
        public double ModelAbsoluteTolerance { get; set; } = 0.001;
        public LayerTable Layers { get; } = new LayerTable();
        public ObjectTable Objects { get; } = new ObjectTable();

        /// <summary>Writes the selected objects to the file. It stands in for the host's exporters: whatever the
        /// extension, the file holds a plain text form of its own, one block per object (layer, name, colour, geometry).</summary>
        public bool ExportSelected(string filePath)
        {
            CultureInfo inv = CultureInfo.InvariantCulture;
            Func<Color, string> rgb = c => c.R + "," + c.G + "," + c.B;
            using (StreamWriter w = new StreamWriter(filePath))
                foreach (RhinoObject o in Objects.All.Where(o => o.IsSelected(false) > 0))
                {
                    Layer l = Layers[o.Attributes.LayerIndex];
                    BoundingBox b = o.Geometry.GetBoundingBox(true);
                    w.WriteLine("object " + o.Id);
                    w.WriteLine("  layer: " + l.Name + " (" + rgb(l.Color) + ")");
                    w.WriteLine("  name: " + o.Name);
                    w.WriteLine("  colour: " + rgb(o.Attributes.ColorSource == ObjectColorSource.ColorFromObject ? o.Attributes.ObjectColor : l.Color));
                    w.WriteLine(string.Format(inv, "  geometry: {0} from {1},{2},{3} to {4},{5},{6}", o.Geometry.GetType().Name, b.Min.X, b.Min.Y, b.Min.Z, b.Max.X, b.Max.Y, b.Max.Z));
                }
            return true;
        }
    }

    public static partial class RhinoApp
    {
        /// <summary>The command line's history: every script run, one line each.</summary>
        public static string CommandHistoryWindowText { get; private set; } = string.Empty;
        /// <summary>Records the script on the command line, and prints it when echo is on.</summary>
        public static bool RunScript(string script, bool echo)
        {
            if (script == null) return false;
            CommandHistoryWindowText += "Command: " + script + Environment.NewLine;
            if (echo) WriteLine("Command: " + script);
            return true;
        }
        public static void WriteLine(string message) { Console.WriteLine(message); }
    }
}

namespace Rhino.DocObjects
{
    public partial class ObjectAttributes
    {
        NameValueCollection m_strings = new NameValueCollection();
        public string Name { get; set; }
        public int LayerIndex { get; set; }
        public Color ObjectColor { get; set; } = Color.Black;
        public ObjectColorSource ColorSource { get; set; }
        public int UserStringCount { get { return m_strings.Count; } }
        public bool SetUserString(string key, string value) { m_strings[key] = value; return true; }
        public NameValueCollection GetUserStrings() { return new NameValueCollection(m_strings); }
        public ObjectAttributes Duplicate() { ObjectAttributes a = (ObjectAttributes)MemberwiseClone(); a.m_strings = GetUserStrings(); return a; }
    }

    public enum ObjectColorSource { ColorFromLayer, ColorFromObject, ColorFromMaterial, ColorFromParent }

    public partial class Layer
    {
        public string Name { get; set; }
        public Color Color { get; set; } = Color.Black;
        public int Index { get; internal set; } = -1;
    }

    public partial class RhinoObject
    {
        internal bool m_selected;
        internal RhinoObject(GeometryBase geometry, ObjectAttributes attributes) { Geometry = geometry; Attributes = attributes; }
        public Guid Id { get; } = Guid.NewGuid();
        public GeometryBase Geometry { get; private set; }
        public ObjectAttributes Attributes { get; private set; }
        public string Name { get { return Attributes.Name; } set { Attributes.Name = value; } }
        public int IsSelected(bool checkSubObjects) { return m_selected ? 2 : 0; }
    }
}

namespace Rhino.DocObjects.Tables
{
    /// <summary>The document's layers by index; a new document holds the layer "Default".</summary>
    public partial class LayerTable
    {
        readonly List<Layer> m_layers = new List<Layer>();
        internal LayerTable() { Add("Default", Color.Black); }
        public Layer this[int index] { get { return m_layers[index]; } }
        /// <summary>Index of the layer with this name (case-insensitive), or -1.</summary>
        public int Find(string layerName, bool ignoreDeletedLayers)
        {
            return m_layers.FindIndex(l => string.Equals(l.Name, layerName, StringComparison.OrdinalIgnoreCase));
        }
        /// <summary>Adds a copy of the layer; -1 when the name is empty or taken.</summary>
        public int Add(Layer layer)
        {
            if (string.IsNullOrEmpty(layer.Name) || Find(layer.Name, true) >= 0) return -1;
            m_layers.Add(new Layer { Name = layer.Name, Color = layer.Color, Index = m_layers.Count });
            return m_layers.Count - 1;
        }
        public int Add(string layerName, Color layerColor) { return Add(new Layer { Name = layerName, Color = layerColor }); }
    }

    public partial class ObjectTable
    {
        readonly List<RhinoObject> m_objects = new List<RhinoObject>();
        internal IEnumerable<RhinoObject> All { get { return m_objects; } }
        public int Count { get { return m_objects.Count; } }
        /// <summary>Adds a copy of the geometry with a copy of the attributes; the new object's id.</summary>
        public Guid Add(GeometryBase geometry, ObjectAttributes attributes)
        {
            if (geometry == null) return Guid.Empty;
            RhinoObject o = new RhinoObject(geometry.Duplicate(), attributes == null ? new ObjectAttributes() : attributes.Duplicate());
            m_objects.Add(o);
            return o.Id;
        }
        public RhinoObject Find(Guid objectId) { return m_objects.FirstOrDefault(o => o.Id == objectId); }
        /// <summary>The objects on the layer; an empty array when it holds none.</summary>
        public RhinoObject[] FindByLayer(Layer layer)
        {
            return m_objects.Where(o => o.Attributes.LayerIndex == layer.Index).ToArray();
        }
        public bool Select(Guid objectId, bool select)
        {
            RhinoObject o = Find(objectId);
            if (o == null) return false;
            o.m_selected = select;
            return true;
        }
        public int UnselectAll() { int n = m_objects.Count(o => o.m_selected); m_objects.ForEach(o => o.m_selected = false); return n; }
        public bool Delete(Guid objectId, bool quiet) { return m_objects.RemoveAll(o => o.Id == objectId) > 0; }
    }
}

namespace Rhino.Display
{
    /// <summary>A viewport's drawing pipeline; the stand-in draws nothing.</summary>
    public partial class DisplayPipeline
    {
        public void DrawArrow(Rhino.Geometry.Line line, System.Drawing.Color color) { }
    }
}
