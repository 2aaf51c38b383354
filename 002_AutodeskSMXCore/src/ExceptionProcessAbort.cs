using System;

namespace Autodesk.SMX.Core
{
    // Use this exception for cancel-style exits (not actual errors)
    public class ExceptionProcessAbort : Exception
    {
        public ExceptionProcessAbort() : base() { }
    }
}
