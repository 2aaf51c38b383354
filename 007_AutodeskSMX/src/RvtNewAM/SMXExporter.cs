/*
 * Builds an SMX Model from the Revit document. The constructor loads any SMX model already stored
 * in the project's extensible storage. Every ExportToSmx overload funnels into the four-argument
 * form, which sets the selection, the selection mode and the design-option filter, and then runs
 * the category exporters in a fixed order. The chosen elements are gathered into Elements2Export,
 * filtered by CheckDesignOption. At the end, attributes and elements from the stored model are
 * merged into the freshly exported one.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Structure;
using Autodesk.SMX.Core;
using Autodesk.SMX.RvtNewAM.Geometry;
using System;
using System.Collections.Generic;
using System.Linq;
using DB = Autodesk.Revit.DB;

namespace Autodesk.SMX.RvtNewAM
{
    public class SMXExporter : RevitAccess
    {
        public ExportSettings Settings { get; private set; }

        /// <summary>
        /// Keyed by the numeric element id value, so an element can appear at most once.
        /// </summary>
        internal Dictionary<long, Element> Elements2Export { get; private set; }

        /// <summary>
        /// When true, elements with no design option (the main model) always pass
        /// CheckDesignOption.
        /// </summary>
        private bool MainDesignOption = false;

        /// <summary>
        /// An OR of one ElementDesignOptionFilter per requested option; null means no option was
        /// requested.
        /// </summary>
        private ElementLogicalFilter DesignOptionsFilter = null;

        internal Model                  CurrentModelSMX         { get; set; } = null;
        public   Model                  EmbededModelSMX         { get; set; } = null;
        

        public SMXExporter( Document document, IObserver observer )
            : base( document, observer )
        {
            this.SessionData = new SessionData();
            this.CurrentModelSMX = new Model( );
            this.Settings = new ExportSettings( );
            // A null string means the project holds no stored SMX data, so an empty model is used
            // and the later merges still have an object to read.
            var embededModelStr = ProjectInfo.GetRevitExtensibleStorageParameter();
            if (embededModelStr == null)
            {
                EmbededModelSMX = new Model( );
            }
            else
            {
                EmbededModelSMX = Model.ImportFromXmlString(embededModelStr);
            }
        }

        public Model ExportToSmx( )
        {
            // This is a whole-model export: no selection is passed, no design-option filter is set
            // and the main-option flag is false, so CheckDesignOption accepts every element.
            return ExportToSmx( null, null, false );
        }
        public Model ExportToSmx(List<DB.ElementId> selection, Boolean withNeighbours = false )
        {
            return ExportToSmx( selection, null, false, withNeighbours );
        }
        public Model ExportToSmx(List<DB.DesignOption> designModes, bool mainModelDesignOption )
        {
            return ExportToSmx( null, designModes, mainModelDesignOption );
        }

        public Model ExportToSmx( List<DB.ElementId> selection, List<DB.DesignOption> designOptions, bool mainModelDesignOption, Boolean withNeighbours = false )
        {
            // An empty list is treated like no selection; a null EntireRevitSelection makes
            // GetElements2Export take the export-all branch whatever SelectionMode holds.
            if (selection == null || selection.Count == 0)
            {
                EntireRevitSelection = null;
            }
            else
            {
                EntireRevitSelection = new Dictionary<long, Element>();

                // ToDictionary throws if the list repeats an id, because keys must be unique.
                EntireRevitSelection = selection.ToDictionary(o => o.Value, o => this.RevitDocument.GetElement(o));
                if(withNeighbours)
                {
                    this.Settings.SelectionMode = ExportSettings.ExportSelectionMode.ExportSelectionPlusNeighbors;
                } 
                else
                {
                    this.Settings.SelectionMode = ExportSettings.ExportSelectionMode.ExportSelectionOnly;
                }
            }

            this.MainDesignOption = mainModelDesignOption;

            if (designOptions == null || designOptions.Count == 0)
            {
                DesignOptionsFilter = null;
            }
            else
            {
                DesignOptionsFilter = null;
                var orList = new List<ElementFilter>();
                foreach (var op in designOptions)
                {
                    // Null options are skipped; if every entry is null, the filter stays null,
                    // just as it does for an empty list.
                    if (op == null) continue;
                    orList.Add(new ElementDesignOptionFilter(op.Id));
                }
                if (orList.Count > 0)
                    DesignOptionsFilter = new LogicalOrFilter(orList);
            }


            try
            {                

                // This runs before GetElements2Export, which reads CSTransform.OctanElements in
                // neighbour mode.
                CSTransform.InitializeForExport();

                Elements2Export = GetElements2Export();

                Levels     .ExportToSMX();
                // Families are seeded before the category exporters run and pruned only after all
                // of them have finished.
                Families   .SetInitialSMXFamilies();                
                Bars       .ExportToSMX();
                Panels     .ExportToSMX();
                Supports   .ExportToSMX();
                Loads   .ExportToSMX();
                Hubs       .ExportToSMX();
                Links      .ExportToSMX();
                Families   .RemoveNotUsedSMXFamilies();

                // Any mode other than ExportAll marks the model as a selection export.
                CurrentModelSMX.Data.Selection = (Settings.SelectionMode!=ExportSettings.ExportSelectionMode.ExportAll);
                RevitExternalSmxParams.SetRevitSelection(CurrentModelSMX, this.SessionData.ElementIds.Select(id=>id.ToString()));

                /** Set Survey Location data                
                 * */                
                CSTransform.SaveVector2CurrentModel();
                // The foreign id name is set first because the merge on the next lines matches
                // elements by that attribute.
                CurrentModelSMX.Data.ForeignIdName = RevitExternalSmxParams.AttrNameRevitId;
                CurrentModelSMX.MergeAdditionalAttribs(EmbededModelSMX);
                CurrentModelSMX.MergeForeignAttribsAndElemsFrom(EmbededModelSMX, CurrentModelSMX.Data.ForeignIdName, true);
            }
            catch (ExceptionProcessAbort)
            {
                // An abort returns null instead of a partial model, so callers must check for
                // null.
                return null;
            }
            
            return CurrentModelSMX;
        }



        IEnumerable<string> GetSelectionFromRst(IEnumerable<long> revitIds)
        {
            return revitIds.Select(id => id.ToString()).ToList();
        }

        /// <summary>
        /// Worked cases. With no filter and MainDesignOption false, every element passes. With
        /// MainDesignOption true, main-model elements pass. With MainDesignOption true and no
        /// filter, an element inside any option is rejected. In all other cases the OR filter
        /// decides, so with MainDesignOption false a main-model element must pass the filter
        /// itself.
        /// </summary>
        private Boolean CheckDesignOption(Element elem)
        {
            if ((DesignOptionsFilter == null && this.MainDesignOption == false))
                return true;

            if (elem.DesignOption == null && this.MainDesignOption == true)
                return true;

            if ((DesignOptionsFilter == null))
                return false;


            return DesignOptionsFilter.PassesFilter(elem);
        }

        /// <summary>
        /// There are three branches: the whole document filtered by type, the selection only, or
        /// the selection plus the potential neighbours found through CSTransform.OctanElements.
        /// Every candidate must pass CheckDesignOption and is added only once.
        /// </summary>
        private Dictionary<long, Element> GetElements2Export( )
        {
            var elements = new Dictionary<long, Element>();

            if ((EntireRevitSelection == null) || (Settings.SelectionMode == ExportSettings.ExportSelectionMode.ExportAll))
            {
                foreach (var elem in REXGeometryRvt.FilterElements(RevitDocument, new Type[] 
                    {
                        typeof(FamilyInstance ),
                        typeof(Wall           ),
                        typeof(Floor          ),
                        typeof(BoundaryConditions),
                        typeof(WallFoundation ),
                        typeof(Level          ),
                        typeof(LineLoad       ),
                        typeof(AreaLoad       ),
                        typeof(PointLoad      ),
                        typeof(LoadCase       ),
                        typeof(LoadCombination),
                        typeof(AnalyticalLink ),
                        typeof(AnalyticalMember),
                        typeof(AnalyticalPanel),
                        typeof(AnalyticalOpening)
                    }))
                {
                    // FilterElements runs over several types, so the ContainsKey check keeps one
                    // entry per id.
                    if (!elements.ContainsKey(elem.Id.Value) && CheckDesignOption(elem))
                    {
                        elements.Add(elem.Id.Value, elem);
                    }
                }
            }
            else if (Settings.SelectionMode == ExportSettings.ExportSelectionMode.ExportSelectionOnly)
            {
                foreach (var elem in EntireRevitSelection.Values.ToList())
                {
                    if (!elements.ContainsKey(elem.Id.Value) && CheckDesignOption(elem))
                    {
                        elements.Add(elem.Id.Value, elem);
                    }
                }

            }
            else if (Settings.SelectionMode == ExportSettings.ExportSelectionMode.ExportSelectionPlusNeighbors)
            {

                foreach (var elem in EntireRevitSelection.Values.ToList())
                {
                    if (!elements.ContainsKey(elem.Id.Value) && CheckDesignOption(elem))
                    {
                        elements.Add(elem.Id.Value, elem);
                    }
                }

                // Neighbours are looked up for every selected element, including those rejected by
                // design option above; only elements that have an OctanElements entry contribute.
                foreach (var elem in this.EntireRevitSelection.Values)
                {
                    if (CSTransform.OctanElements.ContainsKey(elem.Id.Value))
                    {
                        foreach (var e in CSTransform.OctanElements[elem.Id.Value].GetPotentialNeighbors())
                        {
                            var neighborElement = e.GetElement(this.RevitDocument);

                            // Neighbours must pass the same design-option check as selected
                            // elements.
                            if (!elements.ContainsKey(neighborElement.Id.Value) && CheckDesignOption(neighborElement))
                            {
                                elements.Add(neighborElement.Id.Value, neighborElement);
                            }
                        }
                    }
                }

            }


            return elements;
        }
    }
}
