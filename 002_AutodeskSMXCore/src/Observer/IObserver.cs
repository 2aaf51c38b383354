namespace Autodesk.SMX.Core
{
    /// <summary>
    /// Receives the progress and messages of a transfer, can stop it, and answers its questions.
    /// </summary>
    public interface IObserver
    {
        void Message(Message message);

        /// <summary>
        /// False asks the transfer to stop (it throws ExceptionProcessAbort).
        /// </summary>
        bool ShouldContinue();

        bool Confirm(ObserverConfirmationDesc confirmation);
    }

    /// <summary>
    /// Observer that ignores messages, never stops the transfer and accepts every question.
    /// </summary>
    public class DummyObserver : IObserver
    {
        public void Message(Message message)
        {
        }

        public bool ShouldContinue()
        {
            return true;
        }

        public bool Confirm(ObserverConfirmationDesc confirmation)
        {
            return true;
        }
    }

    /// <summary>
    /// The questions a transfer asks its observer. The code crosses processes as an int and its name
    /// is used as a registry value name. Askers and answerers name one question differently; those names
    /// are aliases of the same value (the first name of each group is the canonical one).
    /// </summary>
    public enum ObserverConfirmationDesc
    {
        /// <summary>The incoming model differs significantly from the updated one (it will be replaced): go on?</summary>
        IncomingTooBig,
        DoUpdatesToInserts = IncomingTooBig,
        RsaModelWillBeReplaced = IncomingTooBig,
        ModificationIncomingModelDiffers = IncomingTooBig,
        ModelWasChangedMoreThanThresholdProgress = IncomingTooBig,

        /// <summary>Stored answer: true skips the IncomingTooBig check.</summary>
        SuppressIncomingTooBig,
        DeleteWholeModel = SuppressIncomingTooBig,
        RsaModelWillBeRecreated = SuppressIncomingTooBig,
        AutomaticUpdateDiscardCheckNeeded = SuppressIncomingTooBig,
        UnknownConfirmationMessage = SuppressIncomingTooBig,

        /// <summary>The destination template is not a structural one: go on?</summary>
        ShouldImportStructuralTemplate,
        NoGenericWallFamilies = ShouldImportStructuralTemplate,
        TemplateIsNotStructural = ShouldImportStructuralTemplate
    }
}
