namespace Autodesk.SMX.Core
{
    /// <summary>
    /// Outcome of an import. The importers and the plug-in name the outcomes differently; those
    /// names are aliases of the same value (the first name of each group is the canonical one).
    /// </summary>
    public enum ETransferResult
    {
        NothingDone,

        Success,
        RevitDbModified = Success,
        Okay = Success,
        Normal = Success,
        Completed = Success,

        EPartiallySuccessful,

        Cancel,
        Discard = Cancel,

        ProcessError,
        VerificationError
    }
}
