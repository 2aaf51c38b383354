/*
 * Converts structural type data between a Revit document and an SMX model in both directions: bar
 * sections, materials and panel sections. On export, each Add* overload either returns an SMX
 * element already mapped in the session or builds a new one, keeps the old id and external data
 * when the element existed before the run, and registers it in the model, the session map and its
 * stored Revit id. On import, overloads taking SMX objects find a Revit type through an import
 * cache, the stored Revit id or a name match, or create one through the content-generator
 * converters. SetInitialSMXFamilies should run before an export and RemoveNotUsedSMXFamilies after
 * it, because the initial id sets drive both reuse and cleanup.
 */
namespace Autodesk.SMX.RvtNewAM.ElementUtils
{
    using System.Collections.Generic;
    using System.Linq;
    using System.Windows.Media.Media3D;
    using Autodesk.REX.Framework;
    using Autodesk.Revit.DB;
    using Autodesk.Revit.DB.Structure;
    using Autodesk.SMX.Core;
    using Autodesk.SMX.Core.Schema;
    using Autodesk.SMX.RvtNewAM.Geometry;
    using global::REX.Common.Geometry;
    using global::REX.Common.Revit.Geometry;
    using global::REX.ContentGenerator.Converters;
    using global::REX.ContentGenerator.Families;
    using Element = Autodesk.Revit.DB.Element;
    using Schema = Autodesk.SMX.Core.Schema;
    using SMXMaterialType = Autodesk.SMX.Core.Schema.MaterialType;
    #region RevitFamilies

    /// <summary>
    /// Keeps per-document lookup tables for both conversion directions, so one instance serves one
    /// Revit document for the length of an export or import.
    /// </summary>
    public class RevitFamilies : RevitBaseTool
    {
        // Utils
        private REXFamilyConverter _ConverterREX;
        /// <summary>
        /// Converter bound to the Revit document; it certifies categories, reads families from
        /// Revit elements and creates Revit elements from families. The REX converter above
        /// resolves database names and aliases and builds empty families and templates without
        /// touching the document.
        /// </summary>
        private RVTFamilyConverter _ConverterRVT;
        /// <summary>
        /// Filled once in the constructor, so types added to the document later are missing. The
        /// only exception is panel types created by AddPanelSection, which are added to the Floors
        /// or Walls dictionary. GetFamily searches only this table.
        /// </summary>
        private Dictionary<string, Dictionary<long, Element>> _FamiliesInProject; // key=category (beam, column, wall, ...), value= dictionary<element.id, element>
        /// <summary>
        /// Per category, maps an SMX id to the Revit element already chosen for it during import.
        /// It is created lazily by GetMappedImported, and the first mapping recorded for an id
        /// wins.
        /// </summary>
        private Dictionary<string, Dictionary<long, Element>> _MappedImportedElements;
        /// <summary>
        /// These three sets hold SMX ids that were in the model when SetInitialSMXFamilies ran.
        /// GetExistingElem removes an id once its element is rebuilt, so the ids left at the end
        /// are the ones RemoveNotUsedSMXFamilies deletes. The sets stay empty until
        /// SetInitialSMXFamilies is called.
        /// </summary>
        private HashSet<long> _InitialSectionsSMX;
        private HashSet<long> _InitialMaterialsSMX;
        private HashSet<long> _InitialPanelSectionsSMX;
        /// <summary>
        /// Created on first use by GetBoundBoxDueToNeutralAxis and reused after that.
        /// </summary>
        private REXAnalyseElement _ElementAnalyzer;

        /// <summary>
        /// Category keys shared by _FamiliesInProject and _MappedImportedElements. Beams covers
        /// structural framing symbols and Columns covers structural column symbols.
        /// </summary>
        private const string CategoryMaterials = "Materials";
        private const string CategoryColumns = "Columns";
        private const string CategoryBeams = "Beams";
        private const string CategoryWalls = "Walls";
        private const string CategoryFloors = "Floors";

        #region Constructors
        /// <summary>
        /// Builds the project snapshot by category. Family symbols are split by their category id
        /// into framing (beams) and columns; any other symbol is left out. Each dictionary is keyed
        /// by ElementId.Value, so a lookup by a stored Revit id is a direct dictionary hit.
        /// </summary>
        public RevitFamilies(RevitAccess revitAccess) : base(revitAccess)
        {
            this._ConverterREX = new REXFamilyConverter();
            this._ConverterRVT = new RVTFamilyConverter(this.RevitAccess.RevitDocument, true); // true to try to export family changes to the library

            _FamiliesInProject = new Dictionary<string, Dictionary<long, Element>>();
            // Materials are the only category collected as Autodesk.Revit.DB.Material elements.
            // The others hold symbols or host types.
            ICollection<Element> coll = REXGeometryRvt.FilterElements(revitAccess.RevitDocument, typeof(Autodesk.Revit.DB.Material));
            _FamiliesInProject.Add(CategoryMaterials, coll.ToDictionary(o => o.Id.Value));
            coll = REXGeometryRvt.FilterElements(revitAccess.RevitDocument, typeof(FamilySymbol));
            _FamiliesInProject.Add(CategoryBeams, coll.Where(o => o.Category.Id.Value == (int)BuiltInCategory.OST_StructuralFraming).ToDictionary(o => o.Id.Value));
            _FamiliesInProject.Add(CategoryColumns, coll.Where(o => o.Category.Id.Value == (int)BuiltInCategory.OST_StructuralColumns).ToDictionary(o => o.Id.Value));
            _FamiliesInProject.Add(CategoryWalls, REXGeometryRvt.FilterElements(revitAccess.RevitDocument, typeof(WallType)).ToDictionary(o => o.Id.Value));
            _FamiliesInProject.Add(CategoryFloors, REXGeometryRvt.FilterElements(revitAccess.RevitDocument, typeof(FloorType)).ToDictionary(o => o.Id.Value));

            // Starts empty so that GetExistingElem never finds a pre-existing element until
            // SetInitialSMXFamilies replaces these sets.
            _InitialMaterialsSMX = new HashSet<long>();
            _InitialSectionsSMX = new HashSet<long>();
            _InitialPanelSectionsSMX = new HashSet<long>();

            _MappedImportedElements = new Dictionary<string, Dictionary<long, Element>>();
        }
        #endregion

        #region Converter REVIT->SMX to get BoundingBox due to neutral axis
        /// <summary>
        /// Gets the start and end cross-section profiles of the symbol at medium detail. Each
        /// profile's bounding box is expressed relative to that profile's centre and converted from
        /// Revit units to base units. For example, a profile whose x runs from -0.1 to 0.15 with
        /// its centre at 0 gives a box from -0.1 to 0.15 before conversion. Z is always 0. The
        /// method returns true only when the start box is set.
        /// </summary>
        private bool GetBoundBoxDueToNeutralAxis(FamilySymbol familySymbol, ref Box3D startSectionBB, ref Box3D endSectionBB)
        {
            if (_ElementAnalyzer == null)
            {
                _ElementAnalyzer = new REXAnalyseElement(this.RevitAccess.RevitDocument);
            }
            try
            {
                var profiles = this._ElementAnalyzer.GetProfiles(familySymbol, ViewDetailLevel.Medium);
                if (profiles != null)
                {
                    // Index 0 is taken as the start section and index 1 as the end section. With
                    // fewer than two profiles the indexer throws, the empty catch swallows it, and
                    // the method returns false.
                    var center0 = profiles[0].GetCenter();
                    var center1 = profiles[1].GetCenter();
                    REXxyz min, max;
                    // When GetMinMax fails for one profile, the box passed in for it stays as it
                    // was. Callers pass null, so a failed end profile leaves endSectionBB null and
                    // a failed start profile makes the result false.
                    if (profiles[0].GetMinMax(out min, out max))
                    {
                        var x0 = RevitAccess.Engine.GetBaseFromRevit((min.x - center0.x), EUnitType.GENERIC_LENGTH);
                        var y0 = RevitAccess.Engine.GetBaseFromRevit((min.y - center0.y), EUnitType.GENERIC_LENGTH);
                        var x1 = RevitAccess.Engine.GetBaseFromRevit((max.x - center0.x), EUnitType.GENERIC_LENGTH);
                        var y1 = RevitAccess.Engine.GetBaseFromRevit((max.y - center0.y), EUnitType.GENERIC_LENGTH);
                        startSectionBB = new Box3D(new Point3D(x0, y0, 0), new Point3D(x1, y1, 0));
                    }
                    if (profiles[1].GetMinMax(out min, out max))
                    {
                        var x0 = RevitAccess.Engine.GetBaseFromRevit((min.x - center1.x), EUnitType.GENERIC_LENGTH);
                        var y0 = RevitAccess.Engine.GetBaseFromRevit((min.y - center1.y), EUnitType.GENERIC_LENGTH);
                        var x1 = RevitAccess.Engine.GetBaseFromRevit((max.x - center1.x), EUnitType.GENERIC_LENGTH);
                        var y1 = RevitAccess.Engine.GetBaseFromRevit((max.y - center1.y), EUnitType.GENERIC_LENGTH);
                        endSectionBB = new Box3D(new Point3D(x0, y0, 0), new Point3D(x1, y1, 0));
                    }
                    // Exceptions are swallowed below. Any box written before the failure stays in
                    // the ref argument, but the caller ignores it because the result is false.
                    return startSectionBB != null;
                }
            }
            catch { }
            return false;
        }

