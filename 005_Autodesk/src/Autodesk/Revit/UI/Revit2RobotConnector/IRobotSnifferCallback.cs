/*
 * Callback contract the client implements: the service reports start, forwarded progress text and
 * the final error and output model, and asks for confirmations.
 */
namespace Autodesk.Revit.UI.Revit2RobotConnector
{
    using System.ServiceModel;


    // ReSharper disable once InconsistentNaming
    public interface IRobotSnifferCallback
    {
        [OperationContract(IsOneWay = true)]
        void Message(string mess);




        [OperationContract(IsOneWay = true)]
        void Started();

        [OperationContract(IsOneWay = true)]
        void Finished(string errorMessage, string strSMX);

        /// <summary>
        /// Not one-way, so the service waits for the client's reply, which SMXObserver.Confirm
        /// hands back to the transfer.
        /// </summary>
        [OperationContract]
        bool Confirm(int observerConfirmationDesc);
    }

}
