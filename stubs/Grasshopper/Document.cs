// Stand-in for Grasshopper, the host program: a document that holds components and solves them in
// order, and the few application-wide services the Firefly plug-in calls. Not the real SDK.
using System;
using System.Collections.Generic;
using System.Linq;
using Grasshopper.GUI.Canvas;
using Grasshopper.Kernel;

namespace Grasshopper
{
    public static class Instances
    {
        public static GH_DocumentServer DocumentServer { get; } = new GH_DocumentServer();
        /// <summary>Set by the host on its UI thread; expirations from other threads are marshalled through it.</summary>
        public static GH_Canvas ActiveCanvas { get; set; }
    }
}

namespace Grasshopper.GUI.Canvas
{
    /// <summary>The canvas is a control on the host's UI thread.</summary>
    public class GH_Canvas : System.Windows.Forms.Control { }
}

namespace Grasshopper.Kernel
{
    public enum GH_ProcessStep { PreProcess, Process, PostProcess }

    public delegate void GH_DocumentServer_DocumentRemoved(GH_DocumentServer sender, GH_Document doc);

    public class GH_DocumentServer
    {
        private readonly List<GH_Document> _documents = new List<GH_Document>();
        public event GH_DocumentServer_DocumentRemoved DocumentRemoved;

        public void AddDocument(GH_Document document) => _documents.Add(document);

        public void RemoveDocument(GH_Document document)
        {
            if (_documents.Remove(document)) DocumentRemoved?.Invoke(this, document);
        }
    }

    public class GH_DocObjectEventArgs : EventArgs
    {
        public GH_DocObjectEventArgs(GH_Document document, IEnumerable<IGH_DocumentObject> objects)
        {
            Document = document;
            Objects = objects.ToList();
        }
        public GH_Document Document { get; }
        public List<IGH_DocumentObject> Objects { get; }
    }

    public class GH_Document
    {
        public delegate void SolutionStartEventHandler(object sender, EventArgs e);
        public event SolutionStartEventHandler SolutionStart;
        public event EventHandler<GH_DocObjectEventArgs> ObjectsDeleted;

        public List<IGH_DocumentObject> Objects { get; } = new List<IGH_DocumentObject>();
        public GH_ProcessStep SolutionState { get; private set; } = GH_ProcessStep.PostProcess;
        public int SolutionCount { get; private set; }

        public void AddObject(IGH_DocumentObject obj, bool update)
        {
            Objects.Add(obj);
            obj.OnPingDocumentSet(this);
            obj.AddedToDocument(this);
            if (update) NewSolution(false);
        }

        public void RemoveObject(IGH_DocumentObject obj, bool update)
        {
            if (!Objects.Remove(obj)) return;
            obj.RemovedFromDocument(this);
            ObjectsDeleted?.Invoke(this, new GH_DocObjectEventArgs(this, new[] { obj }));
            obj.OnPingDocumentSet(null);
            if (update) NewSolution(false);
        }

        /// <summary>Solves every expired object (or all of them) in the order they were added.</summary>
        public void NewSolution(bool expireAllObjects)
        {
            if (SolutionState == GH_ProcessStep.Process) return;
            SolutionState = GH_ProcessStep.PreProcess;
            SolutionStart?.Invoke(this, EventArgs.Empty);
            SolutionState = GH_ProcessStep.Process;
            try
            {
                foreach (var obj in Objects.ToList())
                    if (expireAllObjects || obj.Expired) obj.ComputeData();
            }
            finally
            {
                SolutionState = GH_ProcessStep.PostProcess;
                SolutionCount++;
            }
        }
    }
}
