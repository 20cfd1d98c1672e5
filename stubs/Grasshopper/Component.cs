// Stand-in for the Grasshopper SDK's document objects, components and parameters: only what the
// Firefly plug-in calls, plus the setters a host needs to give inputs and read outputs. Not the real SDK.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using GH_IO.Serialization;
using Grasshopper.Kernel.Parameters;

namespace Grasshopper.Kernel
{
    public enum GH_ParamAccess { item, list, tree }

    /// <summary>
    /// Grasshopper's own enum also has senary (64) and obscure values, which this stub leaves out.
    /// </summary>
    [Flags]
    public enum GH_Exposure { hidden = -1, primary = 2, secondary = 4, tertiary = 8, quarternary = 16, quinary = 32, septenary = 128 }

    public enum GH_RuntimeMessageLevel { Remark, Warning, Error }

    public enum GH_LibraryLicense { }

    public static class GH_MathUtil
    {
        /// <summary>Wraps an index into 0..count-1, negative values included.</summary>
        public static int WrapInteger(int value, int count) => count <= 0 ? 0 : ((value % count) + count) % count;
    }

    public abstract class GH_AssemblyInfo
    {
        public virtual string AssemblyName => null;
        public virtual string AssemblyDescription => null;
        public virtual string AssemblyVersion => null;
        public virtual GH_LibraryLicense AssemblyLicense => default;
        public virtual Bitmap AssemblyIcon => null;
        public virtual string AuthorName => null;
        public virtual string AuthorContact => null;
    }

    public interface IGH_DocumentObject
    {
        string Name { get; set; }
        string NickName { get; set; }
        bool Expired { get; }
        void OnPingDocumentSet(GH_Document document);
        void AddedToDocument(GH_Document document);
        void RemovedFromDocument(GH_Document document);
        void ComputeData();
    }

    public abstract class GH_DocumentObject : IGH_DocumentObject
    {
        private GH_Document _document;
        private readonly List<(GH_RuntimeMessageLevel, string)> _messages = new List<(GH_RuntimeMessageLevel, string)>();

        public string Name { get; set; }
        public string NickName { get; set; }
        public string Description { get; set; }
        public string Category { get; set; }
        public string SubCategory { get; set; }
        public bool Expired { get; protected set; } = true;

        public abstract Guid ComponentGuid { get; }
        public virtual GH_Exposure Exposure => GH_Exposure.primary;
        protected virtual Bitmap Icon => null;
        protected virtual Bitmap Internal_Icon_24x24 => Icon;
        public Bitmap Icon_24x24 => Internal_Icon_24x24;

        public virtual GH_Document OnPingDocument() => _document;
        void IGH_DocumentObject.OnPingDocumentSet(GH_Document document) => _document = document;
        public virtual void AddedToDocument(GH_Document document) { }
        public virtual void RemovedFromDocument(GH_Document document) { }
        public virtual void MovedBetweenDocuments(GH_Document oldDocument, GH_Document newDocument) { }
        public virtual void ComputeData() => Expired = false;

        public IReadOnlyList<(GH_RuntimeMessageLevel Level, string Text)> RuntimeMessages => _messages;
        public void AddRuntimeMessage(GH_RuntimeMessageLevel level, string text) => _messages.Add((level, text));
        protected void ClearRuntimeMessages() => _messages.Clear();

        /// <summary>Marks the object for the next solution; with recompute, the document solves at once.</summary>
        public virtual void ExpireSolution(bool recompute)
        {
            // Only this object is marked here; in Grasshopper, expiring an object also expires
            // everything downstream of it, which this stub does not do.
            Expired = true;
            if (recompute) OnPingDocument()?.NewSolution(false);
        }

        public virtual void AppendAdditionalMenuItems(ToolStripDropDown menu) { }

        public static ToolStripMenuItem Menu_AppendItem(ToolStrip menu, string text, EventHandler click, bool enabled, bool @checked)
        {
            var item = new ToolStripMenuItem(text) { Enabled = enabled, Checked = @checked };
            if (click != null) item.Click += click;
            menu.Items.Add(item);
            return item;
        }