        /// <summary>
        /// Same computation as the FamilySymbol overload, but the profiles come from the placed
        /// instance. The extra true argument is passed to GetProfiles, so the instance's own
        /// geometry can differ from its symbol's.
        /// </summary>
        private bool GetBoundBoxDueToNeutralAxis(FamilyInstance familyInstance, ref Box3D startSectionBB, ref Box3D endSectionBB)
        {
            if (_ElementAnalyzer == null)
            {
                _ElementAnalyzer = new REXAnalyseElement(this.RevitAccess.RevitDocument);
            }
            try
            {
                var profiles = this._ElementAnalyzer.GetProfiles(familyInstance, ViewDetailLevel.Medium, true);
                if (profiles != null)
                {
                    var center0 = profiles[0].GetCenter();
                    var center1 = profiles[1].GetCenter();
                    REXxyz min, max;
                    if (profiles[0].GetMinMax(out min, out max))
                    {
                        var x0 = RevitAccess.Engine.GetBaseFromRevit((min.x - center0.x), EUnitType.GENERIC_LENGTH);
                        var y0 = RevitAccess.Engine.GetBaseFromRevit((min.y - center0.y), EUnitType.GENERIC_LENGTH);
                        var x1 = RevitAccess.Engine.GetBaseFromRevit((max.x - center0.x), EUnitType.GENERIC_LENGTH);
                        var y1 = RevitAccess.Engine.GetBaseFromRevit((max.y - center0.y), EUnitType.GENERIC_LENGTH);
                        startSectionBB = new Box3D(new Point3D(x0, y0, 0), new Point3D(x1, y1, 0));
                    }
                    if (profiles[1].GetMinMax(out min, out max))
                    {
                        var x0 = RevitAccess.Engine.GetBaseFromRevit((min.x - center1.x), EUnitType.GENERIC_LENGTH);
                        var y0 = RevitAccess.Engine.GetBaseFromRevit((min.y - center1.y), EUnitType.GENERIC_LENGTH);
                        var x1 = RevitAccess.Engine.GetBaseFromRevit((max.x - center1.x), EUnitType.GENERIC_LENGTH);
                        var y1 = RevitAccess.Engine.GetBaseFromRevit((max.y - center1.y), EUnitType.GENERIC_LENGTH);
                        endSectionBB = new Box3D(new Point3D(x0, y0, 0), new Point3D(x1, y1, 0));
                    }
                    return startSectionBB != null;
                }
            }
            catch { }
            return false;
        }
        #endregion

        #region Conversion REST->SMX
        /// <summary>
        /// Exports the Revit type as an SMX section and returns its SMX id. If this session has
        /// already exported the type, that id comes back straight away. Otherwise a section is
        /// built from the best family description available, or as an uncertified placeholder when
        /// none is found. It takes over the id and external data of the section that existed before
        /// the run, gets its U/V extents, and is added to the model and to the session map under
        /// the symbol's id.
        /// </summary>
        public long AddSection(FamilySymbol familySymbol)
        {
            Schema.Element oldSection;
            long existingSect = this.GetExistingElem<Schema.Section>(familySymbol, this.RevitAccess.SessionData, RevitExporter.CurrentModelSMX.Data, _InitialSectionsSMX, out oldSection);
            // A value of -1 also covers a pre-existing section that GetExistingElem just pulled
            // out of the model. In that case oldSection holds it, so the rebuilt section can take
            // over its identity below.
            if (existingSect > -1)
            {
                return existingSect;
            }

            Schema.Section smxOldSection = oldSection as Schema.Section;
            Schema.Section newSmxSection = null;
            REXFamilyType family = GetSectionREXFamilyType(familySymbol);
            if (family != null)
            {
                newSmxSection = CreateSectionSMX(family, familySymbol);
            }
            else
            {
                newSmxSection = CreateUnknownSection(familySymbol);
            }

            if (smxOldSection != null)
            {
                // Reusing the old id keeps every SMX bar that refers to this section valid after
                // the rebuild.
                newSmxSection.Id = smxOldSection.Id;
                newSmxSection.CopyExternalDataFrom(smxOldSection, false);
            }

            SetUVForSection(familySymbol, newSmxSection);

            RevitExporter.CurrentModelSMX.Data.Sections.Add(newSmxSection);
            this.RevitAccess.SessionData.AddSection(familySymbol.Id.Value, newSmxSection);
            newSmxSection.SetSmxRevitId(familySymbol.Id);
            return newSmxSection.Id;
        }

        /// <summary>
        /// Instance variant of AddSection. The family description and the U/V extents are read from
        /// the instance, but the existence check and the session mapping are keyed by the
        /// instance's symbol. All instances of one type therefore share the section built from the
        /// first instance that reaches here.
        /// </summary>
        public long AddSection(FamilyInstance familyInstance)
        {
            var familySymbol = GetFamilySymbol(familyInstance);
            Schema.Element oldSection;
            long existingSect = this.GetExistingElem<Schema.Section>(familySymbol, this.RevitAccess.SessionData, RevitExporter.CurrentModelSMX.Data, _InitialSectionsSMX, out oldSection);
            if (existingSect > -1)
            {
                return existingSect;
            }

            Schema.Section smxOldSection = oldSection as Schema.Section;
            Schema.Section newSmxSection = null;
            REXFamilyType family = GetSectionREXFamilyType(familyInstance);
            if (family != null)
            {
                newSmxSection = CreateSectionSMX(family, familyInstance);
            }
            else
            {
                newSmxSection = CreateUnknownSection(familyInstance);
            }

            if (smxOldSection != null)
            {
                newSmxSection.Id = smxOldSection.Id;
                newSmxSection.CopyExternalDataFrom(smxOldSection, false);
            }

            SetUVForSection(familyInstance, newSmxSection);

            RevitExporter.CurrentModelSMX.Data.Sections.Add(newSmxSection);
            this.RevitAccess.SessionData.AddSection(familySymbol.Id.Value, newSmxSection);
            newSmxSection.SetSmxRevitId(familySymbol.Id);
            return newSmxSection.Id;
        }

        /// <summary>
        /// Stores the section extents measured from the profile centre as non-negative distances. A
        /// start box from (-0.1, -0.2) to (0.15, 0.2) gives UMin 0.1, VMin 0.2, UMax 0.15, VMax
        /// 0.2. End extents are written only for tapered sections that have an end box. When no
        /// profile can be read, the section keeps whatever U/V values it had.
        /// </summary>
        private void SetUVForSection(FamilySymbol familySymbol, Schema.Section section)
        {
            Box3D startSectionBB = null, endSectionBB = null;
            if (GetBoundBoxDueToNeutralAxis(familySymbol, ref startSectionBB, ref endSectionBB))
            {
                section.UMin = System.Math.Abs(startSectionBB.MinPoint.X);
                section.VMin = System.Math.Abs(startSectionBB.MinPoint.Y);
                section.UMax = System.Math.Abs(startSectionBB.MaxPoint.X);
                section.VMax = System.Math.Abs(startSectionBB.MaxPoint.Y);
                SectionParamTapered sectionTapered = section as SectionParamTapered;
                if (sectionTapered != null && endSectionBB != null)
                {
                    sectionTapered.UMinEnd = System.Math.Abs(endSectionBB.MinPoint.X);
                    sectionTapered.VMinEnd = System.Math.Abs(endSectionBB.MinPoint.Y);
                    sectionTapered.UMaxEnd = System.Math.Abs(endSectionBB.MaxPoint.X);
                    sectionTapered.VMaxEnd = System.Math.Abs(endSectionBB.MaxPoint.Y);
                }
            }
        }

        private void SetUVForSection(FamilyInstance familyInstance, Schema.Section section)
        {
            Box3D startSectionBB = null, endSectionBB = null;
            if (GetBoundBoxDueToNeutralAxis(familyInstance, ref startSectionBB, ref endSectionBB))
            {
                section.UMin = System.Math.Abs(startSectionBB.MinPoint.X);
                section.VMin = System.Math.Abs(startSectionBB.MinPoint.Y);
                section.UMax = System.Math.Abs(startSectionBB.MaxPoint.X);
                section.VMax = System.Math.Abs(startSectionBB.MaxPoint.Y);
                SectionParamTapered sectionTapered = section as SectionParamTapered;
                if (sectionTapered != null && endSectionBB != null)
                {
                    sectionTapered.UMinEnd = System.Math.Abs(endSectionBB.MinPoint.X);
                    sectionTapered.VMinEnd = System.Math.Abs(endSectionBB.MinPoint.Y);
                    sectionTapered.UMaxEnd = System.Math.Abs(endSectionBB.MaxPoint.X);
                    sectionTapered.VMaxEnd = System.Math.Abs(endSectionBB.MaxPoint.Y);
                }
            }
        }

