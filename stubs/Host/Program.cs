// Stand-in for the two hosts' part in starting the plug-in: the CAD host (model file, connector add-in, the plug-in's command)
// and the analysis host (project file, the extension run by the extension framework).
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using Autodesk.REX.Framework;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Revit2RobotConnector;
using RobotOM;

namespace Host
{
    public static class Program
    {
        private const string Usage = "usage: Host cad <model.xml> [element ids...] [--serve] | Host analysis <project.xml> [bar or object numbers...] | Host other";

        [STAThread]
        public static int Main(string[] args)
        {
            string command = args.Length > 0 ? args[0] : "";
            if (command == "cad" && args.Length > 1)
            {
                bool serve = args.Contains("--serve");
                long[] ids = args.Skip(2).Where(a => a != "--serve").Select(long.Parse).ToArray();
                Result result = Cad(args[1], ids, serve, out string message);
                Console.WriteLine(serve ? "Stopped." : "Result: " + result + (string.IsNullOrEmpty(message) ? "" : ", message: " + message));
                return result == Result.Failed ? 1 : 0;
            }
            if (command == "analysis" && args.Length > 1)
            {
                Console.WriteLine("Result: " + Analysis(args[1], args.Skip(2).Select(int.Parse).ToArray()));
                return 0;
            }
            if (command == "other")
            {
                Console.WriteLine("Result: " + Other());
                return 0;
            }
            Console.Error.WriteLine(Usage);
            return 2;
        }

        /// <summary>
        /// The CAD host: opens the model file, starts the connector add-in, runs the plug-in's command on the document
        /// with the given elements selected (or, serving, runs no command and only the raised external events until
        /// stopped by Enter or Ctrl+C), then saves the document to its file and stops the add-in.
        /// </summary>
        public static Result Cad(string modelFile, IList<long> selectedIds, bool serve, out string message)
        {
            var application = new Autodesk.Revit.ApplicationServices.Application();
            Document document = application.OpenDocumentFile(modelFile);
            var ui = new UIApplication(application) { ActiveUIDocument = new UIDocument(document) };
            ui.ActiveUIDocument.Selection.SetElementIds(selectedIds.Select(id => new ElementId(id)).ToList());
            var controlled = new UIControlledApplication();
            var connector = new Revit2RobotConnectorApplication();
            connector.OnStartup(controlled);
            message = "";
            Result result = Result.Succeeded;
            try
            {
                if (serve)
                    Serve(ui);
                else
                {
                    HeldKeys.PassHeldCtrl();
                    result = new REX.DRevit2Robot.DirectRevitAccess().Execute(new ExternalCommandData { Application = ui }, ref message, new ElementSet());
                }
                ExternalEvent.ExecutePending(ui);
            }
            finally
            {
                document.Save();
                connector.OnShutdown(controlled);
            }
            return result;
        }

        /// <summary>The host's loop: runs the raised external events until Enter or Ctrl+C.</summary>
        private static void Serve(UIApplication ui)
        {
            bool stop = false;
            Console.CancelKeyPress += (sender, e) =>
            {
                e.Cancel = true;
                stop = true;
            };
            new Thread(() => stop = Console.ReadLine() != null || stop) { IsBackground = true }.Start();
            Console.WriteLine("Serving the connector at " + REX.DRevit2Robot.RobotSnifferEndpoint.Address + "; Enter or Ctrl+C stops.");
            while (!stop)
            {
                ExternalEvent.ExecutePending(ui);
                System.Windows.Forms.Application.DoEvents();
                Thread.Sleep(10);
            }
        }

        /// <summary>
        /// The analysis host: opens the project file as the running program's project (this process is that program, so
        /// no outside one is looked for), selects the given bars or objects, runs the extension in its context and saves
        /// the project to its file.
        /// </summary>
        public static REXResultType Analysis(string projectFile, params int[] selectedObjects)
        {
            Environment.SetEnvironmentVariable(RobotApplication.RunningProjectVariable, null);
            var robot = new RobotApplication();
            robot.Project.Open(projectFile);
            foreach (int number in selectedObjects)
                robot.Project.Structure.Selections.Get(IRobotObjectType.I_OT_OBJECT).AddOne(number);
            robot.Visible = -1;
            REXResultType result = RunExtension(REXInterfaceType.REXRobot, robot);
            robot.Project.SaveAs(projectFile);
            return result;
        }

        /// <summary>Any other host: the extension is run in a context of no host it knows.</summary>
        public static REXResultType Other() => RunExtension(REXInterfaceType.Standalone, null);

        /// <summary>What the extension framework does to run an extension: a context for the host, the engine, Create, then Show.</summary>
        private static REXResultType RunExtension(REXInterfaceType type, RobotApplication robot)
        {
            var context = new REXContext();
            context.Control.Mode = REXMode.REXModeInteractive;
            context.Control.CultureInfoName = new REXEnvironment().GetCultureInfo();
            context.Product.Type = type;
            if (robot != null)
                context.Product.Objects["RobotApplication"] = robot;
            new REXEnvironment().LoadEngine(ref context);
            var extension = new REX.DRevit2Robot.Application();
            if (extension.Create(ref context))
                extension.Show();
            return context.Extension.Result;
        }
    }
}