        public static void Menu_AppendSeparator(ToolStrip menu) => menu.Items.Add(new ToolStripSeparator());

        /// <summary>
        /// This stub writes just Name and NickName and reads back only NickName, while
        /// Grasshopper's objects also store and restore more, such as their instance guid.
        /// </summary>
        public virtual bool Write(GH_IWriter writer)
        {
            writer.SetString("Name", Name);
            writer.SetString("NickName", NickName);
            return true;
        }

        public virtual bool Read(GH_IReader reader)
        {
            string text = null;
            if (reader.TryGetString("NickName", ref text)) NickName = text;
            return true;
        }
    }

    public interface IGH_Param : IGH_DocumentObject
    {
        string Description { get; set; }
        bool MutableNickName { get; set; }
        bool Optional { get; set; }
        GH_ParamAccess Access { get; set; }
        List<IGH_Param> Sources { get; }
        List<IGH_Param> Recipients { get; }
        IReadOnlyList<object> VolatileData { get; }
        IReadOnlyDictionary<int, List<object>> VolatileBranches { get; }
        void SetVolatileData(IEnumerable values);
        void SetVolatileBranches(IReadOnlyDictionary<int, List<object>> branches);
        void AddSource(IGH_Param source);
        void IsolateObject();
        bool Write(GH_IWriter writer);
        bool Read(GH_IReader reader);
    }

    public sealed class GH_ComponentParamServer
    {
        public interface IGH_SyncObject { }
        private sealed class SyncObject : IGH_SyncObject
        {
            public List<(IGH_Param Param, List<IGH_Param> Recipients)> Outputs;
        }

        private readonly GH_Component _owner;
        internal GH_ComponentParamServer(GH_Component owner) => _owner = owner;

        public List<IGH_Param> Input { get; } = new List<IGH_Param>();
        public List<IGH_Param> Output { get; } = new List<IGH_Param>();
        public event EventHandler ParametersChanged;

        public IGH_SyncObject EmitSyncObject() =>
            new SyncObject { Outputs = Output.Select(p => (p, p.Recipients.ToList())).ToList() };

        /// <summary>Wires the recipients of each output that is still present back to it.</summary>
        public void Sync(IGH_SyncObject sync)
        {
            foreach (var (param, recipients) in ((SyncObject)sync).Outputs)
                if (Output.Contains(param))
                    foreach (var recipient in recipients.Where(r => !r.Sources.Contains(param)))
                        recipient.AddSource(param);
        }

        public void RepairParamAssociations()
        {
            foreach (var param in Input.Concat(Output).OfType<GH_Param>()) param.Owner = _owner;
        }

        public void OnParametersChanged() => ParametersChanged?.Invoke(_owner, EventArgs.Empty);

        public bool WriteAllParameterData(GH_IWriter writer)
        {
            for (var i = 0; i < Input.Count; i++) Input[i].Write(writer.CreateChunk("param_input", i));
            for (var i = 0; i < Output.Count; i++) Output[i].Write(writer.CreateChunk("param_output", i));
            return true;
        }

        public bool ReadAllParameterData(GH_IReader reader)
        {
            for (var i = 0; i < Input.Count; i++) if (reader.FindChunk("param_input", i) is GH_IReader c) Input[i].Read(c);
            for (var i = 0; i < Output.Count; i++) if (reader.FindChunk("param_output", i) is GH_IReader c) Output[i].Read(c);
            return true;
        }
    }

    public abstract class GH_Component : GH_DocumentObject
    {
        protected GH_Component(string name, string nickname, string description, string category, string subCategory)
        {
            Name = name; NickName = nickname; Description = description; Category = category; SubCategory = subCategory;
            Params = new GH_ComponentParamServer(this);
            RegisterInputParams(new GH_InputParamManager(this));
            RegisterOutputParams(new GH_OutputParamManager(this));
            Params.RepairParamAssociations();
        }

