/*
 * Holds the options for an export: how elements are selected and which kinds of data are included.
 * The constructor selects everything, turns on every category and footing-as-support export, and
 * leaves the analysis alias parameter off.
 */
namespace Autodesk.SMX.RvtNewAM
{
   public class ExportSettings
   {
      /// <summary>
      /// ExportAll is the default set by the constructor.
      /// </summary>
      public enum ExportSelectionMode
      {
         ExportAll,
         ExportSelectionPlusNeighbors,
         ExportSelectionOnly
      }

      public ExportSelectionMode SelectionMode { get; set; }
      public bool ExportLevels { get; set; }
      public bool ExportBars { get; set; }
      public bool ExportPanels { get; set; }
      public bool ExportLoads { get; set; }
      public bool ExportBoundaryConditions { get; set; }
      public bool ExportFootingsAsBoundaryConditions { get; set; }
      public bool RespectAnalysisAliasParameter { get; set; }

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
   }
}