        /// <summary>
        /// Chooses a family description in priority order. First, a category the converter
        /// certifies as database or parametric is used directly. Second, for steel or OTHER
        /// material (OTHER is what a Revit Wood family maps to) the "Analysis Alias" parameter is
        /// tried when the settings allow it, and then a database lookup. Last comes the parametric
        /// description. The result can still be null, which sends AddSection to
        /// CreateUnknownSection.
        /// </summary>
        private REXFamilyType GetSectionREXFamilyType(FamilySymbol familySymbol)
        {
            // Element is in database:
            ECategoryType category = _ConverterRVT.GetCertifiedCategoryOfElement(familySymbol);
            if (category == ECategoryType.DATABASE_BASED || category == ECategoryType.PARAMETRIC_BASED)
            {
                return _ConverterRVT.GetFamily(familySymbol, category);
            }

            // Editor
            SMXMaterialType material = GetMaterialTypeOfSection(familySymbol);
            if (material == SMXMaterialType.STEEL || material == SMXMaterialType.OTHER)
            {
                if (RevitExporter.Settings.RespectAnalysisAliasParameter)
                {
                    // Editor with Analysis Alias
                    string analyticalPropertyAlias = REXGeometryRvt.GetParameterStr(familySymbol, "Analysis Alias");
                    if (!string.IsNullOrEmpty(analyticalPropertyAlias))
                    {
                        string nameForAlias = this._ConverterREX.GetNameForAlias(analyticalPropertyAlias, ECategoryType.DATABASE_BASED);
                        if (!string.IsNullOrEmpty(nameForAlias))
                        {
                            // element: beam or column
                            EElementType elType = EElementType.BEAM;

                            REXFamilyType family = this._ConverterREX.GetEmptyFamilyOfAlias(elType, nameForAlias, ECategoryType.DATABASE_BASED);
                            if (family != null)
                            {
                                // The alias family is empty, so its type name and material are
                                // taken from the Revit side. OTHER becomes WOOD here to undo the
                                // Wood-to-OTHER mapping in GetMaterialSMX.
                                family.TypeName = familySymbol.Name;
                                family.Material = material == SMXMaterialType.OTHER ? EMaterial.WOOD : EMaterial.STEEL;
                                return family;
                            }
                        }
                    }
                }

                // Editor by get rectangular bar...
                REXFamilyType family2 = _ConverterRVT.GetFamily(familySymbol, ECategoryType.DATABASE_BASED);
                if (family2 != null)
                {
                    return family2;
                }
            }

            // Nothing: Revit
            return _ConverterRVT.GetFamily(familySymbol, ECategoryType.PARAMETRIC_BASED);
        }

        /// <summary>
        /// Same priority chain as the FamilySymbol overload, but the certification and family
        /// lookups use the placed instance. The alias parameter is read from its symbol.
        /// </summary>
        private REXFamilyType GetSectionREXFamilyType(FamilyInstance familyInstance)
        {
            // Element is in database:
            ECategoryType category = _ConverterRVT.GetCertifiedCategoryOfElement(familyInstance);
            if (category == ECategoryType.DATABASE_BASED || category == ECategoryType.PARAMETRIC_BASED)
            {
                return _ConverterRVT.GetFamily(familyInstance, category);
            }

            // Editor
            SMXMaterialType material = GetMaterialTypeOfSection(familyInstance);
            if (material == SMXMaterialType.STEEL || material == SMXMaterialType.OTHER)
            {
                if (RevitExporter.Settings.RespectAnalysisAliasParameter)
                {
                    // Editor with Analysis Alias
                    string analyticalPropertyAlias = REXGeometryRvt.GetParameterStr(familyInstance.Symbol, "Analysis Alias");
                    if (!string.IsNullOrEmpty(analyticalPropertyAlias))
                    {
                        string nameForAlias = this._ConverterREX.GetNameForAlias(analyticalPropertyAlias, ECategoryType.DATABASE_BASED);
                        if (!string.IsNullOrEmpty(nameForAlias))
                        {
                            // element: beam or column
                            EElementType elType = EElementType.COLUMN;
                            if (familyInstance.Category != null)
                            {
                                switch ((BuiltInCategory)familyInstance.Category.Id.Value)
                                {
                                    case BuiltInCategory.OST_StructuralColumns:
                                        elType = EElementType.COLUMN;
                                        break;
                                    case BuiltInCategory.OST_StructuralFraming:
                                        elType = EElementType.BEAM;
                                        break;
                                    default:
                                        break;
                                }
                            }

                            REXFamilyType family = this._ConverterREX.GetEmptyFamilyOfAlias(elType, nameForAlias, ECategoryType.DATABASE_BASED);
                            if (family != null)
                            {
                                family.TypeName = familyInstance.Symbol.Name;
                                family.Material = material == SMXMaterialType.OTHER ? EMaterial.WOOD : EMaterial.STEEL;
                                return family;
                            }
                        }
                    }
                }

                // Editor by get rectangular bar...
                REXFamilyType family2 = _ConverterRVT.GetFamily(familyInstance, ECategoryType.DATABASE_BASED);
                if (family2 != null)
                {
                    return family2;
                }
            }

            // Nothing: Revit
            return _ConverterRVT.GetFamily(familyInstance, ECategoryType.PARAMETRIC_BASED);
        }

        /// <summary>
        /// Builds an uncertified plain Section that carries just the name and the material type. A
        /// null symbol gives an empty name and UNKNOWN material.
        /// </summary>
        private Schema.Section CreateUnknownSection(FamilySymbol familySymbol)
        {
            string name = "";
            SMXMaterialType material = SMXMaterialType.UNKNOWN;
            if (familySymbol != null)
            {
                name = familySymbol.Name;
                material = GetMaterialTypeOfSection(familySymbol);
            }
            return new Schema.Section() { Certified = false, Name = name, MaterialType = material };
        }

        /// <summary>
        /// Instance variant: the name comes from the instance's symbol, and the material comes from
        /// the instance, which GetMaterialTypeOfSection also resolves through the symbol.
        /// </summary>
        private Schema.Section CreateUnknownSection(FamilyInstance family)
        {
            FamilySymbol sym = GetFamilySymbol(family);
            string name = "";
            SMXMaterialType material = SMXMaterialType.UNKNOWN;
            if (sym != null)
            {
                name = sym.Name;
                material = GetMaterialTypeOfSection(family);
            }
            return new Schema.Section() { Certified = false, Name = name, MaterialType = material };
        }

        /// <summary>
        /// Sends the family to the database or parametric builder according to its category type,
        /// and returns null for any other category type. The cast gives null when the family's
        /// runtime type does not match, and CreateDBSectionSMX then returns null.
        /// </summary>
        private Schema.Section CreateSectionSMX(REXFamilyType family, FamilySymbol familySymbol)
        {
            if (family.CategoryType == ECategoryType.DATABASE_BASED)
            {
                return CreateDBSectionSMX(family as REXFamilyType_DBSection);
            }
            else if (family.CategoryType == ECategoryType.PARAMETRIC_BASED)
            {
                return CreateParamSectionSMX(family as REXFamilyType_ParamSection, familySymbol);
            }
            return null;
        }

        private Schema.Section CreateSectionSMX(REXFamilyType family, FamilyInstance familyInstance)
        {
            if (family.CategoryType == ECategoryType.DATABASE_BASED)
            {
                return CreateDBSectionSMX(family as REXFamilyType_DBSection);
            }
            else if (family.CategoryType == ECategoryType.PARAMETRIC_BASED)
            {
                return CreateParamSectionSMX(family as REXFamilyType_ParamSection, familyInstance);
            }
            return null;
        }
        #endregion

        #region Conversions SMX->REST
        /// <summary>
        /// Finds a database section family for an SMX SectionDB by trying three keys in turn. First
        /// comes ROName with its dimensions in the named database, then the Revit-specific
        /// RONameRevit, then the plain section name. The first hit is renamed to the SMX name so
        /// that the Revit type created from it matches by name later. Null means no key resolved.
        /// </summary>
        private REXFamilyType_DBSection CreateDBSectionCG(Schema.SectionDB smxSection, EElementType elType)
        {
            EMaterial material = GetMaterialCG(smxSection.MaterialType);
            if (!string.IsNullOrEmpty(smxSection.ROName) && !string.IsNullOrEmpty(smxSection.Database))
            {
                REXFamilyType_DBSection fam = this._ConverterREX.GetFamilyDBSection(elType, material, smxSection.ROName, smxSection.RODim1, smxSection.RODim2, smxSection.RODim3, smxSection.Database, this._ConverterREX.GetDatabaseDirectory(ECategoryType.DATABASE_BASED));
                if (fam != null)
                {
                    fam.TypeName = smxSection.Name;
                    return fam;
                }
            }
            if (!string.IsNullOrEmpty(smxSection.RONameRevit))
            {
                REXFamilyType_DBSection fam = this._ConverterREX.GetFamilyDBSection(elType, material, smxSection.RONameRevit);
                if (fam != null)
                {
                    fam.TypeName = smxSection.Name;
                    return fam;
                }
            }
            if (!string.IsNullOrEmpty(smxSection.Name))
            {
                REXFamilyType_DBSection fam = this._ConverterREX.GetFamilyDBSection(elType, material, smxSection.Name);
                if (fam != null)
                {
                    fam.TypeName = smxSection.Name;
                    return fam;
                }
            }
            return null;
        }

        /// <summary>
        /// Copies the database description of the family (database name, row name, three dimension
        /// values and the Revit-side name) into a SectionDB, so CreateDBSectionCG can find the same
        /// row again on import.
        /// </summary>
        private Schema.Section CreateDBSectionSMX(REXFamilyType_DBSection family)
        {
            if (family == null)
            {
                return null;
            }
            return new SectionDB()
            {
                Certified = family.Certified,
                Name = family.TypeName,
                MaterialType = GetMaterialSMX(family.Material),
                Database = family.Parameters.DBName,
                ROName = family.Parameters.Description.NAME,
                RODim1 = family.Parameters.Description.DIM1,
                RODim2 = family.Parameters.Description.DIM2,
                RODim3 = family.Parameters.Description.DIM3,
                RONameRevit = family.Parameters.Description.NAME_REVIT
            };
        }

