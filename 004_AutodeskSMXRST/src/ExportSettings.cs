using Autodesk.Revit.DB;
using Autodesk.SMX.Core;
using Autodesk.SMX.RST.ElementUtils;

namespace Autodesk.SMX.RST
{
    /// <summary>
    /// All settings and options relevant for the SMX export
    /// </summary>
    public class ExportSettings
    {
        /// <summary>
        /// Indicate how to select the element content to export
        /// </summary>
        public ExportSelectionMode SelectionMode { get; set; }

        /// <summary>
        /// Export levels when set to true
        /// </summary>
        public bool ExportLevels { get; set; }

        /// <summary>
        /// Export bars when set to true
        /// </summary>
        public bool ExportBars { get; set; }

        /// <summary>
        /// Export panels when set to true
        /// </summary>
        public bool ExportPanels { get; set; }

        /// <summary>
        /// Export loads when set to true
        /// </summary>
        public bool ExportLoads { get; set; }

        /// <summary>
        /// Export boundary conditions when set to true
        /// </summary>
        public bool ExportBoundaryConditions { get; set; }

        /// <summary>
        /// Export footings as boundary conditions when set to true
        /// </summary>
        public bool ExportFootingsAsBoundaryConditions { get; set; }

        /// <summary>
        /// UseAliasParameterInProperties
        /// </summary>
        public bool RespectAnalysisAliasParameter { get; set; }

        /// <summary>
        /// Init settings with default value
        /// </summary>
        public ExportSettings()
        {
            SelectionMode = ExportSelectionMode.ExportAll;

            ExportLevels = true;
            ExportBars = true;
            ExportPanels = true;
            ExportLoads = true;
            ExportBoundaryConditions = true;
            ExportFootingsAsBoundaryConditions = true;
            RespectAnalysisAliasParameter = false;
        }

        /// <summary>
        /// Selection enumeration mode
        /// </summary>
        public enum ExportSelectionMode
        {
            /// <summary>
            /// Select all elements of the model
            /// </summary>
            ExportAll,

            /// <summary>
            /// Select the elements from the selection set and the elements directly connected to them
            /// </summary>
            ExportSelectionPlusNeighbors,

            /// <summary>
            /// Select only elements from the selection set
            /// </summary>
            ExportSelectionOnly
        }
    }
}
