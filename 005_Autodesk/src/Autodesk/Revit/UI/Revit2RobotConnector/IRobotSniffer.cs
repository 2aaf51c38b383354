namespace Autodesk.Revit.UI.Revit2RobotConnector
{
    using System.Reflection;
    using System.ServiceModel;
    using System.ServiceModel.Channels;

    using SMX.Core;


    // ReSharper disable once InconsistentNaming
    /// <summary> RSSniffer interface defines methods which are implemented on by sniffing process.</summary>


    [ServiceContract(CallbackContract = typeof(IRobotSnifferCallback))]
    public interface IRobotSniffer
    {
        /// <summary> RevitIsSniffing method is used to check if service is running.</summary>
        ///
        /// <returns> True if revit is sniffing, false if not.</returns>

        [OperationContract]
        bool RevitIsSniffing();


        /// <summary> RunTransfer method starts tranfer process.</summary>
        ///
        /// <param name="strSMX">          (Required) Assembly model in XML string of input model.</param>
        /// <param name="transferSettings"> (Required) The transfer settings.</param>

        [OperationContract]
        void RunTransfer(string strSMX, string transferSettings, string assemblyPath);


        /// <summary> RunEpilog method starts epilog process.</summary>
        ///
        /// <param name="strSMX">          (Required) Assembly model in XML string of input model.</param>
        /// <param name="transferSettings"> (Required) The transfer settings.</param>

        [OperationContract]
        void RunEpilog(string strSMX, string transferSettings,string assemblyPath);


        [OperationContract]
        void Cancel();
      

    }

}
