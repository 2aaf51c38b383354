// Stand-in for the CAD host's UI API (Autodesk.Revit.UI): external events and the active document.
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
        Denied,
        TimedOut
    }

    public interface IExternalEventHandler
    {
        void Execute(UIApplication app);

        string GetName();
    }

    public class UIDocument
    {
        public UIDocument(Document document)
        {
            Document = document;
        }

        public Document Document { get; }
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

        public bool IsPending
        {
            get
            {
                lock (Pending)
                    return _queued;
            }
        }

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

        public void Dispose()
        {
        }
    }
}