        /// <summary>
        /// Builds a parametric SMX section. An unknown section shape gives an uncertified
        /// placeholder instead. Tapered families become SectionParamTapered, whose end dimensions
        /// and characteristics are filled next to the start ones. Any other family becomes a
        /// SectionParam with start values only.
        /// </summary>
        private Schema.Section CreateParamSectionSMX(REXFamilyType_ParamSection family, FamilySymbol familySymbol)
        {
            if (family == null || family.Parameters.SectionType == ESectionType.UNKNOWN)
            {
                return CreateUnknownSection(familySymbol);
            }
            if (family.Parameters.Tapered)
            {
                var smxSection = new SectionParamTapered()
                {
                    Certified = family.Certified,
                    Name = family.TypeName,
                    MaterialType = GetMaterialSMX(family.Material),
                    SectionType = GetSectionType(family.Parameters.SectionType)
                };
                Objects.UpdateProperties(smxSection.Dimensions, family.Parameters.Dimensions);
                Objects.UpdateProperties(smxSection.Characteristics, family.Parameters.Characteristics);
                Objects.UpdateProperties(smxSection.DimensionsEnd, family.Parameters.DimensionsEnd);
                Objects.UpdateProperties(smxSection.CharacteristicsEnd, family.Parameters.CharacteristicsEnd);
                return smxSection;
            }
            var ret = new SectionParam()
            {
                Certified = family.Certified,
                Name = family.TypeName,
                MaterialType = GetMaterialSMX(family.Material),
                SectionType = GetSectionType(family.Parameters.SectionType)
            };
            Objects.UpdateProperties(ret.Dimensions, family.Parameters.Dimensions);
            Objects.UpdateProperties(ret.Characteristics, family.Parameters.Characteristics);
            return ret;
        }

        /// <summary>
        /// Instance variant of the parametric builder. It matters only on the unknown path, where
        /// the placeholder's name and material come from the instance's symbol.
        /// </summary>
        private Schema.Section CreateParamSectionSMX(REXFamilyType_ParamSection family, FamilyInstance familyInstance)
        {
            if (family == null || family.Parameters.SectionType == ESectionType.UNKNOWN)
            {
                return CreateUnknownSection(familyInstance);
            }
            if (family.Parameters.Tapered)
            {
                var smxSection = new SectionParamTapered()
                {
                    Certified = family.Certified,
                    Name = family.TypeName,
                    MaterialType = GetMaterialSMX(family.Material),
                    SectionType = GetSectionType(family.Parameters.SectionType)
                };
                Objects.UpdateProperties(smxSection.Dimensions, family.Parameters.Dimensions);
                Objects.UpdateProperties(smxSection.Characteristics, family.Parameters.Characteristics);
                Objects.UpdateProperties(smxSection.DimensionsEnd, family.Parameters.DimensionsEnd);
                Objects.UpdateProperties(smxSection.CharacteristicsEnd, family.Parameters.CharacteristicsEnd);
                return smxSection;
            }
            var ret = new SectionParam()
            {
                Certified = family.Certified,
                Name = family.TypeName,
                MaterialType = GetMaterialSMX(family.Material),
                SectionType = GetSectionType(family.Parameters.SectionType)
            };
            Objects.UpdateProperties(ret.Dimensions, family.Parameters.Dimensions);
            Objects.UpdateProperties(ret.Characteristics, family.Parameters.Characteristics);
            return ret;
        }

        /// <summary>
        /// Reverse of CreateParamSectionSMX. It starts from the converter's parametric template for
        /// the element type and material, then fills the shape, dimensions and characteristics from
        /// the SMX section, including end values and the tapered flag for tapered sections.
        /// CalculataMainAxisAndCharacteristics runs last so that values derived from the dimensions
        /// are computed from the values just copied.
        /// </summary>
        private REXFamilyType_ParamSection CreateParamSectionCG(Schema.SectionParam smxSection, EElementType elType)
        {
            REXFamilyType_ParamSection ret = this._ConverterREX.GetFamilyTemplate(elType, GetMaterialCG(smxSection.MaterialType), ECategoryType.PARAMETRIC_BASED) as REXFamilyType_ParamSection;
            ret.TypeName = smxSection.Name;
            ret.ElementType = elType;
            ret.Parameters.SectionType = GetSectionType(smxSection.SectionType);
            Objects.UpdateProperties(ret.Parameters.Dimensions, smxSection.Dimensions);
            Objects.UpdateProperties(ret.Parameters.Characteristics, smxSection.Characteristics);
            SectionParamTapered taperedParam = smxSection as SectionParamTapered;
            if (taperedParam != null)
            {
                Objects.UpdateProperties(ret.Parameters.DimensionsEnd, taperedParam.DimensionsEnd);
                Objects.UpdateProperties(ret.Parameters.CharacteristicsEnd, taperedParam.CharacteristicsEnd);
                ret.Parameters.Tapered = true;
            }
            ret.Parameters.CalculataMainAxisAndCharacteristics();
            return ret;
        }
        #endregion

        #region Material conversions
        /// <summary>
        /// Exports a Revit material and returns its SMX id, or -1. When the converter produces a
        /// material family, a new SMX material is filled from its database fields and
        /// characteristics and takes over the pre-existing material's id. When it produces none,
        /// the pre-existing SMX material is put back unchanged under its old id. With neither, the
        /// result is -1.
        /// </summary>
        public long AddMaterial(Autodesk.Revit.DB.Material material)
        {
            Schema.Element oldMaterial;
            long existingMat = this.GetExistingElem<Schema.Material>(material, this.RevitAccess.SessionData, RevitExporter.CurrentModelSMX.Data, _InitialMaterialsSMX, out oldMaterial);
            if (existingMat > -1)
            {
                return existingMat;
            }

            Schema.Material smxOldMaterial = oldMaterial as Schema.Material;

            REXFamilyType_Material fam = this._ConverterRVT.GetFamily(material, ECategoryType.MATERIAL_BASED) as REXFamilyType_Material;
            if (fam != null)
            {
                Schema.Material newMat = new Schema.Material();
                newMat.Name = material.Name;
                newMat.ROName = fam.Parameters.NAME;
                newMat.Database = fam.Parameters.DBName;
                newMat.THERM = fam.Parameters.Description.THERM;
                newMat.MaterialType = GetMaterialSMX(fam.Material);
                Objects.UpdateProperties(newMat, fam.Parameters.Characteristics);
                if (smxOldMaterial != null)
                {
                    newMat.Id = smxOldMaterial.Id;
                    newMat.CopyExternalDataFrom(smxOldMaterial, false);
                }
                RevitExporter.CurrentModelSMX.Data.Materials.Add(newMat);
                this.RevitAccess.SessionData.AddMaterial(material.Id.Value, newMat);
                newMat.SetSmxRevitId(material.Id);
                return newMat.Id;
            }
            if (smxOldMaterial != null)
            {
                // This fallback re-adds the old object itself. GetExistingElem has already removed
                // it from the model and from the initial set, so it survives
                // RemoveNotUsedSMXFamilies.
                RevitExporter.CurrentModelSMX.Data.Materials.Add(smxOldMaterial);
                this.RevitAccess.SessionData.AddMaterial(material.Id.Value, smxOldMaterial);
                return smxOldMaterial.Id;
            }
            return -1;
        }

        /// <summary>
        /// Resolves the element's material through GetMaterialOfElement (parameter, type, then
        /// category) and exports it. The result is -1 when no material can be found.
        /// </summary>
        public long AddMaterial(Element elem)
        {
            Autodesk.Revit.DB.Material material = GetMaterialOfElement(elem);
            if (material != null)
            {
                return AddMaterial(material);
            }

            return -1;
        }
        #endregion

        #region Panel converter
        /// <summary>
        /// Returns the layers of the type's compound structure whose function is Structure or
        /// StructuralDeck, in layer order. A null type, a missing compound structure or missing
        /// layers give an empty list, never null.
        /// </summary>
        private List<CompoundStructureLayer> GetStructuralLayers(HostObjAttributes structure)
        {
            List<CompoundStructureLayer> ret = new List<CompoundStructureLayer>();
            if (structure == null)
            {
                return ret;
            }
            CompoundStructure CS = structure.GetCompoundStructure();
            if (CS == null)
            {
                return ret;
            }

            var layers = CS.GetLayers();
            if (layers == null)
            {
                return ret;
            }
            foreach (var layer in layers)
            {
                if (IsStructuralLayer(layer))
                {
                    ret.Add(layer);
                }
            }
            return ret;
        }

        /// <summary>
        /// Adds up the widths of the structural layers. A type with 0.1 and 0.2 structural layers
        /// and a 0.05 finish gives 0.3. With convert2Base the sum is converted from Revit length to
        /// base units. Types without structural layers give 0.
        /// </summary>
        private double GetStructuralThickness(HostObjAttributes structure, bool convert2Base)
        {
            ICollection<CompoundStructureLayer> layers = GetStructuralLayers(structure);
            double total = 0;
            foreach (var item in layers)
            {
                if (IsStructuralLayer(item))
                {
                    total += item.Width;
                }
            }
            if (convert2Base)
            {
                total = RevitAccess.Engine.GetBaseFromRevit(total, 1.0, EUnitType.GENERIC_LENGTH);
            }
            return total;
        }

        /// <summary>
        /// Picks the material of the widest structural layer whose material id resolves to a
        /// Material. The comparison is strict, so on equal widths the earlier layer wins, and
        /// zero-width layers are never picked. When no layer qualifies, the category material is
        /// used, which can be null.
        /// </summary>
        private Autodesk.Revit.DB.Material GetMaterial(HostObjAttributes hostObjAttributes)
        {
            double maxThickness = 0;
            Autodesk.Revit.DB.Material material = null;
            List<CompoundStructureLayer> layers = GetStructuralLayers(hostObjAttributes);
            for (int i = 0; i < layers.Count; i++)
            {
                var item = layers[i];
                if (item.Width > maxThickness)
                {
                    // is material
                    Autodesk.Revit.DB.Material mat = RevitAccess.RevitDocument.GetElement(item.MaterialId) as Autodesk.Revit.DB.Material;
                    if (mat != null)
                    {
                        material = mat;
                        maxThickness = item.Width;
                    }
                }
            }
            if (material == null)
            {
                material = hostObjAttributes.Category.Material;
            }
            return material;
        }

