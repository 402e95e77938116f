// Stand-in for the Grasshopper host SDK: document objects, components, their param managers and data access.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using Grasshopper.Kernel.Attributes;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Rhino.Geometry;

namespace Grasshopper.Kernel
{
    public partial class GH_InstanceDescription
    {
        public GH_InstanceDescription() { }
        public GH_InstanceDescription(GH_InstanceDescription other) : this(other.Name, other.NickName, other.Description, other.Category, other.SubCategory) { }
        public GH_InstanceDescription(string name, string nickname, string description, string category, string subcategory)
        { Name = name; NickName = nickname; Description = description; Category = category; SubCategory = subcategory; }
        public string Name { get; set; }
        public string NickName { get; set; }
        public string Description { get; set; }
        public string Category { get; set; }
        public string SubCategory { get; set; }
    }

    public abstract partial class GH_DocumentObject : GH_InstanceDescription
    {
        internal GH_Document m_document;
        internal GH_DocumentObject Owner;
        protected IGH_Attributes m_attributes;

        protected GH_DocumentObject(GH_InstanceDescription tag) : base(tag) { }
        protected GH_DocumentObject(string name, string nickname, string description, string category, string subcategory)
            : base(name, nickname, description, category, subcategory) { }

        public Guid InstanceGuid { get; internal set; } = Guid.NewGuid();
        public abstract Guid ComponentGuid { get; }
        public virtual GH_Exposure Exposure { get { return GH_Exposure.primary; } }
        protected virtual Bitmap Icon { get { return null; } }
        public IGH_Attributes Attributes
        {
            get { if (m_attributes == null) CreateAttributes(); return m_attributes; }
            set { m_attributes = value; }
        }
        public virtual void CreateAttributes() { m_attributes = new GH_Attributes<GH_DocumentObject>(this); }
        public GH_Document OnPingDocument() { return Owner != null ? Owner.OnPingDocument() : m_document; }
        public virtual void AddedToDocument(GH_Document document) { }
        public virtual void RemovedFromDocument(GH_Document document) { }
        public virtual void ExpireSolution(bool recompute)
        {
            GH_Document doc = OnPingDocument();
            if (recompute && doc != null) doc.NewSolution(false);
        }
        public override string ToString() { return Name; }
    }

    public abstract partial class GH_ActiveObject : GH_DocumentObject
    {
        internal bool m_expired = true;
        readonly List<KeyValuePair<GH_RuntimeMessageLevel, string>> m_messages = new List<KeyValuePair<GH_RuntimeMessageLevel, string>>();

        protected GH_ActiveObject(GH_InstanceDescription tag) : base(tag) { }
        protected GH_ActiveObject(string name, string nickname, string description, string category, string subcategory)
            : base(name, nickname, description, category, subcategory) { }

        public void AddRuntimeMessage(GH_RuntimeMessageLevel level, string text) { m_messages.Add(new KeyValuePair<GH_RuntimeMessageLevel, string>(level, text)); }
        public IList<string> RuntimeMessages(GH_RuntimeMessageLevel level) { return m_messages.Where(m => m.Key == level).Select(m => m.Value).ToList(); }
        public GH_RuntimeMessageLevel RuntimeMessageLevel { get { return m_messages.Count == 0 ? GH_RuntimeMessageLevel.Blank : m_messages.Max(m => m.Key); } }
        public void ClearRuntimeMessages() { m_messages.Clear(); }
        public virtual void ClearData() { }
        public virtual void CollectData() { }

        internal abstract IEnumerable<IGH_Param> InputParams { get; }
        internal abstract IEnumerable<IGH_Param> OutputParams { get; }
        internal abstract void ComputeData();

        /// <summary>Marks this object and everything downstream as expired; with recompute, starts a new solution.</summary>
        public override void ExpireSolution(bool recompute)
        {
            if (!m_expired)
            {
                m_expired = true;
                ClearData();
                foreach (IGH_Param o in OutputParams.ToList())
                    foreach (IGH_Param r in o.Recipients.ToList()) r.OwnerObject.ExpireSolution(false);
            }
            base.ExpireSolution(recompute);
        }
    }

    public partial class GH_ComponentParamServer
    {
        public List<IGH_Param> Input { get; } = new List<IGH_Param>();
        public List<IGH_Param> Output { get; } = new List<IGH_Param>();
    }

    public abstract partial class GH_Component : GH_ActiveObject
    {
        protected GH_Component(string name, string nickname, string description, string category, string subCategory)
            : base(name, nickname, description, category, subCategory)
        {
            Params = new GH_ComponentParamServer();
            RegisterInputParams(new GH_InputParamManager(this));
            RegisterOutputParams(new GH_OutputParamManager(this));
        }

