// Stand-in for the Grasshopper host SDK: plug-in libraries, their loading and the host's instances.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using Grasshopper.Kernel;

namespace Grasshopper.Kernel
{
    public abstract partial class GH_AssemblyInfo
    {
        public virtual string Name { get { return Assembly.GetName().Name; } }
        public virtual string Version { get { return Assembly.GetName().Version.ToString(); } }
        public virtual string Description { get { return string.Empty; } }
        public virtual Bitmap Icon { get { return null; } }
        public virtual GH_LibraryLicense License { get { return GH_LibraryLicense.unset; } }
        public virtual string AuthorName { get { return string.Empty; } }
        public virtual string AuthorContact { get { return string.Empty; } }
        public virtual Guid Id { get { return Guid.Empty; } }
        public virtual Assembly Assembly { get { return GetType().Assembly; } }
        public string Location { get; internal set; }
    }

    /// <summary>The host's own entry for a plug-in file that holds no library info: named after its assembly.</summary>
    sealed class GH_DefaultAssemblyInfo : GH_AssemblyInfo
    {
        readonly Assembly m_asm;
        internal GH_DefaultAssemblyInfo(Assembly asm) { m_asm = asm; }
        public override Assembly Assembly { get { return m_asm; } }
    }

    public abstract partial class GH_AssemblyPriority
    {
        public abstract GH_LoadingInstruction PriorityLoad();
    }

    public partial class GH_GHALoadingEventArgs : EventArgs
    {
        public GH_GHALoadingEventArgs(string fileName, GH_AssemblyInfo info) { FileName = fileName; AssemblyInfo = info; }
        public string FileName { get; private set; }
        public GH_AssemblyInfo AssemblyInfo { get; private set; }
    }

    /// <summary>A loaded component or param type, which can make new instances.</summary>
    public partial interface IGH_ObjectProxy
    {
        GH_InstanceDescription Desc { get; }
        Guid Guid { get; }
        Type Type { get; }
        GH_Exposure Exposure { get; }
        GH_AssemblyInfo Library { get; }
        GH_DocumentObject CreateInstance();
    }

    internal sealed class GH_ObjectProxy : IGH_ObjectProxy
    {
        internal GH_ObjectProxy(GH_DocumentObject sample, GH_AssemblyInfo lib)
        {
            Type = sample.GetType(); Guid = sample.ComponentGuid; Exposure = sample.Exposure; Library = lib;
            Desc = new GH_InstanceDescription(sample);
        }
        public GH_InstanceDescription Desc { get; private set; }
        public Guid Guid { get; private set; }
        public Type Type { get; private set; }
        public GH_Exposure Exposure { get; private set; }
        public GH_AssemblyInfo Library { get; private set; }
        public GH_DocumentObject CreateInstance() { return (GH_DocumentObject)Activator.CreateInstance(Type); }
    }

    public partial class GH_ComponentServer
    {
        public delegate void GHAFileLoadedEventHandler(object sender, GH_GHALoadingEventArgs e);
        public event GHAFileLoadedEventHandler GHAFileLoaded;

        readonly List<GH_AssemblyInfo> m_libraries = new List<GH_AssemblyInfo>();
        readonly List<IGH_ObjectProxy> m_proxies = new List<IGH_ObjectProxy>();
        readonly Dictionary<string, Bitmap> m_categoryIcons = new Dictionary<string, Bitmap>();
        readonly Dictionary<string, string> m_categoryShort = new Dictionary<string, string>();
        readonly Dictionary<string, char> m_categorySymbol = new Dictionary<string, char>();

        public List<GH_AssemblyInfo> Libraries { get { return m_libraries.ToList(); } }
        public IEnumerable<IGH_ObjectProxy> ObjectProxies { get { return m_proxies; } }

        /// <summary>
        /// Each of these three methods only stores the value in a dictionary keyed by category
        /// name, and a later call for the same category replaces the earlier entry; Grasshopper
        /// itself uses these values to draw and label the category's tab.
        /// </summary>
        public void AddCategoryIcon(string category, Bitmap icon) { m_categoryIcons[category] = icon; }
        public void AddCategoryShortName(string category, string shortName) { m_categoryShort[category] = shortName; }
        public void AddCategorySymbolName(string category, char symbol) { m_categorySymbol[category] = symbol; }

        /// <summary>Loads every .dll/.gha in the folder that holds plug-in types (library info, priority loaders or objects); returns how many were loaded.</summary>
        public int LoadFolder(string folder)
        {
            return Directory.GetFiles(folder).Where(f => f.EndsWith(".dll", StringComparison.OrdinalIgnoreCase) || f.EndsWith(".gha", StringComparison.OrdinalIgnoreCase))
                .OrderBy(f => f, StringComparer.OrdinalIgnoreCase).Count(LoadGHA);
        }

        /// <summary>Loads one plug-in as the host does: priority loaders, then its library info, object types and GHAFileLoaded.</summary>
        public bool LoadGHA(string path)
        {
            Type[] types;
            Assembly asm;
            try { asm = Assembly.LoadFrom(path); types = asm.GetExportedTypes(); }
            catch (Exception) { return false; }
            Type infoType = types.FirstOrDefault(t => typeof(GH_AssemblyInfo).IsAssignableFrom(t) && !t.IsAbstract);
            List<Type> priorityTypes = types.Where(t => typeof(GH_AssemblyPriority).IsAssignableFrom(t) && !t.IsAbstract).ToList();
            List<Type> objectTypes = types.Where(t => typeof(GH_DocumentObject).IsAssignableFrom(t) && !t.IsAbstract).ToList();
            bool plugin = infoType != null || priorityTypes.Count > 0 || objectTypes.Count > 0;
            if (!plugin || asm == typeof(GH_AssemblyInfo).Assembly || m_libraries.Any(l => l.Assembly == asm)) return false;
            foreach (Type t in priorityTypes)
                if (((GH_AssemblyPriority)Activator.CreateInstance(t)).PriorityLoad() == GH_LoadingInstruction.Abort) return false;
            var info = infoType != null ? (GH_AssemblyInfo)Activator.CreateInstance(infoType) : new GH_DefaultAssemblyInfo(asm);
            info.Location = Path.GetFullPath(path);
            m_libraries.Add(info);
            foreach (Type t in objectTypes.Where(t => t.GetConstructor(Type.EmptyTypes) != null))
            {
                try { m_proxies.Add(new GH_ObjectProxy((GH_DocumentObject)Activator.CreateInstance(t), info)); }
                catch (Exception) { }
            }
            var handler = GHAFileLoaded;
            if (handler != null) handler(this, new GH_GHALoadingEventArgs(info.Location, info));
            return true;
        }

        /// <summary>Finds an object type by name (or nickname), preferring visible ones over hidden/obscure duplicates.</summary>
        public IGH_ObjectProxy FindObjectByName(string name, bool nicknameIsValid, bool ignoreCase)
        {
            var cmp = ignoreCase ? StringComparison.OrdinalIgnoreCase : StringComparison.Ordinal;
            return m_proxies.Where(p => string.Equals(p.Desc.Name, name, cmp) || (nicknameIsValid && string.Equals(p.Desc.NickName, name, cmp)))
                .OrderBy(p => p.Exposure == GH_Exposure.hidden || (p.Exposure & GH_Exposure.obscure) != 0 ? 1 : 0).FirstOrDefault();
        }
    }
}

namespace Grasshopper
{
    /// <summary>The host's single instances; the host (or the stand-in's caller) sets them up.</summary>
    public static partial class Instances
    {
        public static GH_ComponentServer ComponentServer { get; set; }
    }
}