        /// <summary>
        /// Structure and StructuralDeck count as load-bearing. The same test appears inline in
        /// AdjustThickness, so both must change together.
        /// </summary>
        private bool IsStructuralLayer(CompoundStructureLayer layer)
        {
            bool isStructurlaMaterial = layer.Function == MaterialFunctionAssignment.Structure || layer.Function == MaterialFunctionAssignment.StructuralDeck;
            return isStructurlaMaterial;
        }

        /// <summary>
        /// Exports an analytical panel's thickness and material as a panel section and returns its
        /// id. The material is exported first, so it is registered even when the panel section
        /// already exists. The section is keyed by the panel's own id, so each panel gets its own
        /// section.
        /// </summary>
        public long AddPanelSection(AnalyticalPanel analyticalPanel)
        {
            long smxMatId = -1;
            Autodesk.Revit.DB.Material material = RevitAccess.RevitDocument.GetElement(analyticalPanel.MaterialId) as Autodesk.Revit.DB.Material;
            if (material != null)
            {
                smxMatId = AddMaterial(material);
            }
            else
            {
                smxMatId = -1;
            }
            Schema.Element oldPanelSection;
            long existingSec = this.GetExistingElem<PanelSection>(analyticalPanel, this.RevitAccess.SessionData, RevitExporter.CurrentModelSMX.Data, _InitialPanelSectionsSMX, out oldPanelSection);
            if (existingSec > -1)
            {
                return existingSec;
            }

            Schema.PanelSection smxOldPanelSection = oldPanelSection as Schema.PanelSection;
            Schema.PanelSection smxPanelSection = new Schema.PanelSection();
            smxPanelSection.MaterialId = smxMatId;
            smxPanelSection.Thickness = this.RevitAccess.Engine.GetBaseFromRevit(analyticalPanel.Thickness, 1.0, EUnitType.GENERIC_LENGTH);
            // The name joins the base-unit thickness and the SMX material id: 0.2 with material 5
            // gives "th0.2_5" under a culture that uses a point. A missing material shows as "-1".
            smxPanelSection.Name = string.Format("th{0}_{1}", smxPanelSection.Thickness.ToString(), smxMatId.ToString());

            if (smxOldPanelSection != null)
            {
                smxPanelSection.Id = smxOldPanelSection.Id;
                smxPanelSection.CopyExternalDataFrom(smxOldPanelSection, false);
            }
            RevitExporter.CurrentModelSMX.Data.PanelSections.Add(smxPanelSection);
            this.RevitAccess.SessionData.AddPanelSection(analyticalPanel.Id.Value, smxPanelSection);
            smxPanelSection.SetSmxRevitId(analyticalPanel.Id);
            return smxPanelSection.Id;
        }

        /// <summary>
        /// Exports a wall or floor type as a panel section keyed by the type id. The thickness is
        /// the structural layers only, in base units, and the material is that of the widest
        /// structural layer. As with the panel overload, the material is exported before the
        /// existence check.
        /// </summary>
        public long AddPanelSection(HostObjAttributes hostAtts)
        {
            long smxMatId = -1;
            Autodesk.Revit.DB.Material material = this.GetMaterial(hostAtts);
            if (material != null)
            {
                smxMatId = AddMaterial(material);
            }
            else
            {
                smxMatId = -1;
            }
            Schema.Element oldPanelSection;
            long existingSec = this.GetExistingElem<PanelSection>(hostAtts, this.RevitAccess.SessionData, RevitExporter.CurrentModelSMX.Data, _InitialPanelSectionsSMX, out oldPanelSection);
            if (existingSec > -1)
            {
                return existingSec;
            }

            Schema.PanelSection smxOldPanelSection = oldPanelSection as Schema.PanelSection;
            Schema.PanelSection smxPanelSection = new Schema.PanelSection();
            smxPanelSection.MaterialId = smxMatId;
            smxPanelSection.Thickness = GetStructuralThickness(hostAtts, true);
            smxPanelSection.Name = hostAtts.Name;

            if (smxOldPanelSection != null)
            {
                smxPanelSection.Id = smxOldPanelSection.Id;
                smxPanelSection.CopyExternalDataFrom(smxOldPanelSection, false);
            }
            RevitExporter.CurrentModelSMX.Data.PanelSections.Add(smxPanelSection);
            this.RevitAccess.SessionData.AddPanelSection(hostAtts.Id.Value, smxPanelSection);
            smxPanelSection.SetSmxRevitId(hostAtts.Id);
            return smxPanelSection.Id;
        }
        #endregion

        #region Common methods
        /// <summary>
        /// Decides whether an SMX element of type T must be rebuilt for this Revit element. If the
        /// element is unmapped, it returns -1 with a null out value. If it is mapped to an element
        /// created earlier in this run, it returns that SMX id. If it is mapped to an element
        /// present before the run, it removes that element from the model collection, the initial
        /// set and the session map, returns it through the out value, and returns -1 so the caller
        /// rebuilds it under the same id.
        /// </summary>
        private long GetExistingElem<T>(Element revitElem, SessionData sessionData, SMXModel smx, HashSet<long> initialCollection, out Schema.Element element)
        {
            element = null;
            var map1To1 = sessionData.GetMap1to1(typeof(T));
            if (map1To1.ByNativeId.ContainsKey(revitElem.Id.Value))
            {
                var idMapElem = map1To1.ByNativeId[revitElem.Id.Value];
                if (initialCollection.Contains(idMapElem.SmxId))
                {
                    // The session's id dictionary and collection are cast to the concrete generic
                    // types for T. This works only when T is the exact SMX element type the
                    // session stores for that category.
                    T old = ((sessionData.GetDictById(typeof(T), smx) as Dictionary<long, T>)[idMapElem.SmxId]);
                    (sessionData.GetCollection(typeof(T), smx) as System.Collections.ObjectModel.ObservableCollection<T>).Remove(old);
                    initialCollection.Remove(idMapElem.SmxId);
                    map1To1.RemovElementOfSMXId(idMapElem.SmxId);
                    element = old as Schema.Element;
                    return -1;
                }
                else
                {
                    return idMapElem.SmxId;
                }
            }
            return -1;
        }

        /// <summary>
        /// Records the Revit element as the import target for the SMX id and stores the Revit id on
        /// the SMX element, so a later import can find it through GetSmxRevitId. A second mapping
        /// for the same SMX id is ignored in the cache.
        /// </summary>
        private void AddElement2CurrentModel<T>(Element revitElem, Schema.Element smxElem, string category)
        {
            this.AddMappedImportedElement(smxElem.Id, revitElem, category);
            smxElem.SetSmxRevitId(revitElem.Id);
        }
        #endregion

        #region Conversion SMX to REVIT (Materials)
        private void AddMaterial2CurrentModel(Autodesk.Revit.DB.Material material, Schema.Material newMaterial)
        {
            this.AddElement2CurrentModel<Schema.Material>(material, newMaterial, CategoryMaterials);
        }

        /// <summary>
        /// Finds or creates the Revit material for an SMX material. The order is: the import cache;
        /// the material whose id was stored on the SMX element, if it is still in the snapshot; a
        /// case-insensitive name match; and finally a new material built by the converter. Each hit
        /// is cached. Only newly created materials get the extensible storage label that
        /// SafeUpdateMaterial checks later.
        /// </summary>
        public Autodesk.Revit.DB.Material AddMaterial(Schema.Material material)
        {
            Element revitElem = GetMappedImportedElement(material.Id, CategoryMaterials);
            if (revitElem != null && revitElem is Autodesk.Revit.DB.Material)
            {
                return revitElem as Autodesk.Revit.DB.Material;
            }

            long? revitId = material.GetSmxRevitId();
            if (revitId != null)
            {
                Autodesk.Revit.DB.Material elem = GetFamily(CategoryMaterials, revitId.Value) as Autodesk.Revit.DB.Material;
                if (elem != null)
                {
                    AddMaterial2CurrentModel(elem, material);
                    return elem;
                }
            }

            // The name match is tried only when no stored id resolves, so a renamed Revit material
            // that still has its original id is kept.
            Autodesk.Revit.DB.Material elem2 = GetFamily(CategoryMaterials, material.Name) as Autodesk.Revit.DB.Material;
            if (elem2 != null)
            {
                AddMaterial2CurrentModel(elem2, material);
                return elem2;
            }

            // Create material (definitive)
            REXFamilyType_Material fam = new REXFamilyType_Material();
            fam.TypeName = material.Name;
            fam.Parameters.NAME = material.ROName;
            fam.Parameters.DBName = material.Database;
            fam.Parameters.Description.THERM = material.THERM;
            fam.Material = GetMaterialCG(material.MaterialType);
            Objects.UpdateProperties(fam.Parameters.Characteristics, material);

            // The characteristic copy above does not reach the thermal value held in the
            // description, so it is set there as well when the description is a material database
            // description.
            REXMaterialDBDescription desc = fam.Description as REXMaterialDBDescription;
            if (desc != null)
            {
                REXMaterialProperties prop = desc.Description;
                if (prop != null)
                {
                    prop.THERM = material.THERM;
                }
            }

            Autodesk.Revit.DB.Material materialRevit = this._ConverterRVT.GetElement(fam) as Autodesk.Revit.DB.Material;
            if (materialRevit != null)
            {
                AddMaterial2CurrentModel(materialRevit, material);
                this.RevitAccess.ProjectInfo.SetRevitLabelsExtensibleStorageParameter(materialRevit.Id);
            }
            return materialRevit;
        }