        public GH_ComponentParamServer Params { get; private set; }
        public string Message { get; set; }

        protected abstract void RegisterInputParams(GH_InputParamManager pManager);
        protected abstract void RegisterOutputParams(GH_OutputParamManager pManager);
        protected abstract void SolveInstance(IGH_DataAccess DA);
        protected virtual void BeforeSolveInstance() { }
        protected virtual void AfterSolveInstance() { }
        public override void CreateAttributes() { m_attributes = new GH_ComponentAttributes(this); }

        internal override IEnumerable<IGH_Param> InputParams { get { return Params.Input; } }
        internal override IEnumerable<IGH_Param> OutputParams { get { return Params.Output; } }
        public override void ClearData() { foreach (IGH_Param p in Params.Output) p.ClearData(); }
        public override void CollectData() { foreach (IGH_Param p in Params.Input) p.CollectData(); }

        /// <summary>One solution: collect inputs, then SolveInstance per iteration between Before/AfterSolveInstance.</summary>
        internal override void ComputeData()
        {
            ClearRuntimeMessages();
            CollectData();
            ClearData();
            bool missing = false;
            foreach (IGH_Param p in Params.Input.Where(p => !p.Optional && p.VolatileDataCount == 0))
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Input parameter " + p.NickName + " failed to collect data");
                missing = true;
            }
            if (missing) return;
            BeforeSolveInstance();
            var da = new GH_DataAccess(this);
            try
            {
                var loop = Params.Input.Where(p => p.Access != GH_ParamAccess.tree).ToList();
                int branches = Math.Max(1, loop.Select(p => p.VolatileData.PathCount).DefaultIfEmpty(0).Max());
                for (da.m_branch = 0; da.m_branch < branches; da.m_branch++)
                {
                    IGH_Param lead = loop.FirstOrDefault(p => p.VolatileData.PathCount > da.m_branch);
                    da.m_path = lead != null ? lead.VolatileData.Paths[da.m_branch] : new GH_Path(0);
                    int n = Math.Max(1, loop.Where(p => p.Access == GH_ParamAccess.item).Select(p => da.BranchOf(p).Count).DefaultIfEmpty(0).Max());
                    for (da.m_item = 0; da.m_item < n; da.m_item++, da.m_iteration++) SolveInstance(da);
                }
            }
            catch (Exception e)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Solution exception:" + e.Message);
            }
            AfterSolveInstance();
        }

        /// <summary>Registers params: shared by the input and output managers.</summary>
        public abstract class GH_ParamManagerBase
        {
            internal readonly GH_Component m_owner;
            internal readonly List<IGH_Param> m_list;
            internal GH_ParamManagerBase(GH_Component owner, List<IGH_Param> list) { m_owner = owner; m_list = list; }
            public IGH_Param this[int index] { get { return m_list[index]; } }

            internal int Reg(IGH_Param p, string name, string nick, string desc, GH_ParamAccess access, params object[] def)
            {
                p.Name = name; p.NickName = nick; p.Description = desc; p.Access = access;
                ((GH_DocumentObject)p).Owner = m_owner;
                if (def.Length > 0) p.SetPersistentData(def);
                m_list.Add(p);
                return m_list.Count - 1;
            }
            public int AddParameter(IGH_Param param, string name, string nickname, string description, GH_ParamAccess access) { return Reg(param, name, nickname, description, access); }
            public void RegisterParam(IGH_Param param, string name, string nickname, string description) { Reg(param, name, nickname, description, GH_ParamAccess.item); }
            public int AddGenericParameter(string n, string nn, string d, GH_ParamAccess a) { return Reg(new Param_GenericObject(), n, nn, d, a); }
            public int AddPointParameter(string n, string nn, string d, GH_ParamAccess a) { return Reg(new Param_Point(), n, nn, d, a); }
            public int AddVectorParameter(string n, string nn, string d, GH_ParamAccess a) { return Reg(new Param_Vector(), n, nn, d, a); }
            public int AddNumberParameter(string n, string nn, string d, GH_ParamAccess a) { return Reg(new Param_Number(), n, nn, d, a); }
            public int AddIntegerParameter(string n, string nn, string d, GH_ParamAccess a) { return Reg(new Param_Integer(), n, nn, d, a); }
            public int AddBooleanParameter(string n, string nn, string d, GH_ParamAccess a) { return Reg(new Param_Boolean(), n, nn, d, a); }
            public int AddTextParameter(string n, string nn, string d, GH_ParamAccess a) { return Reg(new Param_String(), n, nn, d, a); }
            public int AddColourParameter(string n, string nn, string d, GH_ParamAccess a) { return Reg(new Param_Colour(), n, nn, d, a); }
            public int AddLineParameter(string n, string nn, string d, GH_ParamAccess a) { return Reg(new Param_Line(), n, nn, d, a); }
            public int AddPlaneParameter(string n, string nn, string d, GH_ParamAccess a) { return Reg(new Param_Plane(), n, nn, d, a); }
            public int AddCurveParameter(string n, string nn, string d, GH_ParamAccess a) { return Reg(new Param_Curve(), n, nn, d, a); }
            public int AddSurfaceParameter(string n, string nn, string d, GH_ParamAccess a) { return Reg(new Param_Surface(), n, nn, d, a); }
            public int AddMeshParameter(string n, string nn, string d, GH_ParamAccess a) { return Reg(new Param_Mesh(), n, nn, d, a); }
            public void Register_GenericParam(string n, string nn, string d, GH_ParamAccess a = GH_ParamAccess.item) { AddGenericParameter(n, nn, d, a); }
            public void Register_PointParam(string n, string nn, string d, GH_ParamAccess a = GH_ParamAccess.item) { AddPointParameter(n, nn, d, a); }
            public void Register_VectorParam(string n, string nn, string d, GH_ParamAccess a = GH_ParamAccess.item) { AddVectorParameter(n, nn, d, a); }
            public void Register_DoubleParam(string n, string nn, string d, GH_ParamAccess a = GH_ParamAccess.item) { AddNumberParameter(n, nn, d, a); }
            public void Register_IntegerParam(string n, string nn, string d, GH_ParamAccess a = GH_ParamAccess.item) { AddIntegerParameter(n, nn, d, a); }
            public void Register_BooleanParam(string n, string nn, string d, GH_ParamAccess a = GH_ParamAccess.item) { AddBooleanParameter(n, nn, d, a); }
            public void Register_StringParam(string n, string nn, string d, GH_ParamAccess a = GH_ParamAccess.item) { AddTextParameter(n, nn, d, a); }
            public void Register_LineParam(string n, string nn, string d, GH_ParamAccess a = GH_ParamAccess.item) { AddLineParameter(n, nn, d, a); }
            public void Register_CurveParam(string n, string nn, string d, GH_ParamAccess a = GH_ParamAccess.item) { AddCurveParameter(n, nn, d, a); }
            public void Register_MeshParam(string n, string nn, string d, GH_ParamAccess a = GH_ParamAccess.item) { AddMeshParameter(n, nn, d, a); }
        }

        public class GH_InputParamManager : GH_ParamManagerBase
        {
            internal GH_InputParamManager(GH_Component owner) : base(owner, owner.Params.Input) { }
            public int AddPointParameter(string n, string nn, string d, GH_ParamAccess a, Point3d def) { return Reg(new Param_Point(), n, nn, d, a, def); }
            public int AddVectorParameter(string n, string nn, string d, GH_ParamAccess a, Vector3d def) { return Reg(new Param_Vector(), n, nn, d, a, def); }
            public int AddNumberParameter(string n, string nn, string d, GH_ParamAccess a, double def) { return Reg(new Param_Number(), n, nn, d, a, def); }
            public int AddIntegerParameter(string n, string nn, string d, GH_ParamAccess a, int def) { return Reg(new Param_Integer(), n, nn, d, a, def); }
            public int AddBooleanParameter(string n, string nn, string d, GH_ParamAccess a, bool def) { return Reg(new Param_Boolean(), n, nn, d, a, def); }
            public int AddTextParameter(string n, string nn, string d, GH_ParamAccess a, string def) { return Reg(new Param_String(), n, nn, d, a, def); }
            public int AddColourParameter(string n, string nn, string d, GH_ParamAccess a, Color def) { return Reg(new Param_Colour(), n, nn, d, a, def); }
            public int AddLineParameter(string n, string nn, string d, GH_ParamAccess a, Line def) { return Reg(new Param_Line(), n, nn, d, a, def); }
            public int AddPlaneParameter(string n, string nn, string d, GH_ParamAccess a, Plane def) { return Reg(new Param_Plane(), n, nn, d, a, def); }
            public void Register_DoubleParam(string n, string nn, string d, double def, GH_ParamAccess a = GH_ParamAccess.item) { AddNumberParameter(n, nn, d, a, def); }
            public void Register_IntegerParam(string n, string nn, string d, int def, GH_ParamAccess a = GH_ParamAccess.item) { AddIntegerParameter(n, nn, d, a, def); }
            public void Register_BooleanParam(string n, string nn, string d, bool def, GH_ParamAccess a = GH_ParamAccess.item) { AddBooleanParameter(n, nn, d, a, def); }
            public void Register_PointParam(string n, string nn, string d, Point3d def, GH_ParamAccess a = GH_ParamAccess.item) { AddPointParameter(n, nn, d, a, def); }
            public void Register_VectorParam(string n, string nn, string d, Vector3d def, GH_ParamAccess a = GH_ParamAccess.item) { AddVectorParameter(n, nn, d, a, def); }
            public void Register_StringParam(string n, string nn, string d, string def, GH_ParamAccess a = GH_ParamAccess.item) { AddTextParameter(n, nn, d, a, def); }
        }

        public class GH_OutputParamManager : GH_ParamManagerBase
        {
            internal GH_OutputParamManager(GH_Component owner) : base(owner, owner.Params.Output) { }
        }
    }

    public partial interface IGH_DataAccess
    {
        int Iteration { get; }
        bool GetData<T>(int index, ref T destination);
        bool GetDataList<T>(int index, List<T> list);
        bool GetDataTree<T>(int index, out GH_Structure<T> tree) where T : IGH_Goo;
        bool SetData(int index, object data);
        bool SetDataList(int index, IEnumerable data);
        bool SetDataTree(int index, IGH_DataTree tree);
    }

    /// <summary>What SolveInstance sees of one iteration: the current branch and item of each input.</summary>
    internal sealed class GH_DataAccess : IGH_DataAccess
    {
        readonly GH_Component m_owner;
        internal int m_iteration, m_branch, m_item;
        internal GH_Path m_path;
        internal GH_DataAccess(GH_Component owner) { m_owner = owner; }
        public int Iteration { get { return m_iteration; } }

        internal IList BranchOf(IGH_Param p)
        {
            IGH_Structure d = p.VolatileData;
            return d.PathCount == 0 ? new object[0] : d.get_Branch(Math.Min(m_branch, d.PathCount - 1));
        }

        bool Cast<T>(IGH_Goo goo, out T value)
        {
            object r;
            value = default(T);
            if (goo == null || !goo.IsValid) return false;
            if (goo is T) { value = (T)(object)goo; return true; }
            if (goo.CastTo(out value)) return true;
            if (GH_Convert.TryConvert(goo, typeof(T), out r)) { value = (T)r; return true; }
            m_owner.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Invalid cast: " + goo.TypeName + " » " + typeof(T).Name);
            return false;
        }

        /// <summary>The current branch of input index; null when there is no such input.</summary>
        IList InputBranch(int index)
        {
            return index < 0 || index >= m_owner.Params.Input.Count ? null : BranchOf(m_owner.Params.Input[index]);
        }

        public bool GetData<T>(int index, ref T destination)
        {
            IList b = InputBranch(index);
            T v;
            if (b == null || b.Count == 0 || !Cast((IGH_Goo)b[Math.Min(m_item, b.Count - 1)], out v)) return false;
            destination = v;
            return true;
        }

        public bool GetDataList<T>(int index, List<T> list)
        {
            IList b = InputBranch(index);
            if (b == null) return false;
            foreach (IGH_Goo g in b) { T v; if (Cast(g, out v)) list.Add(v); }
            return b.Count > 0;
        }

        public bool GetDataTree<T>(int index, out GH_Structure<T> tree) where T : IGH_Goo
        {
            IGH_Structure d = m_owner.Params.Input[index].VolatileData;
            tree = d as GH_Structure<T>;
            if (tree != null) return true;
            tree = new GH_Structure<T>();
            for (int i = 0; i < d.PathCount; i++)
                foreach (IGH_Goo g in d.get_Branch(i)) { T v; tree.Append(Cast(g, out v) ? v : default(T), d.Paths[i]); }
            return true;
        }

        public bool SetData(int index, object data)
        {
            if (index < 0 || index >= m_owner.Params.Output.Count) return false;
            m_owner.Params.Output[index].AddVolatileData(m_path, 0, data);
            return true;
        }

        public bool SetDataList(int index, IEnumerable data)
        {
            if (index < 0 || index >= m_owner.Params.Output.Count) return false;
            IGH_Param p = m_owner.Params.Output[index];
            if (data != null) foreach (object o in data) p.AddVolatileData(m_path, 0, o);
            return true;
        }

        public bool SetDataTree(int index, IGH_DataTree tree)
        {
            if (index < 0 || index >= m_owner.Params.Output.Count || tree == null) return false;
            IGH_Param p = m_owner.Params.Output[index];
            for (int i = 0; i < tree.Paths.Count; i++)
                foreach (object o in tree.get_Branch(i)) p.AddVolatileData(tree.Paths[i], 0, o);
            return true;
        }
    }
}