        public GH_ComponentParamServer Params { get; }

        public sealed class GH_InputParamManager
        {
            private readonly GH_Component _owner;
            internal GH_InputParamManager(GH_Component owner) => _owner = owner;

            private int Add(GH_Param param, string name, string nickName, string description, GH_ParamAccess access, object value)
            {
                param.Name = name; param.NickName = nickName; param.Description = description; param.Access = access;
                if (value != null) param.SetPersistentData(value);
                _owner.Params.Input.Add(param);
                return _owner.Params.Input.Count - 1;
            }

            /// <summary>
            /// The cast throws for an IGH_Param that does not derive from GH_Param here, whereas
            /// Grasshopper accepts any IGH_Param.
            /// </summary>
            public int AddParameter(IGH_Param param, string name, string nickName, string description, GH_ParamAccess access)
                => Add((GH_Param)param, name, nickName, description, access, null);
            public int AddBooleanParameter(string name, string nickName, string description, GH_ParamAccess access = GH_ParamAccess.item, bool? value = null)
                => Add(new Param_Boolean(), name, nickName, description, access, value);
            public int AddIntegerParameter(string name, string nickName, string description, GH_ParamAccess access = GH_ParamAccess.item, int? value = null)
                => Add(new Param_Integer(), name, nickName, description, access, value);
            public int AddNumberParameter(string name, string nickName, string description, GH_ParamAccess access = GH_ParamAccess.item, double? value = null)
                => Add(new Param_Number(), name, nickName, description, access, value);
            public int AddTextParameter(string name, string nickName, string description, GH_ParamAccess access = GH_ParamAccess.item, string value = null)
                => Add(new Param_String(), name, nickName, description, access, value);
            public int AddSurfaceParameter(string name, string nickName, string description, GH_ParamAccess access)
                => Add(new Param_Surface(), name, nickName, description, access, null);
            public IGH_Param Param(int index) => _owner.Params.Input[index];
        }

        public sealed class GH_OutputParamManager
        {
            private readonly GH_Component _owner;
            internal GH_OutputParamManager(GH_Component owner) => _owner = owner;

            private void Add(GH_Param param, string name, string nickName, string description, GH_ParamAccess access)
            {
                param.Name = name; param.NickName = nickName; param.Description = description; param.Access = access;
                _owner.Params.Output.Add(param);
            }

            public void AddBooleanParameter(string name, string nickName, string description, GH_ParamAccess access) => Add(new Param_Boolean(), name, nickName, description, access);
            public void AddIntegerParameter(string name, string nickName, string description, GH_ParamAccess access) => Add(new Param_Integer(), name, nickName, description, access);
            public void AddNumberParameter(string name, string nickName, string description, GH_ParamAccess access) => Add(new Param_Number(), name, nickName, description, access);
            public void AddTextParameter(string name, string nickName, string description, GH_ParamAccess access) => Add(new Param_String(), name, nickName, description, access);
            public void Register_PlaneParam(string name, string nickName, string description, GH_ParamAccess access) => Add(new Param_Plane(), name, nickName, description, access);
            public void Register_PointParam(string name, string nickName, string description, GH_ParamAccess access) => Add(new Param_Point(), name, nickName, description, access);
        }

        protected abstract void RegisterInputParams(GH_InputParamManager pManager);
        protected abstract void RegisterOutputParams(GH_OutputParamManager pManager);
        protected abstract void SolveInstance(IGH_DataAccess DA);

        /// <summary>One solve per solution: item inputs take their first value, list inputs all of them.</summary>
        public override void ComputeData()
        {
            // Grasshopper instead calls SolveInstance once per iteration, matching the inputs
            // across their data trees; this stub never iterates, so extra item values are ignored.
            ClearRuntimeMessages();
            foreach (var output in Params.Output) output.SetVolatileData(Array.Empty<object>());
            var access = new GH_DataAccess(this);
            try { SolveInstance(access); }
            catch (Exception ex) { AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Solution exception:" + ex.Message); }
            access.Commit();
            base.ComputeData();
        }
    }