        /// <summary>
        /// Update the material in Revit DB at an element, but only if its stored checksum still matches
        /// </summary>
        /// <param name="material"></param>
        public void SafeUpdateMaterial(Schema.Material material)
        {
            Element revitElem = GetMappedImportedElement(material.Id, CategoryMaterials);
            if (revitElem != null && revitElem is Autodesk.Revit.DB.Material)
            {
                Autodesk.Revit.DB.Material rvtMaterial = revitElem as Autodesk.Revit.DB.Material;
                string checksum = this.RevitAccess.ProjectInfo.GetRevitLabelsExtensibleStorageParameter(rvtMaterial.Id);
                if (checksum != null && this.RevitAccess.ProjectInfo.GetCheksum(rvtMaterial.Id) == checksum)
                {
                    // Create material (definitive)
                    REXFamilyType_Material fam = new REXFamilyType_Material();
                    fam.TypeName = material.Name;
                    fam.Parameters.NAME = material.ROName;
                    fam.Parameters.DBName = material.Database;
                    fam.Parameters.Description.THERM = material.THERM;
                    fam.Material = GetMaterialCG(material.MaterialType);
                    Objects.UpdateProperties(fam.Parameters.Characteristics, material);

                    Autodesk.Revit.DB.Material ddbmaterial = this.RevitAccess.RevitDocument.GetElement(rvtMaterial.Id) as Autodesk.Revit.DB.Material;
                    if (ddbmaterial != null)
                    {
                        // The structural asset element receives the characteristics. The family
                        // description is recalculated first so that the converter works from
                        // values consistent with the new characteristics.
                        Autodesk.Revit.DB.Element s = this.RevitAccess.RevitDocument.GetElement(ddbmaterial.StructuralAssetId);
                        fam.Description = this._ConverterRVT.Recalculate(fam.Description, false, ECategoryType.MATERIAL_BASED, true);
                        this._ConverterRVT.ApplyCharacteristic2PropertySet(fam.Parameters.Characteristics, s, fam.Material);
                        this.RevitAccess.ProjectInfo.SetRevitLabelsExtensibleStorageParameter(ddbmaterial.Id);
                    }
                }
            }
        }
        #endregion

        #region Conversion SMX to REVIT (Sections)
        private void AddSection2CurrentModel(FamilySymbol famSymbol, Schema.Section newSection, string category)
        {
            this.AddElement2CurrentModel<Schema.Section>(famSymbol, newSection, category);
        }

        /// <summary>
        /// Finds or creates the Revit symbol for an SMX section. Beam and Brace map to the Beams
        /// category and framing; any other type maps to Columns. Lookups follow the material order:
        /// the import cache, the stored Revit id, a case-insensitive name in the snapshot, then,
        /// for database sections only, a scan of all document symbols. Creation through the
        /// converter comes last, and null means nothing matched or was created.
        /// </summary>
        public FamilySymbol AddSection(Schema.Section section, BarStructuralType structType)
        {
            string category;
            EElementType elType;
            if (structType == BarStructuralType.Beam || structType == BarStructuralType.Brace)
            {
                category = CategoryBeams;
                elType = EElementType.BEAM;
            }
            else
            {
                category = CategoryColumns;
                elType = EElementType.COLUMN;
            }

            Element revitElem = GetMappedImportedElement(section.Id, category);
            if (revitElem != null && revitElem is FamilySymbol)
            {
                return revitElem as FamilySymbol;
            }

            long? revitId = section.GetSmxRevitId();
            if (revitId != null)
            {
                FamilySymbol elem = GetFamily(category, revitId.Value) as FamilySymbol;
                if (elem != null)
                {
                    AddSection2CurrentModel(elem, section, category);
                    return elem;
                }
            }

            FamilySymbol elem2 = GetFamily(category, section.Name) as FamilySymbol;
            if (elem2 != null)
            {
                AddSection2CurrentModel(elem2, section, category);
                return elem2;
            }

            if (section is SectionDB)
            {
                // Only Beam/Brace and Column add an allowed category. Any other structural type
                // leaves the set empty, so the scans find nothing and creation decides.
                HashSet<BuiltInCategory> allowedBic = new HashSet<BuiltInCategory>();
                if (structType == BarStructuralType.Beam || structType == BarStructuralType.Brace)
                {
                    allowedBic.Add(BuiltInCategory.OST_StructuralFraming);
                }
                else if (structType == BarStructuralType.Column)
                {
                    allowedBic.Add(BuiltInCategory.OST_StructuralColumns);
                }

                IEnumerable<FamilySymbol> filteredSymbols = this.GetAllElementsOfType<FamilySymbol>().Where(e => allowedBic.Contains((BuiltInCategory)e.Category.Id.Value));

                //iterate twice to avoid bifurcated rule
                foreach (FamilySymbol fs in filteredSymbols)
                {
                    if (string.Compare(section.Name, fs.Name, true) == 0 && section.MaterialType == GetMaterialSMX(fs.Family.StructuralMaterialType))
                    {
                        return fs; //correct match for name (Revit does not have material properties in shapes)
                    }
                }
                foreach (FamilySymbol fs in filteredSymbols)
                {
                    // GetNameForAlias for the section name does not depend on the loop variable,
                    // yet it runs again for every symbol. An empty section alias rules out every
                    // match.
                    string secAlias = this._ConverterREX.GetNameForAlias(section.Name, ECategoryType.DATABASE_BASED);
                    string famAlias = this._ConverterREX.GetNameForAlias(fs.Name, ECategoryType.DATABASE_BASED);
                    if (!string.IsNullOrEmpty(secAlias) && string.Compare(secAlias, famAlias, true) == 0 && section.MaterialType == GetMaterialSMX(fs.Family.StructuralMaterialType))
                    {
                        return fs; //correct match for alias (Revit does not have material properties in shapes)
                    }
                }
            }

            if (section is SectionDB)
            {
                REXFamilyType_DBSection fam = CreateDBSectionCG(section as SectionDB, elType);
                if (fam != null)
                {
                    FamilySymbol elem = this._ConverterRVT.GetElement(fam, ECategoryType.DATABASE_BASED) as FamilySymbol;
                    if (elem != null)
                    {
                        AddSection2CurrentModel(elem, section, category);
                        return elem;
                    }
                }
            }
            else if (section is SectionParam)
            {
                REXFamilyType_ParamSection fam = CreateParamSectionCG(section as SectionParam, elType);
                if (fam != null)
                {
                    FamilySymbol elem = this._ConverterRVT.GetElement(fam, ECategoryType.PARAMETRIC_BASED) as FamilySymbol;
                    if (elem != null)
                    {
                        AddSection2CurrentModel(elem, section, category);
                        return elem;
                    }
                }
            }
            return null;
        }
        #endregion

        #region Conversion SMX to REVIT (Panel Sections)
        /// <summary>
        /// Finds or creates the Revit floor or wall type for an SMX panel section. After the cache
        /// and the stored id, a type with the same name is accepted only if the SMX material
        /// resolved to a Revit material with the same name as that type's material. Otherwise a new
        /// type is made by copying the pattern passed in or, with no pattern, the best existing
        /// type of the category.
        /// </summary>
        public object AddPanelSection(PanelSection panelSection, PanelStructuralType panelType, HostObjAttributes patternPanelSection, Autodesk.SMX.Core.Model smxInput)
        {
            string category = panelType == PanelStructuralType.Floor ? CategoryFloors : CategoryWalls;

            Element revitPanelSection = GetMappedImportedElement(panelSection.Id, category);
            if (revitPanelSection != null)
            {
                return revitPanelSection;
            }

            long? revitId = panelSection.GetSmxRevitId();
            if (revitId != null)
            {
                Element panelSectionRvt = GetFamily(category, revitId.Value);
                if (panelSectionRvt != null)
                {
                    AddElement2CurrentModel<Schema.PanelSection>(panelSectionRvt, panelSection, category);
                    return panelSectionRvt;
                }
            }

            Element panelSectionRvt2 = GetFamily(category, panelSection.Name);
            double thicknessRevit = RevitAccess.Engine.GetRevitFromBase(panelSection.Thickness, EUnitType.LENGTH);
            Autodesk.Revit.DB.Material sMatRevit = null;
            // The material is resolved, and may be created in Revit, before the name check because
            // both the check and the new type need it. A material id missing from the input model
            // leaves it null, which also rejects the name match.
            if (smxInput.Data.MaterialsById.ContainsKey(panelSection.MaterialId))
            {
                Schema.Material sMat = smxInput.Data.MaterialsById[panelSection.MaterialId];
                sMatRevit = RevitAccess.Families.AddMaterial(sMat);
            }
            if (panelSectionRvt2 != null && sMatRevit != null && sMatRevit.Name == this.RevitAccess.Families.GetMaterialOfElement(panelSectionRvt2)?.Name)
            {
                this.AddElement2CurrentModel<Schema.PanelSection>(panelSectionRvt2, panelSection, category);
                return panelSectionRvt2;
            }

            if (patternPanelSection != null)
            {
                var panel = CreateModifiedPanelSection(panelSection.Name, thicknessRevit, patternPanelSection, sMatRevit);
                if (panel != null)
                {
                    this.AddElement2CurrentModel<Schema.PanelSection>(panel, panelSection, category);
                    // When Duplicate failed, CreateModifiedPanelSection returns the pattern itself
                    // with its thickness changed. It is already in the snapshot, so only a real
                    // copy is added.
                    if (panel.Id != patternPanelSection.Id)
                    {
                        this.GetFamilies(category).Add(panel.Id.Value, panel);
                    }
                }
                return panel;
            }

            HostObjAttributes newSection = CreateNewPanelSection(panelSection.Name, thicknessRevit, category, sMatRevit);
            if (newSection != null)
            {
                this.AddElement2CurrentModel<Schema.PanelSection>(newSection, panelSection, category);
                if (!this.GetFamilies(category).ContainsValue(newSection))
                {
                    this.GetFamilies(category).Add(newSection.Id.Value, newSection);
                }
                return newSection;
            }

            return null;
        }
        #endregion

