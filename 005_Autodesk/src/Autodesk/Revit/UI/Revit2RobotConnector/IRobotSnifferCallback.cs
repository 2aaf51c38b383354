namespace Autodesk.Revit.UI.Revit2RobotConnector
{
    using System.ServiceModel;


    // ReSharper disable once InconsistentNaming
    interface IRobotSnifferCallback
    {
        [OperationContract]
        void Message(string mess);




        [OperationContract]
        void Started();

        [OperationContract]
        void Finished(string errorMessage, string strSMX);

        [OperationContract]
        bool Confirm(int observerConfirmationDesc);
    }

}
