/*
 * Six public boolean switches, each on by default, that callers can turn off one by one to skip
 * the matching validation checks.
 */
using Autodesk.SMX.Core;

namespace Autodesk.SMX.Tools.Validation
{
    //-----------------------------------------------------------------------------
    public class ValidatorSettings
    {
        public bool CheckSections = true;
        public bool CheckRSANotSupportedSections = true;
        public bool CheckSupports = true;
        public bool CheckOverlappingBars = true;
        public bool CheckAreaLoadBoundary = true;
        public bool CheckAreaPanels = true;
    }
}