        #region Panel creation and modification methods
        /// <summary>
        /// Duplicates the pattern under the new name and scales its structural layers to the
        /// requested thickness in Revit units. If Duplicate throws, the pattern type itself is
        /// adjusted and returned, which changes the pattern in the document. A null pattern gives
        /// null.
        /// </summary>
        public HostObjAttributes CreateModifiedPanelSection(string panelSectionName, double panelSectionThickness, HostObjAttributes panelSectionPattern, Autodesk.Revit.DB.Material material)
        {
            if (panelSectionPattern != null)
            {
                HostObjAttributes panelType = null;
                try
                {
                    panelType = panelSectionPattern.Duplicate(panelSectionName) as HostObjAttributes;
                }
                catch
                {
                    panelType = panelSectionPattern;
                }

                AdjustThickness(panelType, panelSectionThickness, material);
                return panelType;
            }

            return null;
        }

        /// <summary>
        /// Scales every structural layer by the same factor so that their sum equals the desired
        /// thickness. Structural layers of 0.1 and 0.2 with a target of 0.45 give a factor of 1.5,
        /// and the layers become 0.15 and 0.3. Other layers stay as they are. The optional material
        /// goes on each structural layer. A type without structural thickness is left untouched,
        /// which also avoids dividing by zero.
        /// </summary>
        public void AdjustThickness(HostObjAttributes hostAttributes, double desiredThickness, Autodesk.Revit.DB.Material material)
        {
            CompoundStructure CS = hostAttributes.GetCompoundStructure();
            if (CS != null && CS.GetLayers() != null)
            {
                double structThickness = GetStructuralThickness(hostAttributes, false);
                if (structThickness > 0)
                {
                    double factor = desiredThickness / structThickness;

                    int layerIndex = 0;
                    CompoundStructureLayer layer = null;
                    int n = CS.LayerCount;
                    var array = CS.GetLayers();
                    for (layerIndex = 0; layerIndex < n; layerIndex++)
                    {
                        layer = array[layerIndex];
                        if (layer != null)
                        {
                            bool isStructuralMaterial =
                                layer.Function == MaterialFunctionAssignment.Structure
                                || layer.Function == MaterialFunctionAssignment.StructuralDeck;
                            if (isStructuralMaterial)
                            {
                                CS.SetLayerWidth(layerIndex, layer.Width * factor);
                                if (material != null)
                                {
                                    CS.SetMaterialId(layerIndex, material.Id);
                                }
                            }
                        }
                    }
                    // The layer edits apply to the CompoundStructure object obtained above, and
                    // they reach the type only when it is set back here.
                    hostAttributes.SetCompoundStructure(CS);
                }
            }
        }

        /// <summary>
        /// Like CreateModifiedPanelSection, but the pattern is chosen from the category. If either
        /// the duplicate or the thickness adjustment throws, the untouched pattern is returned
        /// instead. Null means the category has no types in the snapshot.
        /// </summary>
        public HostObjAttributes CreateNewPanelSection(string name, double thickness, string category, Autodesk.Revit.DB.Material material)
        {
            HostObjAttributes newSection = GetPatternPanelSection(category);
            if (newSection == null)
            {
                return null;
            }

            HostObjAttributes panelType = null;
            try
            {
                panelType = newSection.Duplicate(name) as HostObjAttributes;
                AdjustThickness(panelType, thickness, material);
            }
            catch
            {
                panelType = newSection;
            }

            return panelType;
        }

        /// <summary>
        /// Any category other than Floors is treated as walls.
        /// </summary>
        private HostObjAttributes GetPatternPanelSection(string category)
        {
            if (category == CategoryFloors)
            {
                return GetPatternFloor();
            }
            else
            {
                return GetPatternWall();
            }
        }

        /// <summary>
        /// Returns the best floor candidate, or the first floor type in the snapshot when no
        /// candidate has a structural layer. The result is null only when the snapshot has no
        /// floors.
        /// </summary>
        private HostObjAttributes GetPatternFloor()
        {
            Dictionary<long, Element> allFloors = this.GetFamilies(CategoryFloors);
            if (allFloors.Count == 0)
            {
                return null;
            }

            FloorType best = FindBestPanelSectionCandidate(allFloors.Values.ToList()) as FloorType;
            if (best != null)
            {
                return best;
            }

            if (allFloors.Count > 0)
            {
                return allFloors.Values.First() as HostObjAttributes;
            }
            
            return null;
        }

        private HostObjAttributes GetPatternWall()
        {
            Dictionary<long, Element> allWalls = this.GetFamilies(CategoryWalls);
            if (allWalls.Count == 0)
            {
                return null;
            }

            WallType best = FindBestPanelSectionCandidate(allWalls.Values.ToList()) as WallType;
            if (best != null)
            {
                return best;
            }

            return allWalls.Values.First() as HostObjAttributes;
        }

        /// <summary>
        /// Ranks wall and floor types for use as a pattern. Foundation slabs and non-basic walls
        /// are skipped. The first type whose only structural layer is not a deck wins at once.
        /// Otherwise the last type with exactly one Structure layer among its structural layers is
        /// used, then the last type with any structural layer. Example: a deck-plus-structure type
        /// followed by a single-structure type returns the second.
        /// </summary>
        private HostObjAttributes FindBestPanelSectionCandidate(List<Element> elems)
        {
            HostObjAttributes best = null;
            HostObjAttributes second = null;
            HostObjAttributes last = null;
            foreach (var item in elems)
            {
                if (item is FloorType)
                {
                    FloorType floorType = item as FloorType;
                    if (!floorType.IsFoundationSlab)
                    {
                        List<CompoundStructureLayer> layers = GetStructuralLayers(floorType);
                        if (layers.Count >= 1)
                        {
                            last = floorType;
                            // A single StructuralDeck layer fails this test and also fails the
                            // Structure count below, so such a type can only become the
                            // last-resort choice.
                            if (layers.Count == 1 && layers[0].Function != MaterialFunctionAssignment.StructuralDeck)
                            {
                                best = floorType;
                                break;
                            }
                            else if (layers.Where(f => f.Function == MaterialFunctionAssignment.Structure).Count() == 1)
                            { //Structure
                                second = floorType;
                            }
                        }
                    }
                }
                else if (item is WallType)
                {
                    WallType wallType = item as WallType;
                    if (wallType.Kind == WallKind.Basic)
                    {
                        List<CompoundStructureLayer> layers = GetStructuralLayers(wallType);
                        if (layers.Count >= 1)
                        {
                            last = wallType;
                            if (layers.Count == 1 && layers[0].Function != MaterialFunctionAssignment.StructuralDeck)
                            {
                                best = wallType;
                                break;
                            }
                            else if (layers.Where(f => f.Function == MaterialFunctionAssignment.Structure).Count() == 1)
                            { // Structure
                                second = wallType;
                            }
                        }
                    }
                }
            }
            if (best == null)
            {
                return second == null ? last : second;
            }
            return best;
        }
        #endregion

        #region Family management
        /// <summary>
        /// Snapshots the SMX ids in the model before export. The Add* methods then remove from
        /// these sets each id they rebuild, and RemoveNotUsedSMXFamilies uses what is left.
        /// </summary>
        public void SetInitialSMXFamilies()
        {
            _InitialSectionsSMX = new HashSet<long>(RevitExporter.CurrentModelSMX.Data.Sections.Select(b => b.Id));
            _InitialMaterialsSMX = new HashSet<long>(RevitExporter.CurrentModelSMX.Data.Materials.Select(b => b.Id));
            _InitialPanelSectionsSMX = new HashSet<long>(RevitExporter.CurrentModelSMX.Data.PanelSections.Select(b => b.Id));
        }
        /// <summary>
        /// Removes from the model the elements that existed before export and that no Add* call
        /// matched to a Revit element. It assumes SetInitialSMXFamilies ran first; otherwise the
        /// sets still hold only what the constructor set up.
        /// </summary>
        public void RemoveNotUsedSMXFamilies()
        {
            RevitExporter.CurrentModelSMX.Data.RemoveSections(_InitialSectionsSMX);
            RevitExporter.CurrentModelSMX.Data.RemoveMaterials(_InitialMaterialsSMX);
            RevitExporter.CurrentModelSMX.Data.RemovePanelSections(_InitialPanelSectionsSMX);
        }
        #endregion

        #region Revit families
        /// <summary>
        /// Returns the live snapshot dictionary, so callers that add to it change later lookups. An
        /// unknown category gives null.
        /// </summary>
        private Dictionary<long, Element> GetFamilies(string category)
        {
            if (_FamiliesInProject.ContainsKey(category))
            {
                return _FamiliesInProject[category];
            }
            return null;
        }

        /// <summary>
        /// Never returns null: a missing category gets an empty dictionary, which is stored so that
        /// later additions are kept.
        /// </summary>
        private Dictionary<long, Element> GetMappedImported(string category)
        {
            if (_MappedImportedElements.ContainsKey(category))
            {
                return _MappedImportedElements[category];
            }

            Dictionary<long, Element> ret = new Dictionary<long, Element>();
            _MappedImportedElements.Add(category, ret);
            return ret;
        }

        private Element GetMappedImportedElement(long smxId, string category)
        {
            Dictionary<long, Element> elems = GetMappedImported(category);
            if (elems.ContainsKey(smxId))
            {
                return elems[smxId];
            }

            return null;
        }

        private void AddMappedImportedElement(long smxId, Element rvtElem, string category)
        {
            Dictionary<long, Element> elems = GetMappedImported(category);
            if (!elems.ContainsKey(smxId))
            {
                elems.Add(smxId, rvtElem);
            }
        }

