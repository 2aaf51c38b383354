namespace Autodesk.Revit.UI.Revit2RobotConnector
{
    using System;
    using System.IO;
    using System.Reflection;
    using System.ServiceModel;
    using System.ServiceModel.Channels;

    using Autodesk.Revit.UI;
    using Autodesk.Revit.DB;

    using Autodesk.SMX.Core;
    using Autodesk.SMX;

    // ReSharper disable once InconsistentNaming
    /// <summary> SMXAssemblyResolver class.</summary>

    class SMXAssemblyResolver
    {

        /// <summary> This defines dedicated version of application for which will be resolved linked <br />
        /// libraries.</summary>

        public static string REX_DedicatedVersionName = "2027";

        /// <summary> Initializes this object.</summary>

        public void Initialize()
        {
            AppDomain.CurrentDomain.AssemblyResolve += new ResolveEventHandler(CurrentDomain_AssemblyResolve);
        }

        /// <summary> Current domain assembly resolve.</summary>
        ///
        /// <param name="sender"> (Required) The sender.</param>
        /// <param name="args">   (Required) The arguments.</param>
        ///
        /// <returns> An Assembly.</returns>

        private Assembly CurrentDomain_AssemblyResolve(object sender, ResolveEventArgs args)
        {
            try
            {
                string commonProgramFilesPath = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles);
                string candidatePath = commonProgramFilesPath + @"\Autodesk Shared\Structural\SMX\" + REX_DedicatedVersionName + @"\" + args.Name.Split(',')[0] + ".dll";

                if (File.Exists(candidatePath))
                {
                    return Assembly.LoadFrom(candidatePath);
                }

            }
            catch (Exception ee)
            {


            }

            return null;
        }
    }

    // ReSharper disable once InconsistentNaming
    /// <summary> RobotSniffer class. An instance of this class is used as callback in service.</summary>

    [ServiceBehavior(ConcurrencyMode = ConcurrencyMode.Multiple)]
    public class RobotSniffer : IRobotSniffer
    {
        /// <summary> RevitIsSniffing method is used to check if service is running.</summary>
        ///
        /// <returns> True if revit is sniffing, false if not.</returns>

        public bool RevitIsSniffing()
        {
            return true;
        }

        /// <summary> Cancel method cancels running transfer.</summary>

        public void Cancel()
        {
            Revit2RobotConnectorApplication.Cancelled = true;
        }

        /// <summary> RunTransfer method starts tranfer process.</summary>
        ///
        /// <param name="strSMX">          (Required) Assembly model in XML string of input model.</param>
        /// <param name="transferSettings"> (Required) The transfer settings.</param>

        public void RunTransfer(string strSMX, string transferSettings, string assemblyPath)
        {
            try
            {
                Revit2RobotConnectorApplication.RunTransfer(strSMX, transferSettings, assemblyPath);
            }
            catch (Exception ee)
            {

                 throw new FaultException(ee.Message);
            }

        }

        /// <summary> RunEpilog method starts epilog process.</summary>
        ///
        /// <param name="strSMX">          (Required) Assembly model in XML string of input model.</param>
        /// <param name="transferSettings"> (Required) The transfer settings.</param>

        public void RunEpilog(string strSMX, string transferSettings, string assemblyPath)
        {
            try
            {
                Revit2RobotConnectorApplication.RunEpilog(strSMX, transferSettings,assemblyPath);
            }
            catch (Exception ee)
            {

                throw new FaultException(ee.Message);
            }

        }

    }


    class SMXObserver : Autodesk.SMX.Core.IObserver
    {
        /// <summary> Messages.</summary>
        ///
        /// <param name="message"> (Required) Autodesk.SMX.Core type of message.</param>

        public void Message(Autodesk.SMX.Core.Message message)
        {
            string messageText =  Autodesk.SMX.Core.Message.SerializeToText(message);

            Revit2RobotConnectorApplication.callback.Message(messageText);

        }

        /// <summary> Should continue.</summary>
        ///
        /// <returns> True if it succeeds, false if it fails.</returns>

        public bool ShouldContinue()
        {
            return true;
        }

        /// <summary> Determine if we should confirm.</summary>
        ///
        /// <param name="observerConfirmationDesc"> (Required) The observer confirmation desc.</param>
        ///
        /// <returns> True if it succeeds, false if it fails.</returns>

        public bool Confirm(ObserverConfirmationDesc observerConfirmationDesc)
        {
            return Revit2RobotConnectorApplication.callback.Confirm((int)observerConfirmationDesc);
        }
    }


    public class Revit2RobotExternalEventHandler : IExternalEventHandler
    {
 

        public string strInSMX;
        public string strOutSMX;
        public string strSettings;
        public bool isEpilog=false;

        /// <summary> Executes the robot 2 revit operation.</summary>
        ///
        /// <param name="doc"> (Required) The document.</param>
        ///
        /// <returns> True if it succeeds, false if it fails.</returns>

        bool ExecuteRobot2Revit(Autodesk.Revit.DB.Document doc)
        {
                SMXObserver smxObserver =  new SMXObserver ();
                
                return global::REX.DRevit2Robot.RobotTransferRVT.RunTransferRVT(doc, strInSMX, strSettings, smxObserver);
        }

        /// <summary> Executes the revit 2 robot operation.</summary>
        ///
        /// <param name="doc"> (Required) The document.</param>

        void ExecuteRevit2Robot(Autodesk.Revit.DB.Document doc)
        {
            SMXObserver smxObserver = new SMXObserver ();


            strOutSMX = global::REX.DRevit2Robot.RobotTransferRVT.RunTransferRSA(doc, strSettings, smxObserver, isEpilog);

        }



        /// <summary> Executes the given API.</summary>
        ///
        /// <param name="api"> (Required) The API.</param>

        public void Execute(UIApplication api)
        {
            if (Revit2RobotConnectorApplication.Cancelled) { Revit2RobotConnectorApplication.finished.Set(); return; }
            strOutSMX = null;

            string error = "";

            try
            {
                Revit2RobotConnectorApplication.callback.Started();

                if (strInSMX == "")
                {
                    if (api.ActiveUIDocument == null || api.ActiveUIDocument.Document == null || api.ActiveUIDocument.Document.IsFamilyDocument)
                    {
                        throw new Exception("no.active.document");
                    }


                    SMXAssemblyResolver resolver =  new SMXAssemblyResolver ();
                    resolver.Initialize ();


                    

                    ExecuteRevit2Robot(api.ActiveUIDocument.Document);                    
                }
                else
                {
                    if (api.ActiveUIDocument == null || api.ActiveUIDocument.Document == null || api.ActiveUIDocument.Document.IsFamilyDocument)
                    {
                        throw new Exception("no.active.document");
                    }

                    SMXAssemblyResolver resolver = new SMXAssemblyResolver();
                    resolver.Initialize();

                    bool success = ExecuteRobot2Revit(api.ActiveUIDocument.Document);
                    if (!success)
                    {
                        throw new Exception("importfromsmx.cancelled");
                    }

                }
               
            }
            catch (Exception ee)
            {
                error = ee.Message;
            }
            finally
            {
                try
                {
                    Revit2RobotConnectorApplication.callback.Finished(error, strOutSMX);
                }
                catch (Exception ee)
                {


                }
                Revit2RobotConnectorApplication.finished.Set();
            }
        }


        public string GetName()
        {
            return "Revit2RobotConnectorExternalEventHandler";
        }

        public string GetDescription()
        {
            return "Revit2RobotConnector external event";

        }
    }


    public class Revit2RobotConnectorApplication : IExternalApplication
    {
        public static  Revit2RobotExternalEventHandler externalEventHandler;
        public static  ExternalEvent externalEvent;

        public static IRobotSnifferCallback callback = null;
        public static Assembly r2r = null;

        public static bool Cancelled = false;

        /// <summary>Set when the raised transfer has run (Finished sent): the service operation returns then.</summary>
        internal static readonly System.Threading.ManualResetEvent finished = new System.Threading.ManualResetEvent(false);

        private static ServiceHost serviceHost;


        /// <summary> Executes the application.OnStartup operation.</summary>
        ///
        /// <param name="application"> (Required) The application.</param>
        ///
        /// <returns> A Result.</returns>

        public Result OnStartup(UIControlledApplication application)
        {
            try
            {
                externalEventHandler = new Revit2RobotExternalEventHandler();
                externalEvent = ExternalEvent.Create(externalEventHandler);

                NetTcpBinding bind = new System.ServiceModel.NetTcpBinding(SecurityMode.None);
                bind.MaxBufferPoolSize = 1000000000;
                bind.MaxBufferSize = 1000000000;
                bind.MaxReceivedMessageSize = 1000000000;
                bind.SendTimeout = new TimeSpan(24, 0, 0);
                bind.ReceiveTimeout = new TimeSpan(24, 0, 0);
                bind.ReaderQuotas = System.Xml.XmlDictionaryReaderQuotas.Max;

                serviceHost = new ServiceHost(typeof(RobotSniffer));
                serviceHost.AddServiceEndpoint(typeof(IRobotSniffer), bind, global::REX.DRevit2Robot.RobotSnifferEndpoint.Address);
                serviceHost.Open();

            }
            catch (Exception ee)
            {

            }
            return Result.Succeeded;
        }


        /// <summary> Executes the application.OnShutdown operation.</summary>
        ///
        /// <param name="application"> (Required) The application.</param>
        ///
        /// <returns> A Result.</returns>

        public Result OnShutdown(UIControlledApplication application)
        {
            try
            {
                serviceHost?.Close();
                serviceHost = null;
            }
            catch (Exception ee)
            {

                
            }
            return Result.Succeeded;
        }



        /// <summary> Executes the transfer operation.</summary>
        ///
        /// <param name="strSMX">          (Required) The smx.</param>
        /// <param name="transferSettings"> (Required) The transfer settings.</param>
        /// <param name="assemblyPath">     (Required) Full pathname of the assembly file.</param>

        public static void RunTransfer(string strSMX, string transferSettings, string assemblyPath)
        {
            r2r = Assembly.LoadFrom(assemblyPath);
            callback = OperationContext.Current.GetCallbackChannel<IRobotSnifferCallback>();
            Cancelled = false;
            externalEventHandler.strInSMX = strSMX;
            externalEventHandler.strSettings = transferSettings;
            externalEventHandler.isEpilog = false;

            finished.Reset();
            externalEvent.Raise();
            finished.WaitOne();

        }

        /// <summary> Executes the epilog operation.</summary>
        ///
        /// <param name="strSMX">          (Required) The smx.</param>
        /// <param name="transferSettings"> (Required) The transfer settings.</param>
        /// <param name="assemblyPath">     (Required) Full pathname of the assembly file.</param>

        public static void RunEpilog(string strSMX, string transferSettings, string assemblyPath)
        {
            r2r = Assembly.LoadFrom(assemblyPath);
            callback = OperationContext.Current.GetCallbackChannel<IRobotSnifferCallback>();
            Cancelled = false;
            externalEventHandler.strInSMX = strSMX;
            externalEventHandler.strSettings = transferSettings;
            externalEventHandler.isEpilog = true;

            finished.Reset();
            externalEvent.Raise();
            finished.WaitOne();

        }


    }



    
}