    /// <summary>A parameter's owner recomputes when the parameter expires.</summary>
    public abstract class GH_Param : GH_DocumentObject, IGH_Param
    {
        private readonly List<object> _persistent = new List<object>();
        private List<object> _volatile = new List<object>();
        private IReadOnlyDictionary<int, List<object>> _branches = new Dictionary<int, List<object>>();

        public GH_Component Owner { get; internal set; }
        public bool MutableNickName { get; set; } = true;
        /// <summary>
        /// Stored only; nothing in this stub reads it, whereas Grasshopper warns and skips the
        /// solve when a non-optional input collects no data.
        /// </summary>
        public bool Optional { get; set; }
        public GH_ParamAccess Access { get; set; }
        public List<IGH_Param> Sources { get; } = new List<IGH_Param>();
        public List<IGH_Param> Recipients { get; } = new List<IGH_Param>();
        public IReadOnlyList<object> PersistentData => _persistent;

        /// <summary>Wired sources win over persistent data, as in Grasshopper.</summary>
        public IReadOnlyList<object> VolatileData => Sources.Count > 0 ? Sources.SelectMany(s => s.VolatileData).ToList() : Owner != null && Owner.Params.Output.Contains(this) ? _volatile : _persistent;
        /// <summary>
        /// Branches here hold only what SetVolatileData or SetVolatileBranches stored, so on an
        /// input they do not follow sources or persistent data as VolatileData does; Grasshopper
        /// keeps one data tree for both.
        /// </summary>
        public IReadOnlyDictionary<int, List<object>> VolatileBranches => _branches;

        public void SetPersistentData(params object[] values)
        {
            _persistent.Clear();
            _persistent.AddRange(values);
        }

        public void SetVolatileData(IEnumerable values)
        {
            _volatile = values.Cast<object>().ToList();
            _branches = new Dictionary<int, List<object>> { [0] = _volatile };
        }

        public void SetVolatileBranches(IReadOnlyDictionary<int, List<object>> branches)
        {
            _branches = branches;
            _volatile = branches.OrderBy(b => b.Key).SelectMany(b => b.Value).ToList();
        }

        public void AddSource(IGH_Param source)
        {
            Sources.Add(source);
            source.Recipients.Add(this);
        }

        public void IsolateObject()
        {
            foreach (var s in Sources) s.Recipients.Remove(this);
            foreach (var r in Recipients) r.Sources.Remove(this);
            Sources.Clear();
            Recipients.Clear();
        }

        public override void ExpireSolution(bool recompute)
        {
            Expired = true;
            if (Owner != null) Owner.ExpireSolution(recompute);
            else base.ExpireSolution(recompute);
        }

        /// <summary>
        /// Persistent values are written as invariant text, but this stub has no matching Read, so
        /// they are not restored on load as Grasshopper's parameters would be.
        /// </summary>
        public override bool Write(GH_IWriter writer)
        {
            for (var i = 0; i < _persistent.Count; i++) writer.SetString("PersistentData", i, Convert.ToString(_persistent[i], System.Globalization.CultureInfo.InvariantCulture));
            return base.Write(writer);
        }
    }
}

namespace Grasshopper.Kernel.Parameters
{
    public class Param_Boolean : GH_Param { public override Guid ComponentGuid => typeof(Param_Boolean).GUID; }
    public class Param_Integer : GH_Param { public override Guid ComponentGuid => typeof(Param_Integer).GUID; }
    public class Param_Number : GH_Param { public override Guid ComponentGuid => typeof(Param_Number).GUID; }
    public class Param_String : GH_Param { public override Guid ComponentGuid => typeof(Param_String).GUID; }
    public class Param_Surface : GH_Param { public override Guid ComponentGuid => typeof(Param_Surface).GUID; }
    public class Param_Plane : GH_Param { public override Guid ComponentGuid => typeof(Param_Plane).GUID; }
    public class Param_Point : GH_Param { public override Guid ComponentGuid => typeof(Param_Point).GUID; }
}