        /// <summary>
        /// Returns the first element in the category whose name matches case-insensitively.
        /// Dictionary order decides between duplicates that differ only in case.
        /// </summary>
        public Element GetFamily(string category, string element)
        {
            Dictionary<long, Element> elements = GetFamilies(category);
            if (elements != null)
            {
                foreach (var item in elements.Values)
                {
                    if (string.Compare(item.Name, element, true) == 0)
                    {
                        return item;
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Looks up by Revit ElementId.Value, the key used when the snapshot was built. Ids of
        /// elements that were not in the snapshot give null.
        /// </summary>
        public Element GetFamily(string category, long revitId)
        {
            Dictionary<long, Element> elements = GetFamilies(category);
            if (elements != null)
            {
                if (elements.ContainsKey(revitId))
                {
                    return elements[revitId];
                }
            }
            return null;
        }
        #endregion

        #region Revit materials
        /// <summary>
        /// Assigns the material to the element's first material-typed parameter. Nothing happens
        /// when the element has none.
        /// </summary>
        public void SetMaterialParameter(Autodesk.Revit.DB.Material material, Element elem)
        {
            Parameter rvtParam = GetMaterialParameter(elem);
            if (rvtParam != null)
            {
                rvtParam.Set(material.Id);
            }
        }

        /// <summary>
        /// Problems with the material when dealing with modelines because Revit only allows to set the Bar Material for a FamilyInstance
        /// </summary>
        /// <param name="elem"></param>
        /// <returns></returns>
        private Autodesk.Revit.DB.Material GetMaterialOfElement(Element elem)
        {
            // Resolution order: the first material parameter on the element, the element itself if
            // it is a Material, the same search on the element's type, and finally the category
            // material. The result can still be null.
            Autodesk.Revit.DB.Material material = null;
            Parameter rvtParam = GetMaterialParameter(elem);
            if (rvtParam != null)
            {
                ElementId iMat = rvtParam.AsElementId();
                material = this.RevitAccess.RevitDocument.GetElement(iMat) as Autodesk.Revit.DB.Material;
                if (material != null)
                {
                    return material;
                }
            }

            material = elem as Autodesk.Revit.DB.Material;
            if (material != null)
            {
                return material;
            }

            ElementId iType = elem.GetTypeId();
            if (iType != null && iType != ElementId.InvalidElementId)
            {
                Element type = this.RevitAccess.RevitDocument.GetElement(iType);
                if (type != null)
                {
                    // Recursion runs on the type element. It ends there unless that type itself
                    // reports a valid type id.
                    Autodesk.Revit.DB.Material materialByType = GetMaterialOfElement(type);
                    if (materialByType != null)
                    {
                        return materialByType;
                    }
                }
            }
            if (elem.Category != null)
            {
                material = elem.Category.Material;
            }
            return material;
        }

        /// <summary>
        /// Takes the first parameter whose data type is a material reference, in the order the
        /// element lists its parameters. Elements with several material parameters therefore use
        /// only that one.
        /// </summary>
        private Parameter GetMaterialParameter(Element elem)
        {
            foreach (Parameter p in elem.Parameters)
            {
                if (p.Definition.GetDataType() == SpecTypeId.Reference.Material)
                {
                    return p;
                }
            }

            return null;
        }

        /// <summary>
        /// Reads the parametric description of the instance. The result is null when the converter
        /// returns a family of another kind.
        /// </summary>
        internal REXFamilyType_ParamSection GetParamSection(FamilyInstance familyInstance)
        {
            return _ConverterRVT.GetFamily(familyInstance, ECategoryType.PARAMETRIC_BASED) as REXFamilyType_ParamSection;
        }

        #endregion

        #region Code translator
        private SectionType GetSectionType(ESectionType sectionType)
        {
            // The two GetSectionType overloads convert between the library's section shape enum
            // and the SMX enum in opposite directions through Objects.GetEnumType.
            return (SectionType)Objects.GetEnumType(sectionType, typeof(ESectionType), typeof(SectionType));
        }

        private ESectionType GetSectionType(SectionType sectionType)
        {
            return (ESectionType)Objects.GetEnumType(sectionType, typeof(SectionType), typeof(ESectionType));
        }

        /// <summary>
        /// An instance gives its symbol, a symbol gives itself, and any other element gives null.
        /// </summary>
        private FamilySymbol GetFamilySymbol(Element elem)
        {
            FamilySymbol symbol = elem as FamilySymbol;
            FamilyInstance instance = elem as FamilyInstance;
            if (instance != null)
            {
                symbol = instance.Symbol;
            }
            return symbol;
        }

        /// <summary>
        /// Reads the structural material type from the symbol's family and maps it to SMX through
        /// GetMaterialCG and GetMaterialSMX. A family without the parameter gives UNKNOWN directly.
        /// A non-symbol element maps Undefined, which also ends as UNKNOWN.
        /// </summary>
        private SMXMaterialType GetMaterialTypeOfSection(Element elem)
        {
            FamilySymbol symbol = GetFamilySymbol(elem);

            Autodesk.Revit.DB.Structure.StructuralMaterialType material = Autodesk.Revit.DB.Structure.StructuralMaterialType.Undefined;
            if (symbol != null)
            {
                Parameter p = symbol.Family.get_Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_TYPE);
                if (p != null)
                {
                    material = (Autodesk.Revit.DB.Structure.StructuralMaterialType)p.AsInteger();
                }
                else
                {
                    return SMXMaterialType.UNKNOWN;
                }
            }

            return GetMaterialSMX(material);
        }

        private SMXMaterialType GetMaterialSMX(StructuralMaterialType matRvt)
        {
            EMaterial matCg = GetMaterialCG(matRvt);
            return GetMaterialSMX(matCg);
        }

        /// <summary>
        /// WOOD maps to OTHER, and GetMaterialCG(SMXMaterialType) maps OTHER back to WOOD, so wood
        /// survives a round trip. Any value not listed gives UNKNOWN.
        /// </summary>
        private SMXMaterialType GetMaterialSMX(EMaterial mat)
        {
            switch (mat)
            {
                case EMaterial.ALUMINIUM:
                    return SMXMaterialType.ALUMINIUM;
                case EMaterial.CONCRETE:
                    return SMXMaterialType.CONCRETE;
                case EMaterial.STEEL:
                    return SMXMaterialType.STEEL;
                case EMaterial.WOOD:
                    return SMXMaterialType.OTHER;
            }
            return SMXMaterialType.UNKNOWN;
        }

        /// <summary>
        /// Concrete and precast concrete both become CONCRETE, so the precast distinction is lost.
        /// Revit's Other becomes ALUMINIUM. Undefined and any unlisted value give UNKNOWN.
        /// </summary>
        private EMaterial GetMaterialCG(StructuralMaterialType matRvt)
        {
            switch (matRvt)
            {
                case StructuralMaterialType.Concrete:
                case StructuralMaterialType.PrecastConcrete:
                    return EMaterial.CONCRETE;
                case StructuralMaterialType.Steel:
                    return EMaterial.STEEL;
                case StructuralMaterialType.Wood:
                    return EMaterial.WOOD;
                case StructuralMaterialType.Other:
                    return EMaterial.ALUMINIUM;
            }
            return EMaterial.UNKNOWN;
        }

        private EMaterial GetMaterialCG(SMXMaterialType mat)
        {
            switch (mat)
            {
                case SMXMaterialType.CONCRETE:
                    return EMaterial.CONCRETE;
                case SMXMaterialType.STEEL:
                    return EMaterial.STEEL;
                case SMXMaterialType.OTHER:
                    return EMaterial.WOOD;
                case SMXMaterialType.ALUMINIUM:
                    return EMaterial.ALUMINIUM;
            }
            return EMaterial.UNKNOWN;
        }

        /// <summary>
        /// Reverse of GetMaterialCG(StructuralMaterialType): ALUMINIUM goes back to Other and
        /// CONCRETE to plain Concrete. UNKNOWN becomes Undefined.
        /// </summary>
        private StructuralMaterialType GetMaterialRVT(EMaterial mat)
        {
            switch (mat)
            {
                case EMaterial.ALUMINIUM:
                    return StructuralMaterialType.Other;
                case EMaterial.CONCRETE:
                    return StructuralMaterialType.Concrete;
                case EMaterial.STEEL:
                    return StructuralMaterialType.Steel;
                case EMaterial.WOOD:
                    return StructuralMaterialType.Wood;
            }
            return StructuralMaterialType.Undefined;
        }
        #endregion

        #region Families
        public List<FamilySymbol> FamilySymbolsForColumns
        {
            get
            {
                // Filters by the family category's display name rather than a built-in category
                // id. The list is rebuilt from the whole document on every access.
                return FamilySymbols.Where(f => f.Family.FamilyCategory.Name == "Structural Columns").ToList();
            }
        }

        public List<FamilySymbol> FamilySymbolsForBeams
        {
            get
            {
                return FamilySymbols.Where(f => f.Family.FamilyCategory.Name == "Structural Framing").ToList();
            }
        }

        protected List<FamilySymbol> FamilySymbols
        {
            get
            {
                // Resolves every symbol id of every family in the document and skips ids that do
                // not resolve to a FamilySymbol. Nothing is cached, so each read walks the
                // document again.
                List<FamilySymbol> symbols = new List<FamilySymbol>();
                foreach (Family family in Families)
                {
                    foreach (ElementId symbolId in family.GetFamilySymbolIds())
                    {
                        FamilySymbol symbol = this.RevitAccess.RevitDocument.GetElement(symbolId) as FamilySymbol;
                        if (symbol != null)
                        {
                            symbols.Add(symbol);
                        }
                    }
                }
                return symbols;
            }
        }

        protected List<Family> Families
        {
            get
            {
                // Each access collects the families from the document again through the base class
                // helper.
                return this.GetAllElementsOfType<Family>();
            }
        }
        #endregion
    }
    #endregion
}
