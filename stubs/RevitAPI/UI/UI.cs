// Stand-in for the CAD host's UI API (Autodesk.Revit.UI): external commands and events, the active document and its selection.
using System;
using System.Collections.Generic;
using Autodesk.Revit.DB;

namespace Autodesk.Revit.UI
{
    public enum Result
    {
        Failed = -1,
        Succeeded = 0,
        Cancelled = 1
    }

    public enum ExternalEventRequest
    {
        Accepted,
        Pending,
    }

    public interface IExternalEventHandler
    {
        void Execute(UIApplication app);

        string GetName();
    }

    public enum TaskDialogResult
    {
        Yes = 6,
    }

    /// <summary>A command the host runs from its menu: the document, the selection and the journal data come in commandData.</summary>
    public interface IExternalCommand
    {
        Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements);
    }

    /// <summary>An add-in the host starts with itself and stops when it closes.</summary>
    public interface IExternalApplication
    {
        Result OnStartup(UIControlledApplication application);

        Result OnShutdown(UIControlledApplication application);
    }

    /// <summary>The host as an add-in sees it while starting and stopping (the add-ins here ask nothing of it).</summary>
    public class UIControlledApplication
    {
    }

    public class ExternalCommandData
    {
        public UIApplication Application { get; set; }

        /// <summary>Name/value pairs the command keeps in the host's journal (replayed when the journal runs again).</summary>
        public IDictionary<string, string> JournalData { get; set; } = new Dictionary<string, string>();
    }

    public class UIDocument
    {
        public UIDocument(Document document)
        {
            Document = document;
            Selection = new Selection.Selection(document);
        }

        public Document Document { get; }

        public Selection.Selection Selection { get; }
    }

    public class UIApplication
    {
        public UIApplication(Autodesk.Revit.ApplicationServices.Application application)
        {
            Application = application;
        }

        public Autodesk.Revit.ApplicationServices.Application Application { get; }

        /// <summary>The document the user works on (set by whoever plays the host).</summary>
        public UIDocument ActiveUIDocument { get; set; }

        /// <summary>Raised before the host shows a dialog; a handler may answer it in the user's place.</summary>
        public event EventHandler<Events.DialogBoxShowingEventArgs> DialogBoxShowing;
    }

    /// <summary>A request to run a handler on the host's own loop: Raise queues it, the host's loop runs what is pending.</summary>
    public class ExternalEvent
    {
        private static readonly Queue<ExternalEvent> Pending = new Queue<ExternalEvent>();
        private readonly IExternalEventHandler _handler;
        private bool _queued;

        private ExternalEvent(IExternalEventHandler handler)
        {
            _handler = handler;
        }

        public static ExternalEvent Create(IExternalEventHandler handler) => new ExternalEvent(handler ?? throw new Autodesk.Revit.Exceptions.ArgumentException("The handler is null."));

        public ExternalEventRequest Raise()
        {
            lock (Pending)
            {
                if (_queued)
                    return ExternalEventRequest.Pending;
                _queued = true;
                Pending.Enqueue(this);
                return ExternalEventRequest.Accepted;
            }
        }

        /// <summary>Runs the raised events; called by the host's loop (the host stand-in), never by add-ins.</summary>
        public static int ExecutePending(UIApplication app)
        {
            int count = 0;
            while (true)
            {
                ExternalEvent next;
                lock (Pending)
                {
                    if (Pending.Count == 0)
                        return count;
                    next = Pending.Dequeue();
                    next._queued = false;
                }
                next._handler.Execute(app);
                count++;
            }
        }
    }
}

namespace Autodesk.Revit.UI.Selection
{
    /// <summary>The elements the user has picked in the active document.</summary>
    public class Selection
    {
        private readonly Document _document;
        private List<ElementId> _ids = new List<ElementId>();

        internal Selection(Document document)
        {
            _document = document;
        }

        /// <summary>The picked ids that are still elements of the document.</summary>
        public ICollection<ElementId> GetElementIds() => _ids.FindAll(id => _document.GetElement(id) != null);

        public void SetElementIds(ICollection<ElementId> elementIds) => _ids = new List<ElementId>(elementIds ?? new List<ElementId>());
    }
}

namespace Autodesk.Revit.UI.Events
{
    /// <summary>A dialog the host is about to show: a handler may dismiss it with a result of its own.</summary>
    public class DialogBoxData : EventArgs
    {
        internal DialogBoxData(int helpId)
        {
            HelpId = helpId;
        }

        public int HelpId { get; }

        internal int Result { get; private set; }

        public bool OverrideResult(int resultCode)
        {
            Result = resultCode;
            return true;
        }
    }

    public class DialogBoxShowingEventArgs : DialogBoxData
    {
        internal DialogBoxShowingEventArgs(int helpId) : base(helpId) { }
    }
}
