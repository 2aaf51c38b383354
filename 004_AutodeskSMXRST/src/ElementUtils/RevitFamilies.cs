/*
 * Links Revit family types, wall and floor types and materials with the sections, panel sections
 * and materials of an SMX model, in both directions. On export, AddSection, AddMaterial and
 * AddPanelSection turn a Revit element into an SMX entry. Each one either reuses the entry already
 * made for that element in this session, or rebuilds an entry that existed before the export under
 * its old Id. SetInitialSMXFamilies must record those earlier ids first, and
 * RemoveNotUsedSMXFamilies afterwards drops the ones that no Revit element rebuilt. On import, the
 * overloads that take SMX objects find a Revit element by the in-memory import map, then by the
 * Revit id stored on the SMX object, then by a case-insensitive name match among the types
 * collected at construction, and only after that build a new element through the converters. Two
 * category-keyed dictionaries are shared by all these paths: the project types gathered in the
 * constructor and the map from SMX id to Revit element filled during import.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Structure;
using Autodesk.Revit.UI;
using System.Windows.Media.Media3D;
using Autodesk.REX.Framework;
using Autodesk.SMX.RST.Geometry;
using Autodesk.SMX.Core;
using Autodesk.SMX.Core.Schema;
using Autodesk.SMX.RST.Utils;

using REX.ContentGenerator;
using REX.ContentGenerator.Families;
using REX.Common;
using REX.Common.Revit.Geometry;
using REX.Common.Geometry;
using REX.ContentGenerator.Converters;

using Element = Autodesk.Revit.DB.Element;
using Material = Autodesk.Revit.DB.Material;

namespace Autodesk.SMX.RST.ElementUtils
{
    /// <summary>
    /// Derives from RevitBaseTool, whose RevitAccess supplies the document, the unit engine,
    /// SessionData and ProjectInfo used by every method here.
    /// </summary>
    public class RevitFamilies : RevitBaseTool
    {
        /// <summary>
        /// Resolves database section families and aliases by name, returns family templates and
        /// database directories, and is built without arguments.
        /// </summary>
        REXFamilyConverter _ConverterREX;
        /// <summary>
        /// Reads REX family descriptions from Revit elements (GetFamily,
        /// GetCertifiedCategoryOfElement) and creates or updates Revit elements from them
        /// (GetElement, ApplyCharacteristic2PropertySet); it is bound to the document at
        /// construction.
        /// </summary>
        RVTFamilyConverter _ConverterRVT;

        /// <summary>		
        /// Contains the ElementIds of the families and materials currently defined in the document.
        /// The families and materials are classified by category and each category contains a dictionary
        /// whose keys are the ElementIds of the family elements which belong to the given category.
        /// </summary>
        Dictionary<string, Dictionary<int, Element>> _FamiliesInProject;

        /// <summary>		
        /// Contains the ElementIds of the  families and materials  created by the import not yet used from
        /// current smx. It maps every imported family and material to the family and material created in
        /// native. The  families and materials are classified by category and each category contains a
        /// dictionary whose keys are the ElementIds of the SMX families imported and whose values  are  the
        /// ElementIds of the families and materials created in native.
        /// </summary>
        Dictionary<string, Dictionary<int, Element>> _MappedImportedElements;

        /// <summary>
        /// Contains the Ids of all the analytical sections and materials existing in the smx file
        /// </summary>
        HashSet<int> _InitialSectionsSMX;
        /// <summary>
        /// These sets are empty until SetInitialSMXFamilies fills them. GetExistingElem removes an
        /// id once it hands that entry back for rebuilding, so the ids left at the end are the ones
        /// RemoveNotUsedSMXFamilies deletes.
        /// </summary>
        HashSet<int> _InitialMaterialsSMX;
        /// <summary>
        /// Same lifecycle as the two sets above, for panel sections keyed by wall or floor type.
        /// </summary>
        HashSet<int> _InitialPanelSectionsSMX;

        /// <summary>
        /// Element analysis object
        /// </summary>
        REXAnalyseElement _ElementAnalyzer;



        #region Constants

        /// <summary>
        /// Keys shared by _FamiliesInProject and _MappedImportedElements. GetFamilies returns null
        /// for any other key, while GetMappedImported creates an empty entry for it.
        /// </summary>
        const string CategoryMaterials = "Materials";
        const string CategoryColumns = "Columns";
        const string CategoryBeams = "Beams";
        const string CategoryWalls = "Walls";
        const string CategoryFloors = "Floors";

        #endregion

        #region Constructor

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="revitAccess"></param>
        public RevitFamilies(RevitAccess revitAccess)
            : base(revitAccess)
        {
            _ConverterREX = new REXFamilyConverter();
            _ConverterRVT = new RVTFamilyConverter(this.RevitAccess.RevitDocument, true);

            // The five categories are filled once, here. Inside this class only AddPanelSection
            // adds types to them later, so section families and materials created during import
            // are found again through _MappedImportedElements instead.
            _FamiliesInProject = new Dictionary<string, Dictionary<int, Element>>();

            
            IList<Element> els = REXGeometryRvt.FilterElements(revitAccess.RevitDocument, new Type[] { typeof(Material) });
            _FamiliesInProject.Add(CategoryMaterials, els.ToDictionary<Element, int>(o => o.Id.IntegerValue));
            els = REXGeometryRvt.FilterElements(revitAccess.RevitDocument, new Type[] { typeof(FamilySymbol) });
            // Beams and columns come from one FamilySymbol query, split by built-in category id.
            // Symbols of any other category are not kept. Keys are element ids, which ToDictionary
            // requires to be unique.
            _FamiliesInProject.Add(CategoryBeams, els.Where(o => o.Category.Id.IntegerValue == (int)BuiltInCategory.OST_StructuralFraming).ToDictionary<Element, int>(o => o.Id.IntegerValue));
            _FamiliesInProject.Add(CategoryColumns, els.Where(o => o.Category.Id.IntegerValue == (int)BuiltInCategory.OST_StructuralColumns).ToDictionary<Element, int>(o => o.Id.IntegerValue));
            // Wall and floor types each come from their own type query, keyed by element id, with
            // no category filter.
            _FamiliesInProject.Add(CategoryWalls, REXGeometryRvt.FilterElements(revitAccess.RevitDocument, new Type[] { typeof(WallType) }).ToDictionary<Element, int>(o => o.Id.IntegerValue));
            _FamiliesInProject.Add(CategoryFloors, REXGeometryRvt.FilterElements(revitAccess.RevitDocument, new Type[] { typeof(FloorType) }).ToDictionary<Element, int>(o => o.Id.IntegerValue));
            
            // While these sets are empty, GetExistingElem never rebuilds an entry; it only reuses
            // ids already mapped in the session.
            _InitialMaterialsSMX = new HashSet<int>();
            _InitialSectionsSMX = new HashSet<int>();
            _InitialPanelSectionsSMX = new HashSet<int>();

            // Filled only during import, through AddElement2CurrentModel; categories are created
            // on first use by GetMappedImported.
            _MappedImportedElements = new Dictionary<string, Dictionary<int, Element>>();
        }
        #endregion

        #region Beam/Column -> section link

        /// <summary>
        /// Measures the start and end cross-section extents of a bar relative to each profile's
        /// center, in base length units with z set to 0. Returns true whenever the start box is
        /// set. Any exception, including having fewer than two profiles, ends in false and leaves
        /// the boxes as they were.
        /// </summary>
        private bool GetBoundBoxDueToNeutralAxis(FamilyInstance familyInstance, ref Box3D startSectionBB, ref Box3D endSectionBB)
        {
            // The analyzer is created on first use and then reused for every later call on this
            // instance.
            if (_ElementAnalyzer == null)
            {
                _ElementAnalyzer = new REXAnalyseElement(this.RevitAccess.RevitDocument);
            }
            try
            {
                // Profiles are taken at medium detail; index 0 is used as the start section and
                // index 1 as the end section.
                REXCompoundSectionProfile[] profiles = _ElementAnalyzer.GetProfiles(familyInstance, ViewDetailLevel.Medium, true);
                if (profiles != null)
                {
                    REXxyz centerStart = profiles[0].GetCenter();
                    REXxyz centerEnd = profiles[1].GetCenter();

                    REXxyz min;
                    REXxyz max;
                    if (profiles[0].GetMinMax(out min, out max))
                    {
                        double x1;
                        double x2;
                        double y1;
                        double y2;
                        // The offsets make the box relative to the profile center, not the model
                        // origin. Example: min.x = -0.3 with the center at 0.1 in Revit units
                        // gives x1 as the base-unit value of -0.4.
                        x1 = this.RevitAccess.Engine.GetBaseFromRevit(min.x - centerStart.x, EUnitType.UT_Length);
                        y1 = this.RevitAccess.Engine.GetBaseFromRevit(min.y - centerStart.y, EUnitType.UT_Length);
                        x2 = this.RevitAccess.Engine.GetBaseFromRevit(max.x - centerStart.x, EUnitType.UT_Length);
                        y2 = this.RevitAccess.Engine.GetBaseFromRevit(max.y - centerStart.y, EUnitType.UT_Length);
                        startSectionBB = new Box3D(new Point3D(x1, y1, 0), new Point3D(x2, y2, 0));
                    }
                    if (profiles[1].GetMinMax(out min, out max))
                    {
                        double x1;
                        double x2;
                        double y1;
                        double y2;
                        x1 = this.RevitAccess.Engine.GetBaseFromRevit(min.x - centerEnd.x, EUnitType.UT_Length);
                        y1 = this.RevitAccess.Engine.GetBaseFromRevit(min.y - centerEnd.y, EUnitType.UT_Length);
                        x2 = this.RevitAccess.Engine.GetBaseFromRevit(max.x - centerEnd.x, EUnitType.UT_Length);
                        y2 = this.RevitAccess.Engine.GetBaseFromRevit(max.y - centerEnd.y, EUnitType.UT_Length);
                        endSectionBB = new Box3D(new Point3D(x1, y1, 0), new Point3D(x2, y2, 0));
                    }
                    // A failed end lookup does not fail the call. endSectionBB then stays null,
                    // and SetUVForSection skips only the tapered end values.
                    return startSectionBB != null;
                }
            }
            catch
            {

            }
            return false;
        }


        /// <summary>
        /// Makes the extensible storage link between the family found in the Revit document
        /// specified by the FamilyInstance and the section added to the SMX model in memory.
        /// - If had already been assigned point to this section.
        /// Creates the corresponding analytical section and attributes it to the SMX if not
        /// alredy exists.
        /// This link is stored in a dictionary belonging to the storage class SessionData
        /// which associates the FamilySymbol Id. to the SMX section.
        /// </summary>
        /// <param name="familyInstance"></param>
        /// <returns></returns>
        public int AddSection(FamilyInstance familyInstance)
        {
            // The SMX section is keyed by the family symbol, so all instances of one type share a
            // single section.
            FamilySymbol famSymbol = GetFamilySymbol(familyInstance);

            Autodesk.SMX.Core.Schema.Element smxElem;
            // Returns the SMX id already produced for this symbol in the session. Otherwise it
            // returns -1, and smxElem is set when a section from before the export must be
            // rebuilt.
            int existingSect = GetExistingElem<Section>(famSymbol, this.RevitAccess.SessionData, RevitExporter.CurrentModelSMX.Data, _InitialSectionsSMX, out smxElem);
            if (existingSect > -1)
                return existingSect;

            Section oldSmxSection = smxElem as Section;

            Section newSmxSection = null;

            // A null description means neither a database nor a parametric family could be read,
            // which leads to an uncertified unknown section.
            REXFamilyType sectionRex = GetSectionREXFamilyType(familyInstance);
            if (sectionRex != null)
            {
                newSmxSection = CreateSectionSMX(sectionRex, familyInstance);
            }
            else
            {
                // Unknown section
                newSmxSection = CreateUnknownSection(familyInstance);
            }
            // The rebuilt section takes the removed section's Id and its external data, so it
            // replaces that section under the same Id.
            if (oldSmxSection != null)
            {
                newSmxSection.Id = oldSmxSection.Id;
                newSmxSection.CopyExternalDataFrom(oldSmxSection, false);
            }
            // Extents come from this instance's geometry, even though the section is shared by
            // every instance of the symbol.
            SetUVForSection(familyInstance, newSmxSection);

            // Order of registration: add the section to the model, map the symbol id in
            // SessionData so later GetExistingElem calls find it, then store the symbol id on the
            // section for the import direction.
            RevitExporter.CurrentModelSMX.Data.Sections.Add(newSmxSection);
            this.RevitAccess.SessionData.AddSection(famSymbol.Id.IntegerValue, newSmxSection);
            RevitExternalSmxParams.SetSmxRevitId(newSmxSection, famSymbol.Id);
            return newSmxSection.Id;
        }

        /// <summary>
        /// Stores each extent as a distance from the profile center. Example: a start box from -0.4
        /// to 0.4 in U gives UMin = UMax = 0.4. Tapered sections also get end extents when the end
        /// profile was measured. If the analysis fails, the section keeps its existing U/V values.
        /// </summary>
        private void SetUVForSection(FamilyInstance familyInstance, Section section)
        {
            Box3D startSectionBB = null;
            Box3D endSectionBB = null;
            if (GetBoundBoxDueToNeutralAxis(familyInstance, ref startSectionBB, ref endSectionBB))
            {
                section.UMin = Math.Abs(startSectionBB.MinPoint.X);
                section.VMin = Math.Abs(startSectionBB.MinPoint.Y);
                section.UMax = Math.Abs(startSectionBB.MaxPoint.X);
                section.VMax = Math.Abs(startSectionBB.MaxPoint.Y);

                SectionParamTapered sectionT = section as SectionParamTapered;
                if (sectionT != null && endSectionBB != null)
                {
                    sectionT.UMinEnd = Math.Abs(endSectionBB.MinPoint.X);
                    sectionT.VMinEnd = Math.Abs(endSectionBB.MinPoint.Y);
                    sectionT.UMaxEnd = Math.Abs(endSectionBB.MaxPoint.X);
                    sectionT.VMaxEnd = Math.Abs(endSectionBB.MaxPoint.Y);
                }
            }
        }

        /// <summary>
        /// Chooses the description used to build the SMX section. Certified database or parametric
        /// categories go straight to the converter. Steel and wood sections first try the 'Analysis
        /// Alias' parameter (when the setting asks for it), then a database-section lookup.
        /// Everything else, and any failed lookup, ends with a parametric-section description,
        /// which may be null.
        /// </summary>
        private REXFamilyType GetSectionREXFamilyType(FamilyInstance familyInstance)
        {
            ECategoryType catType = _ConverterRVT.GetCertifiedCategoryOfElement(familyInstance);
            if (catType == ECategoryType.Category_DBSection || catType == ECategoryType.Category_ParamSection)
            {
                return _ConverterRVT.GetFamily(familyInstance, catType);
            }
            // Reached only by uncertified sections; any material other than steel or wood skips
            // the alias and database lookups.
            MaterialType smxMaterialType = GetMaterialTypeOfSection(familyInstance);
            if (smxMaterialType == MaterialType.Steel || smxMaterialType == MaterialType.Wood)
            {
                // Analytical alias
                REXFamilyType fam;
                if (RevitExporter.Settings.RespectAnalysisAliasParameter)
                {
                    string anaAlias;

                    // The alias is read from the symbol, so every instance of a type resolves to
                    // the same alias.
                    anaAlias = REXGeometryRvt.GetParameterStr(familyInstance.Symbol, "Analysis Alias");
                    if (string.IsNullOrEmpty(anaAlias) == false)
                    {
                        string nameAlias = _ConverterREX.GetNameForAlias(anaAlias, ECategoryType.Category_DBSection);
                        if (string.IsNullOrEmpty(nameAlias) == false)
                        {
                            // Column is the default element type, including when there is no
                            // category; only structural framing switches it to Beam.
                            EElementType elType = EElementType.Column;
                            if (familyInstance.Category != null)
                            {
                                if (familyInstance.Category.Id.IntegerValue == (int)BuiltInCategory.OST_StructuralColumns)
                                    elType = EElementType.Column;
                                else if (familyInstance.Category.Id.IntegerValue == (int)BuiltInCategory.OST_StructuralFraming)
                                    elType = EElementType.Beam;
                            }
                            fam = _ConverterREX.GetEmptyFamilyOfAlias(elType, nameAlias, ECategoryType.Category_DBSection);
                            if (fam != null)
                            {
                                // The alias family carries the Revit type name and the material
                                // from the family: Wood for wood, Steel otherwise.
                                fam.TypeName = familyInstance.Symbol.Name;
                                fam.Material = smxMaterialType == MaterialType.Wood ? EMaterial.Wood : EMaterial.Steel;
                                return fam; 
                            }
                        }
                    }
                }
                // Native Alias
                fam = _ConverterRVT.GetFamily(familyInstance, ECategoryType.Category_DBSection);
                if (fam != null)
                {
                    return fam;
                }
            }
            return _ConverterRVT.GetFamily(familyInstance, ECategoryType.Category_ParamSection);
        }

        /// <summary>
        /// Fallback section holding only a name and a material type. A null symbol gives an empty
        /// name and Undefined material.
        /// </summary>
        private Section CreateUnknownSection(FamilyInstance family)
        {
            FamilySymbol symbol = GetFamilySymbol(family);
            string name = "";
            MaterialType matType = MaterialType.Undefined;
            if (symbol != null)
            {
                name = symbol.Name;
                matType = GetMaterialTypeOfSection(family);
            }

            Section newSection = new Section
            {
                Certified = false,
                Name = name,
                MaterialType = matType
            };

            return newSection;
        }

        /// <summary>
        /// Dispatches on the description's category type; any other category type yields null.
        /// </summary>
        private Section CreateSectionSMX(REXFamilyType family, FamilyInstance familyInstance)
        {
            if (family.CategoryType == ECategoryType.Category_DBSection)
            {
                return CreateDBSectionSMX(family as REXFamilyType_DBSection);
            }
            if (family.CategoryType == ECategoryType.Category_ParamSection)
            {
                return CreateParamSectionSMX(family as REXFamilyType_ParamSection, familyInstance);
            }
            return null;
        }

        /// <summary>
        /// Finds a database section family for an SMX DB section using three keys in turn. The
        /// first hit is renamed to the SMX section name; null means no key matched.
        /// </summary>
        private REXFamilyType_DBSection CreateDBSectionCG(SectionDB smxSection, EElementType elType)
        {
            EMaterial mat = GetMaterialCG(smxSection.MaterialType);
            // Full database key: profile name, three dimensions, database name and the converter's
            // database directory. It is tried only when both the name and the database are set.
            if (string.IsNullOrEmpty(smxSection.ROName) == false && string.IsNullOrEmpty(smxSection.Database) == false)
            {
                REXFamilyType_DBSection fam = _ConverterREX.GetFamilyDBSection(elType, mat, smxSection.ROName,
                    smxSection.RODim1, smxSection.RODim2, smxSection.RODim3,
                  smxSection.Database, _ConverterREX.GetDatabaseDirectory(ECategoryType.Category_DBSection));
                if (fam != null)
                {
                    fam.TypeName = smxSection.Name;
                    return fam;
                }
            }
            // Second key: the Revit-side profile name stored when the section was exported.
            if (string.IsNullOrEmpty(smxSection.RONameRevit) == false)
            {
                REXFamilyType_DBSection fam = _ConverterREX.GetFamilyDBSection(elType, mat, smxSection.RONameRevit);
                if (fam != null)
                {
                    fam.TypeName = smxSection.Name;
                    return fam; 
                }
            }
            // Last key: the SMX section name itself, treated as a profile name.
            if (string.IsNullOrEmpty(smxSection.Name) == false)
            {
                REXFamilyType_DBSection fam = _ConverterREX.GetFamilyDBSection(elType, mat, smxSection.Name);
                if (fam != null)
                {
                    fam.TypeName = smxSection.Name;
                    return fam;
                }
            }
            return null;
        }

        private Section CreateDBSectionSMX(REXFamilyType_DBSection family)
        {
            if (family == null)
            {
                return null;
            }

            // ROName, RODim1-3 and Database written here form the first lookup key in
            // CreateDBSectionCG, and RONameRevit forms the second.
            Section section = new SectionDB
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

            return section;
        }

        private Section CreateParamSectionSMX(REXFamilyType_ParamSection family, FamilyInstance familyInstance)
        {
            // A missing description or an Open section type falls back to an unknown section.
            if (family == null || family.Parameters.SectionType == ESectionType.Open)
            {
                return CreateUnknownSection(familyInstance);
            }

            if (family.Parameters.Tapered)
            {
                SectionParamTapered section = new SectionParamTapered
                {
                    Certified = family.Certified,
                    Name = family.TypeName,
                    MaterialType = GetMaterialSMX(family.Material),
                    SectionType = GetSectionType(family.Parameters.SectionType),
                };
                // Dimensions and characteristics are copied property by property into the objects
                // the new section already holds.
                Objects.UpdateProperties(section.Dimensions, family.Parameters.Dimensions);
                Objects.UpdateProperties(section.Characteristics, family.Parameters.Characteristics);

                // Tapered sections also carry end dimensions and characteristics, which
                // CreateParamSectionCG copies back on import.
                Objects.UpdateProperties(section.DimensionsEnd, family.Parameters.DimensionsEnd);
                Objects.UpdateProperties(section.CharacteristicsEnd, family.Parameters.CharacteristicsEnd);
                return section;
            }
            else
            {
                SectionParam section = new SectionParam
                {
                    Certified = family.Certified,
                    Name = family.TypeName,
                    MaterialType = GetMaterialSMX(family.Material),
                    SectionType = GetSectionType(family.Parameters.SectionType),
                };
                Objects.UpdateProperties(section.Dimensions, family.Parameters.Dimensions);
                Objects.UpdateProperties(section.Characteristics, family.Parameters.Characteristics);
                return section;
            }
        }

        /// <summary>
        /// Reverse of CreateParamSectionSMX. It starts from the converter's template for the
        /// element type and material, copies dimensions and characteristics, marks tapered
        /// sections, and then recomputes main axis and characteristics.
        /// </summary>
        private REXFamilyType_ParamSection CreateParamSectionCG(SectionParam smxSection, EElementType elType)
        {
            REXFamilyType_ParamSection fam = _ConverterREX.GetFamilyTemplate(elType, GetMaterialCG(smxSection.MaterialType), ECategoryType.Category_ParamSection) as REXFamilyType_ParamSection;
            fam.TypeName = smxSection.Name;
            fam.ElementType = elType;
            fam.Parameters.SectionType = GetSectionType(smxSection.SectionType);
            Objects.UpdateProperties(fam.Parameters.Dimensions, smxSection.Dimensions);
            Objects.UpdateProperties(fam.Parameters.Characteristics, smxSection.Characteristics);
            
            SectionParamTapered xsecT = smxSection as SectionParamTapered;
            if (xsecT != null)
            {
                Objects.UpdateProperties(fam.Parameters.DimensionsEnd, xsecT.DimensionsEnd);
                Objects.UpdateProperties(fam.Parameters.CharacteristicsEnd, xsecT.CharacteristicsEnd);
                fam.Parameters.Tapered = true;
            }
            // Runs after all values, including tapered end values, have been copied, so the
            // recomputation sees both ends.
            fam.Parameters.CalculataMainAxisAndCharacteristics();
            return fam;
        }
        #endregion

        #region Material -> Material link

         /// <summary>
        /// Makes the extensible storage link between the material found in the Revit document
        /// specified by the Material and the material added to the SMX model in memory.
        /// If is aready exists does nothing. Else is created. 
        /// This link is stored in a dictionary belonging to the  storage class SessionData
        /// which associates the Material Id. to the SMX material.
        /// </summary>
        /// <param name="material"></param>
        /// <returns></returns>
        public int AddMaterial(Material material)
        {
            Autodesk.SMX.Core.Schema.Element oldSmxMaterial;
            // Same reuse-or-rebuild rule as AddSection, keyed by the Revit material id.
            int existingMat = GetExistingElem<Autodesk.SMX.Core.Schema.Material>(material, this.RevitAccess.SessionData, RevitExporter.CurrentModelSMX.Data, _InitialMaterialsSMX, out oldSmxMaterial);
            if (existingMat > -1)
                return existingMat;
            

            Autodesk.SMX.Core.Schema.Material oldMaterial = oldSmxMaterial as Autodesk.SMX.Core.Schema.Material;

            // Null when the converter cannot describe this material; that case is handled after
            // the block below.
            REXFamilyType_Material newMaterialREX = _ConverterRVT.GetFamily(material, ECategoryType.Category_Material) as REXFamilyType_Material;
            if (newMaterialREX != null)
            {
                Autodesk.SMX.Core.Schema.Material newMaterial = new Autodesk.SMX.Core.Schema.Material
                {
                    Name = material.Name,
                    ROName = newMaterialREX.Parameters.NAME,
                    Database = newMaterialREX.Parameters.DBName,
                    THERM = newMaterialREX.Parameters.Description.THERM,
                    MaterialType = GetMaterialSMX(newMaterialREX.Material)
                };
                // Physical characteristics are copied onto the SMX material object itself.
                Objects.UpdateProperties(newMaterial, newMaterialREX.Parameters.Characteristics);

                if (oldMaterial != null)
                {
                    newMaterial.Id = oldMaterial.Id;
                    newMaterial.CopyExternalDataFrom(oldMaterial, false);
                }
                RevitExporter.CurrentModelSMX.Data.Materials.Add(newMaterial);
                this.RevitAccess.SessionData.AddMaterial(material.Id.IntegerValue, newMaterial);
                RevitExternalSmxParams.SetSmxRevitId(newMaterial, material.Id);
                return newMaterial.Id;
            }
            // When conversion fails, a rebuilt entry is put back unchanged, so the removal inside
            // GetExistingElem does not lose it. Its Revit id is not written again.
            if (oldMaterial != null)
            {
                RevitExporter.CurrentModelSMX.Data.Materials.Add(oldMaterial);
                this.RevitAccess.SessionData.AddMaterial(material.Id.IntegerValue, oldMaterial);
                return oldMaterial.Id;
            }
            // -1 means neither a new nor a previous material is available.
            return -1;
        }
        /// <summary>
        /// Adds the material of the given element to the SMX model.
        /// </summary>
        /// <param name="elem"></param>
        /// <returns></returns>
        public int AddMaterial(Element elem)
        {
            // The material is found through GetMaterialOfElement: the element's material
            // parameter, then its type's, then its category's.
            Material material = GetMaterialOfElement(elem);
            if (material != null)
                return AddMaterial(material);
            else
                return -1;
        }
        /// <summary>
        /// Returns only Structure and StructuralDeck layers, in compound-structure order. Null
        /// attributes, a missing compound structure or no layers all give an empty list.
        /// </summary>
        private List<CompoundStructureLayer> GetStructuralLayers(HostObjAttributes structure)
        {
            List<CompoundStructureLayer> layers = new List<CompoundStructureLayer>();
            if (structure == null)
            {
                return layers;
            }
            CompoundStructure cs = structure.GetCompoundStructure();
            if (cs == null)
            {
                return layers;
            }
            IList<CompoundStructureLayer> csLayers = cs.GetLayers();
            if (csLayers == null)
            {
                return layers;
            }
            foreach (CompoundStructureLayer csLayer in csLayers)
            {
                if (IsStructuralLayer(csLayer))
                {
                    layers.Add(csLayer);
                }
            }
            return layers;
        }

        /// <summary>
        /// Sums the widths of structural layers. Example: structural layers of 0.5 and 0.25 plus a
        /// finish layer give 0.75. convert2Base turns the Revit-unit sum into base units.
        /// </summary>
        private double GetStructuralThickness(HostObjAttributes structure, bool convert2Base)
        {
            List<CompoundStructureLayer> layers = GetStructuralLayers(structure);
            double thickness = 0;
            foreach (CompoundStructureLayer l in layers)
            {
                if (IsStructuralLayer(l))
                {
                    thickness += l.Width;
                }
            }
            if (convert2Base)
            {
                thickness = this.RevitAccess.Engine.GetBaseFromRevit(thickness, 1, EUnitType.UT_Length);
            }
            return thickness;
        }
        /// <summary>
        /// Picks the material of the widest structural layer whose material id resolves. The strict
        /// comparison keeps the first layer on ties. Without any such layer, the category material
        /// is used.
        /// </summary>
        private Material GetMaterial(HostObjAttributes hostObjAttributes)
        {
            double width = 0;
            Material material = null;
            List<CompoundStructureLayer> layers =  GetStructuralLayers(hostObjAttributes);
            for (int i = 0; i < layers.Count; i++)
            {
                CompoundStructureLayer l = layers[i];
                // A layer whose material does not resolve does not raise width, so a narrower
                // layer with a material can still win.
                if (l.Width > width)
                {
                    Material m = RevitAccess.RevitDocument.GetElement(l.MaterialId) as Material;
                    if (m != null)
                    {
                        material = m;
                        width = l.Width;
                    } 
                }
            }
            if (material == null)
            {
                material =  hostObjAttributes.Category.Material;
            }
            return material;
        }

        /// <summary>
        /// Defines 'structural' for all layer handling here; AdjustThickness and
        /// FindBestPanelSectionCandidate test the same two functions.
        /// </summary>
        private bool IsStructuralLayer(CompoundStructureLayer layer)
        {
            return layer.Function == MaterialFunctionAssignment.Structure || layer.Function == MaterialFunctionAssignment.StructuralDeck;
        }

        /// <summary>
        /// Makes the extensible storage link between the family found in the Revit document
        /// specified by the Wall or Floor Type  and the material added to the SMX model in memory.
        /// If is aready exists does nothing. Else is created. 
        /// This link is stored in a dictionary belonging to the storage class SessionData
        /// which associates the Wall Type or Floor Type  Id. to the SMX panel section.
        /// </summary>
        /// <param name="hostAtts"></param>
        /// <returns></returns>
        public int AddPanelSection(HostObjAttributes hostAtts)
        {
            // The material is added first, so it is registered in the SMX model even when the
            // panel section itself is then reused.
            int materialId = -1;
            Material material = GetMaterial(hostAtts);
            if (material != null)
            {
                materialId = AddMaterial(material);
            }
            else
            {
                materialId = -1;
            }

            Autodesk.SMX.Core.Schema.Element oldSmxElem;
            // Same reuse-or-rebuild rule as AddSection, keyed by the wall or floor type id.
            int existingPanelsect = GetExistingElem<PanelSection>(hostAtts, this.RevitAccess.SessionData, RevitExporter.CurrentModelSMX.Data, _InitialPanelSectionsSMX, out oldSmxElem);
            if (existingPanelsect > -1)
                return existingPanelsect;

            PanelSection oldSmxPanelSct = oldSmxElem as PanelSection;
            PanelSection newSmxPanelSct = new PanelSection();
            newSmxPanelSct.MaterialId = materialId;
            // Thickness counts only structural layers and is converted to base units.
            newSmxPanelSct.Thickness = GetStructuralThickness(hostAtts, true);
            newSmxPanelSct.Name = hostAtts.Name;
            if (oldSmxPanelSct != null)
            {
                newSmxPanelSct.Id = oldSmxPanelSct.Id;
                newSmxPanelSct.CopyExternalDataFrom(oldSmxPanelSct, false);
            }

            RevitExporter.CurrentModelSMX.Data.PanelSections.Add(newSmxPanelSct);
            RevitAccess.SessionData.AddPanelSection(hostAtts.Id.IntegerValue, newSmxPanelSct);
            
            RevitExternalSmxParams.SetSmxRevitId(newSmxPanelSct, hostAtts.Id);
            return newSmxPanelSct.Id;
        }

        /// <summary>
        /// Recover the saved value of the extensible storage parameter. If it has not been saved
        /// return -1.
        /// </summary>
        /// <param name="revitElem"></param>
        /// <param name="sessionData"></param>
        /// <param name="smx"></param>
        /// <param name="initialCollection"></param>
        /// <param name="element"></param>
        /// <returns></returns>
        private int GetExistingElem<T>(Element revitElem, SessionData sessionData, SMXModel smx, HashSet<int> initialCollection, out Autodesk.SMX.Core.Schema.Element element)
        {
            
            element = null;
            T smxMap;
            // Session map for the SMX type T, from native element id to SMX id.
            IdMap1To1 element2SMXId = sessionData.GetMap1to1(typeof(T));
        
            if (element2SMXId.ByNativeId.ContainsKey(revitElem.Id.IntegerValue))
            {
                IdMapElem idmapEl = element2SMXId.ByNativeId[revitElem.Id.IntegerValue];
                // An SMX id still in the initial set belongs to an entry from before the export
                // that has not been rebuilt yet. It is taken out of the model collection, the
                // initial set and the map, and returned through element so the caller can rebuild
                // it under the same Id.
                if (initialCollection.Contains(idmapEl.SmxId))
                {
                    // id has to be updated
                    smxMap = (sessionData.GetDictById(typeof(T), smx) as Dictionary<int, T>)[idmapEl.SmxId];
                    (sessionData.GetCollection(typeof(T), smx) as ObservableCollection<T>).Remove(smxMap);
                    initialCollection.Remove(idmapEl.SmxId);
                    element2SMXId.RemovElementOfSMXId(idmapEl.SmxId);
                    element = (Autodesk.SMX.Core.Schema.Element)(object)smxMap;
                    // -1 with a non-null element means rebuild; -1 with a null element means no
                    // entry existed.
                    return - 1;  
                }
                else
                {
                    // A mapped id outside the initial set was produced or rebuilt earlier in this
                    // session and is reused as it is.
                    return idmapEl.SmxId;
                } 
            } 
            return -1;
        }

        private void AddElement2CurrentModel<T>(Element revitElem, Autodesk.SMX.Core.Schema.Element smxElem, string category)
        {
            // Only the first element recorded for an SMX id is kept. The Revit id is still written
            // onto the SMX element on every call.
            AddMappedImportedElement(smxElem.Id, revitElem, category);
            RevitExternalSmxParams.SetSmxRevitId(smxElem, revitElem.Id);
        }


        private void AddMaterial2CurrentModel(Material material, Autodesk.SMX.Core.Schema.Material newMaterial)
        {
            AddElement2CurrentModel<Autodesk.SMX.Core.Schema.Material>(material, newMaterial, CategoryMaterials);
        }

        public Material AddMaterial(Autodesk.SMX.Core.Schema.Material material)
        {
            // Resolves an SMX material to a Revit material: import map, then the stored Revit id,
            // then a case-insensitive name match among project materials, then creation through
            // the converter. Returns null if creation fails.
            Element element = GetMappedImportedElement(material.Id, CategoryMaterials);
            if (element != null && element is Material)
            {
                return element as Material;
            }
            
            // The mapping is stored.
            int? smxIdRevitId = RevitExternalSmxParams.GetSmxRevitId(material);
            if (smxIdRevitId.HasValue)
            {
                // Try to retrieve with my id
                Material m = GetFamily(CategoryMaterials, smxIdRevitId.Value) as Material;
                if (m != null)
                {
                    AddMaterial2CurrentModel(m, material);
                    return m;
                }
            }


            // match names if found, then return the REVIT  section corresponding to that material and do not create it
            Material revitEndLoc = GetFamily(CategoryMaterials, material.Name) as Material;
            if (revitEndLoc != null)
            {
                AddMaterial2CurrentModel(revitEndLoc, material);
                return revitEndLoc;
            }

            //The model is stored
            REXFamilyType_Material rexMaterial = new REXFamilyType_Material();
            rexMaterial.TypeName = material.Name;
            rexMaterial.Parameters.NAME = material.ROName;
            rexMaterial.Parameters.DBName = material.Database;
            rexMaterial.Parameters.Description.THERM = material.THERM;
            rexMaterial.Material = GetMaterialCG(material.MaterialType);
            Objects.UpdateProperties(rexMaterial.Parameters.Characteristics, material);

            // When the description is a database description, its own property block also receives
            // THERM.
            REXMaterialDBDescription desc = rexMaterial.Description as REXMaterialDBDescription;
            if (desc != null)
            {
                REXMaterialProperties descr = desc.Description;
                if (descr != null)
                {
                    descr.THERM = material.THERM;
                }
            }
            // Try to create
            Material revRes = _ConverterRVT.GetElement(rexMaterial) as Material;
            if (revRes != null)
            {
                this.AddMaterial2CurrentModel(revRes, material);
                // New materials are marked through SetRevitLabelsExtensibleStorageParameter.
                // SafeUpdateMaterial later edits a material only when its stored value equals
                // GetCheksum.
                this.RevitAccess.ProjectInfo.SetRevitLabelsExtensibleStorageParameter(revRes.Id);
            }
            return revRes;
        }

        /// <summary>
        /// Try to update the Revit material only if it is valid: that is exists and the value stored
        /// in its extensible storage matches its checksum.
        /// Only modifies physical parameters.
        /// </summary>
        /// <param name="material"></param>
        public void SafeUpdateMaterial(Autodesk.SMX.Core.Schema.Material material)
        {
            // Only materials resolved during this import, through the import map, can be updated.
            Element element = GetMappedImportedElement(material.Id, CategoryMaterials);
            if (element != null && element is Material)
            {
                Material m = element as Material;
                // Obtain the value stored in the extensible storage of the material
                string esRes = this.RevitAccess.ProjectInfo.GetRevitLabelsExtensibleStorageParameter(m.Id);
                // A missing stored value, or one that differs from the checksum, leaves the
                // material untouched.
                if (esRes != null && this.RevitAccess.ProjectInfo.GetCheksum(m.Id) == esRes)
                {
                    REXFamilyType_Material rexMaterial = new REXFamilyType_Material();
                    rexMaterial.TypeName = material.Name; // Use name for editing the material (when not found by Id)
                    rexMaterial.Parameters.NAME = material.ROName;
                    rexMaterial.Parameters.DBName = material.Database;
                    rexMaterial.Parameters.Description.THERM = material.THERM;
                    rexMaterial.Material = GetMaterialCG(material.MaterialType);
                    Objects.UpdateProperties(rexMaterial.Parameters.Characteristics, material);

                    Material modifiedMaterial = this.RevitAccess.RevitDocument.GetElement(m.Id) as Material;
                    if (modifiedMaterial != null)
                    {
                        // Characteristics are written to the element referenced by
                        // StructuralAssetId, not to the material element itself.
                        Element physicalParams = this.RevitAccess.RevitDocument.GetElement(modifiedMaterial.StructuralAssetId);
                        rexMaterial.Description = _ConverterRVT.Recalculate(rexMaterial.Description, false, ECategoryType.Category_Material, true);
                        _ConverterRVT.ApplyCharacteristic2PropertySet(rexMaterial.Parameters.Characteristics, physicalParams, rexMaterial.Material);
                        this.RevitAccess.ProjectInfo.SetRevitLabelsExtensibleStorageParameter(modifiedMaterial.Id);
                    }
                }
            }
        }


        #endregion

        #region DB/Param Section

        private void AddSection2CurrentModel(FamilySymbol famSymbol, Autodesk.SMX.Core.Schema.Section newSection, string category)
        {
            AddElement2CurrentModel<Autodesk.SMX.Core.Schema.Section>(famSymbol, newSection, category);
        }

        /// <summary>
        /// Adds the section defined in the SMX file into the native document,
        /// referencing the family section in the DB.
        /// If some family in the native document is associated to that section exchange that address.
        /// </summary>
        /// <param name="section"></param>
        /// <param name="structType"></param>
        /// <returns></returns>
        public FamilySymbol AddSection(Autodesk.SMX.Core.Schema.Section section, Autodesk.SMX.Core.Schema.BarStructuralType structType)
        {
            // Beam and Brace map to framing. Every other structural type, not only Column, is
            // handled as a column.
            string category;
            EElementType elementType;
            if (structType == BarStructuralType.Beam || structType == BarStructuralType.Brace)
            {
                category = CategoryBeams;
                elementType = EElementType.Beam;
            }
            else
            {
                category = CategoryColumns;
                elementType = EElementType.Column;
            }

            // The import map is per category, so one SMX section id can map to different symbols
            // for beams and for columns.
            Element element = GetMappedImportedElement(section.Id, category);
            if (element != null && element is FamilySymbol)
            {
                return element as FamilySymbol;
            }

            // The mapping is stored.
            int? smxIdRevitId = RevitExternalSmxParams.GetSmxRevitId(section);
            if (smxIdRevitId.HasValue)
            {
                // Try to retrieve with the stored id
                FamilySymbol m = GetFamily(category, smxIdRevitId.Value) as FamilySymbol;
                if (m != null)
                {
                    AddSection2CurrentModel(m, section, category);
                    return m;
                }
            }

            //match names if found, then return the section  corresponding to that and do not create it
            FamilySymbol famSym = GetFamily(category, section.Name) as FamilySymbol;
            if (famSym != null)
            {
                AddSection2CurrentModel(famSym, section, category);
                return famSym;
            }
            
            // Maybe has an equivalent family
            if (section is SectionDB)
            {
                // allowedBic stays empty for types other than Beam, Brace and Column, so no
                // equivalent is found for them.
                HashSet<BuiltInCategory> allowedBic = new HashSet<BuiltInCategory>();
                if (structType == BarStructuralType.Beam || structType == BarStructuralType.Brace)
                {
                    allowedBic.Add(BuiltInCategory.OST_StructuralFraming);
                }
                else if (structType == BarStructuralType.Column)
                {
                    allowedBic.Add(BuiltInCategory.OST_StructuralColumns);
                }

                // Unlike the name match above, candidates here come from GetAllElementsOfType,
                // filtered by built-in category.
                IEnumerable<FamilySymbol> famSyms = GetAllElementsOfType<FamilySymbol>().Where(e=>allowedBic.Contains((BuiltInCategory)e.Category.Id.IntegerValue));
                foreach (FamilySymbol cFS in famSyms)
                {
                    // First pass: same name ignoring case and same material type. A match from
                    // either pass is returned without being added to the import map or tagged with
                    // the Revit id, unlike the other branches.
                    if (string.Compare(section.Name, cFS.Name, true) == 0 && section.MaterialType == GetMaterialSMX(cFS.Family.StructuralMaterialType))
                    {
                        return cFS;
                    }
                }
                foreach (FamilySymbol cFS in famSyms)
                {
                    // Second pass: compares the database aliases of both names. An empty alias for
                    // the SMX name never matches.
                    string alias1 = _ConverterREX.GetNameForAlias(section.Name, ECategoryType.Category_DBSection);
                    string alias2 = _ConverterREX.GetNameForAlias(cFS.Name, ECategoryType.Category_DBSection);
                    if (!string.IsNullOrEmpty(alias1) && string.Compare(alias1, alias2, true) == 0 && section.MaterialType == GetMaterialSMX(cFS.Family.StructuralMaterialType))
                    {
                        return cFS;
                    }
                }
            }
            // Create DB section
            if (section is SectionDB)
            {
                // Build a family from the database description and create the Revit symbol from
                // it; a failed lookup or creation falls through to null.
                REXFamilyType_DBSection fam = CreateDBSectionCG(section as SectionDB, elementType);
                if (fam != null)
                {
                    FamilySymbol res = _ConverterRVT.GetElement(fam, ECategoryType.Category_DBSection) as FamilySymbol;
                    if (res != null)
                    {
                        AddSection2CurrentModel(res, section, category);
                        return res;
                    }
                }
            }
            else

                // Specific section
                if (section is SectionParam)
                {
                    // Parametric sections are built from their dimensions through
                    // CreateParamSectionCG and created as parametric families.
                    REXFamilyType_ParamSection fam = CreateParamSectionCG(section as SectionParam, elementType);
                    if (fam != null)
                    {
                        FamilySymbol res = _ConverterRVT.GetElement(fam, ECategoryType.Category_ParamSection) as FamilySymbol;
                        if (res != null)
                        {
                            AddSection2CurrentModel(res, section, category);
                            return res;
                        }
                    }
                }
            // Null when no existing, equivalent or newly created symbol was found.
            return (FamilySymbol)null;
        }
        #endregion

        #region Panel Section
        /// <summary>
        /// Adds the panel section into the native document.
        /// Create a whole new section
        /// </summary>
        /// <param name="panelSection"></param>
        /// <param name="panelType"></param>
        /// <param name="patternPanelSection"></param>
        /// <param name="smxInput"></param>
        /// <returns></returns>
        public object AddPanelSection(PanelSection panelSection, PanelStructuralType panelType, HostObjAttributes patternPanelSection, Model smxInput)
        {
            // Floors map to the floor category; every other panel type is treated as a wall.
            string category = panelType == PanelStructuralType.Floor ? CategoryFloors : CategoryWalls;

            Element element;
            double thickness;
            Material mat;

            // Already added from another group
            element = GetMappedImportedElement(panelSection.Id, category);
            // Any mapped element is returned here, with no type check, unlike the section and
            // material overloads.
            if (element != null)
            {
                return element;
            }

            // The mapping is stored.
            int? smxIdRevitId = RevitExternalSmxParams.GetSmxRevitId(panelSection);
            if (smxIdRevitId.HasValue)
            {
                // Try to retrieve with my id
                element = GetFamily(category, smxIdRevitId.Value);
                if (element != null)
                {
                    AddElement2CurrentModel<PanelSection>(element, panelSection, category);
                    return element;
                }
            }
            
            // Find Equivalent  panel section by name

            element = GetFamily(category, panelSection.Name);
            // Thickness goes back to Revit units because AdjustThickness compares it with raw
            // layer widths.
            thickness = this.RevitAccess.Engine.GetRevitFromBase(panelSection.Thickness, EUnitType.UT_Length);
            // If exists material check if the material has the same name.
            SMX.Core.Schema.Material smxMat;
            mat = null;
            // The panel's material is resolved or created through AddMaterial(SMX material)
            // whenever the SMX model defines it, before it is known whether the panel type will be
            // reused.
            if (smxInput.Data.MaterialsById.ContainsKey(panelSection.MaterialId))
            {
                smxMat = smxInput.Data.MaterialsById[panelSection.MaterialId];
                mat = RevitAccess.Families.AddMaterial(smxMat);
            }
            // A name match is reused only when its material (parameter, type or category) has the
            // same name as the resolved material. Thickness is not compared, and a panel without
            // an SMX material never reuses a name match.
            if (element != null && mat != null && mat.Name == RevitAccess.Families.GetMaterialOfElement(element)?.Name)
            {
                AddElement2CurrentModel<PanelSection>(element, panelSection, category);
                return element;
            }

            // If not create a new Panel  section
            // From the existing panel modify it only if its specific section is patternPanelSection
            if (patternPanelSection != null)
            {
                // When a pattern is given, its duplicate is resized to the SMX thickness and
                // material.
                HostObjAttributes newPanelSection = CreateModifiedPanelSection(panelSection.Name, thickness, patternPanelSection,mat);
                AddElement2CurrentModel<PanelSection>(newPanelSection, panelSection, category);
                // CreateModifiedPanelSection can return the pattern itself; its id is then not
                // added again.
                if (newPanelSection.Id != patternPanelSection.Id)
                {
                    GetFamilies(category).Add(newPanelSection.Id.IntegerValue, newPanelSection);
                }
                return newPanelSection;
            }
            else
            {
                // Or create from the default
                HostObjAttributes  newPanelSection = CreateNewPanelSection(panelSection.Name, thickness, category, mat);
                if (newPanelSection != null)
                {
                    AddElement2CurrentModel<PanelSection>(newPanelSection, panelSection, category);
                    // CreateNewPanelSection returns the category's pattern unchanged when it
                    // fails, and that pattern is already in the dictionary, hence the
                    // ContainsValue check.
                    if (!GetFamilies(category).ContainsValue(newPanelSection))
                    {
                        GetFamilies(category).Add(newPanelSection.Id.IntegerValue, newPanelSection);
                    }
                    return newPanelSection;
                }
            }
            return null;
        }

        /// <summary>
        /// If Duplicate throws, the pattern itself is resized and returned, so the pattern type is
        /// changed in place. A null pattern gives null.
        /// </summary>
        public HostObjAttributes CreateModifiedPanelSection(string panelSectionName, double panelSectionThickness, HostObjAttributes panelSectionPattern, Material material)
        {
            if (panelSectionPattern != null)
            {
                HostObjAttributes newPanelSection = null;
                try
                {
                    newPanelSection = panelSectionPattern.Duplicate(panelSectionName) as HostObjAttributes;
                }
                catch
                {
                    newPanelSection = panelSectionPattern;
                }

                AdjustThickness(newPanelSection, panelSectionThickness, material);
                return newPanelSection;
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Scales every structural layer by desired thickness over original structural thickness
        /// and, when a material is given, assigns it to those layers. Other layers keep their
        /// width. Example: structural 0.5 + 0.25 = 0.75 and desired 1.5 give factor 2, so the
        /// layers become 1.0 and 0.5. Zero structural thickness or no compound structure leaves the
        /// type unchanged.
        /// </summary>
        public void AdjustThickness(HostObjAttributes hostAttributes, double desiredThickness, Material material)
        {
            CompoundStructure cs = hostAttributes.GetCompoundStructure();
            if (cs != null)
            {
                IList<CompoundStructureLayer> layers = cs.GetLayers();
                if (layers != null)
                {
                    double originalThickness = GetStructuralThickness(hostAttributes, false);
                    if (originalThickness > 0)
                    {
                        double ampliationFactor = desiredThickness / originalThickness;
                        int nLayers;
                        int i = 0;
                        CompoundStructureLayer layer;
                        nLayers = cs.LayerCount;
                        layers = cs.GetLayers();
                        for (i = 0; i < nLayers; i++)
                        {
                            layer = layers[i];
                            if (layer != null)
                            {
                                if (layer.Function == MaterialFunctionAssignment.Structure ||
                                    layer.Function == MaterialFunctionAssignment.StructuralDeck)
                                {
                                    cs.SetLayerWidth(i, layer.Width * ampliationFactor);
                                    if (material != null)
                                    {
                                        cs.SetMaterialId(i, material.Id);
                                    }
                                }
                            }
                        }
                        // Changes to cs take effect only once it is written back here.
                        hostAttributes.SetCompoundStructure(cs);
                    } 
                }
            }
        }

        /// <summary>
        /// Creates a new Revit panel section duplicating the pattern panel section of the category
        /// and adjusting its thickness and material.
        /// </summary>
        /// <param name="name"></param>
        /// <param name="thickness"></param>
        /// <param name="category"></param>
        /// <param name="material"></param>
        /// <returns></returns> 
        public HostObjAttributes CreateNewPanelSection(string name, double thickness, string category, Material material)
        {
            // Returns null when the category has no pattern. If Duplicate or AdjustThickness
            // throws, the unchanged pattern is returned instead.
            HostObjAttributes panelSectionPattern = GetPatternPanelSection(category);
            if (panelSectionPattern == null)
            {
                return null;
            }

            HostObjAttributes res = null;
            try
            {
                res = panelSectionPattern.Duplicate(name) as HostObjAttributes;
                AdjustThickness(res, thickness, material);
            }
            catch
            {
                res = panelSectionPattern;
            }
            return res;
        }
        #endregion

        #region Pattern panel sections
        private HostObjAttributes GetPatternPanelSection(string category)
        {
            // Any category other than Floors yields a wall pattern.
            if (category == CategoryFloors)
            {
                return GetPatternFloor();
            }
            return GetPatternWall();
        }

        /// <summary>
        /// Return the default floor or null if no floor exists
        /// </summary>
        /// <returns></returns>
        private HostObjAttributes GetPatternFloor()
        {
            Dictionary<int, Element> floors = GetFamilies(CategoryFloors);
            if (floors.Count == 0)
            {
                return null;
            }
            // The cast gives null when no candidate was found, and the first floor type in
            // dictionary order is used instead.
            FloorType floor = FindBestPanelSectionCandidate(floors.Values.ToList()) as FloorType;
            if (floor != null)
                return floor;
            
            // Search independently from the thickness it is or non a foundation slab
            if (floors.Count > 0)
            {
                return floors.Values.First() as HostObjAttributes;
            }
            return null;
        }

        /// <summary>
        /// Return the default wall or null if no wall exists
        /// </summary>
        /// <returns></returns>
        private HostObjAttributes GetPatternWall()
        {
            Dictionary<int, Element> walls = GetFamilies(CategoryWalls);
            if (walls.Count == 0)
            {
                return null;
            }
            WallType wall = FindBestPanelSectionCandidate(walls.Values.ToList()) as WallType;
            if (wall != null)
                return wall;
            // Same fallback as for floors: the first wall type in dictionary order.
            return walls.Values.First() as HostObjAttributes;
        }

        /// <summary>
        /// Ranks panel types in three tiers. The first element with a single non-deck structural
        /// layer wins at once. Otherwise the last element whose several structural layers include
        /// exactly one Structure layer wins. Otherwise the last element with any structural layer
        /// wins. Null means none qualified.
        /// </summary>
        private  HostObjAttributes FindBestPanelSectionCandidate(List<Element> elems)
        {
            HostObjAttributes candidateWith1 = null;
            HostObjAttributes candidateWith1_2 = null;
            HostObjAttributes candidateWhatEver = null;
            foreach (Element elem in elems)
            {
                if (elem is FloorType)
                {
                    FloorType floorType = elem as FloorType;
                    // Foundation slabs are never candidates; for walls, only the Basic kind is
                    // considered.
                    if (!floorType.IsFoundationSlab)
                    {
                        List<CompoundStructureLayer> layers =  GetStructuralLayers(floorType);
                        if (layers.Count >= 1)
                        {
                            candidateWhatEver = floorType;
                            // A single non-deck layer wins and stops the search. A single deck
                            // layer skips the second tier for that element, but it remains the
                            // fallback candidate.
                            if (layers.Count == 1)
                            {
                                if (layers[0].Function != MaterialFunctionAssignment.StructuralDeck)
                                {
                                    candidateWith1 = floorType;
                                    break;
                                }
                                else
                                {
                                    continue;
                                }
                            }
                            // Example: Structure + StructuralDeck has one Structure layer and
                            // becomes a second-tier candidate; Structure + Structure does not.
                            if (layers.Where(f => f.Function == MaterialFunctionAssignment.Structure).Count() == 1)
                            {
                                candidateWith1_2 = floorType;
                            }
                        }
                    }
                }
                else if (elem is WallType)
                {
                    WallType wallType = elem as WallType;
                    if (wallType.Kind == WallKind.Basic)
                    {
                        List<CompoundStructureLayer> layers = GetStructuralLayers(wallType);
                        if (layers.Count >= 1)
                        {
                            candidateWhatEver = wallType;
                            if (layers.Count == 1)
                            {

                                if (layers[0].Function != MaterialFunctionAssignment.StructuralDeck)
                                {
                                    candidateWith1 = wallType;
                                    break;
                                }
                                else
                                {
                                    continue;
                                }
                            }

                            if (layers.Where(f => f.Function == MaterialFunctionAssignment.Structure).Count() == 1)
                            {
                                candidateWith1_2 = wallType;
                            }
                        }
                    }
                }
            }
            // Tier order: a single structural layer, then exactly one Structure layer, then any
            // structural layer.
            if (candidateWith1 == null)
            {
                if (candidateWith1_2 == null)
                {
                    return candidateWhatEver;
                }
                else
                {
                    return candidateWith1_2;
                }
            }
            return candidateWith1;
        }
        #endregion

        #region Initial collection
        /// <summary>
        /// Asociates sections in smx file with revit sections an
        /// material in smx and revit file
        /// </summary>
        public void SetInitialSMXFamilies()
        {
    
            // Must run before the export calls to AddSection, AddMaterial and AddPanelSection. It
            // replaces any earlier sets with the model's current ids.
            _InitialSectionsSMX = new HashSet<int>(RevitExporter.CurrentModelSMX.Data.Sections.Select(b => b.Id));
            _InitialMaterialsSMX = new HashSet<int>(RevitExporter.CurrentModelSMX.Data.Materials.Select(b => b.Id));
            _InitialPanelSectionsSMX = new HashSet<int>(RevitExporter.CurrentModelSMX.Data.PanelSections.Select(b => b.Id));
        }

        /// <summary>
        /// Remove all sections and materials that have not be passed to the revit file. 
        /// </summary>
        public void RemoveNotUsedSMXFamilies()
        {
            // Removes the ids still left in the sets, which are the entries present before the
            // export that no Revit element rebuilt.
            RevitExporter.CurrentModelSMX.Data.RemoveSections(_InitialSectionsSMX);
            RevitExporter.CurrentModelSMX.Data.RemoveMaterials(_InitialMaterialsSMX);
            RevitExporter.CurrentModelSMX.Data.RemovePanelSections(_InitialPanelSectionsSMX);
        }

        #endregion

        #region Dictionary<int, Element> _FamiliesInProject  and Dictionary<int, Element> _MappedImportedElements

        private Dictionary<int, Element> GetFamilies(string category)
        {
            // Null for unknown categories; every caller in this class passes one of the five
            // constants.
            if (_FamiliesInProject.ContainsKey(category))
            {
                return _FamiliesInProject[category];
            }
            return null;
        }

        private Dictionary<int, Element> GetMappedImported(string category)
        {
            // Never returns null: a missing category gets an empty dictionary that is stored for
            // later calls.
            if (_MappedImportedElements.ContainsKey(category))
            {
                return _MappedImportedElements[category];
            }
            Dictionary<int, Element> dict = new Dictionary<int, Element>();
            _MappedImportedElements.Add(category, dict);
            return dict;
        }

        /// <summary>
        /// Get the Element corresponding to the smx Id
        /// </summary>
        /// <param name="smxId"></param>
        /// <param name="category"></param>
        /// <returns></returns>
        private Element GetMappedImportedElement(int smxId, string category)
        {
            Dictionary<int, Element> map = GetMappedImported(category);
            if (map.ContainsKey(smxId))
            {
                return map[smxId];
            }
            return null;
        }

        private void AddMappedImportedElement(int smxId, Element rvtElem, string category)
        {
            Dictionary<int, Element> map = GetMappedImported(category);
            // The first mapping for an SMX id is kept and later ones are ignored.
            if (!map.ContainsKey(smxId))
            {
                map.Add(smxId, rvtElem);
            }
        }


        /// <summary>
        /// Look for a family symbol in the defined families for the category 
        /// </summary>
        /// <param name="category"></param>
        /// <param name="element"></param>
        /// <returns></returns>
        public Element GetFamily(string category, string element)
        {
            // Case-insensitive comparison; returns the first match in dictionary order, or null
            // for an unknown category or no match.
            Dictionary<int, Element> families = GetFamilies(category);
            if (families != null)
            {
                foreach (Element fam in families.Values)
                {
                    if (string.Compare(fam.Name, element, true) == 0)
                    {
                        return fam;
                    }
                }
            }
            return null;
        }

        public Element GetFamily(string category, int revitId)
        {
            // Looks only among the construction-time types, plus the panel types AddPanelSection
            // added later.
            Dictionary<int, Element> families = GetFamilies(category);
            if (families != null && families.ContainsKey(revitId))
            {
                return families[revitId];
            }
            else
            {
                return null;
            }
        }

        public void SetMaterialParameter(Material material, Autodesk.Revit.DB.Element elem)
        {
            // Sets the first material-typed parameter of the element; an element without one is
            // left unchanged.
            Parameter param = GetMaterialParameter(elem);
            if (param != null)
            {
                param.Set(material.Id);
            }
        }



        private Material GetMaterialOfElement(Element elem)
        {
            // Resolution order: the element's own material parameter, then its type's, then its
            // category's material. Null when all three give nothing.
            Material material = null;
            Parameter matParameter = GetMaterialParameter(elem);
            if (matParameter != null)
            {
                ElementId parameterValue = matParameter.AsElementId();
                material = RevitAccess.RevitDocument.GetElement(parameterValue) as Material;
                if (material != null) { return material; };
            }
            ElementId typeId = elem.GetTypeId();
            // The recursion onto the type stops once an element reports no valid type id.
            if (typeId != null && typeId != ElementId.InvalidElementId)
            {
                Element type = RevitAccess.RevitDocument.GetElement(typeId);
                if (type != null)
                {
                    Material aMaterial = GetMaterialOfElement(type);
                    if (aMaterial != null)
                        return aMaterial;
                }
            }

            if (elem.Category != null)
                material = elem.Category.Material;

            return material;
        }

        /// <summary>
        /// Return the material parameter of the element if has one or null if not
        /// </summary>
        /// <param name="elem"></param>
        /// <returns></returns>
        private Parameter GetMaterialParameter(Element elem)
        {
            // Returns the first parameter whose data type is a material reference, in the order
            // the ParameterSet enumerates.
            ParameterSet paramenters = elem.Parameters;
            foreach (Parameter par in paramenters)
            {
                if (par.Definition.GetDataType()  == SpecTypeId.Reference.Material) { return par; }
            }
            return null;
        }
        #endregion

        #region Utility section methods
        internal REXFamilyType_ParamSection GetParamSection(FamilyInstance familyInstance)
        {
            // Null when the converter's result is not a parametric-section description.
            return _ConverterRVT.GetFamily(familyInstance, ECategoryType.Category_ParamSection) as REXFamilyType_ParamSection;
        }

        
        #endregion

        #region Section from Revit
        private SectionType GetSectionType(ESectionType sectionType)
        {
            // The two overloads map between the enumerations through Objects.GetEnumType; export
            // uses this one and import uses the other.
            return (SectionType)Objects.GetEnumType(sectionType, typeof(ESectionType), typeof(SectionType));
        }

        private ESectionType GetSectionType(SectionType sectionType)
        {
            return (ESectionType)Objects.GetEnumType(sectionType, typeof(SectionType), typeof(ESectionType));
        }

        /// <summary>
        /// Return the FamilySymbol of the element, even when the given  element is a FamilySymbol
        /// </summary>
        /// <returns></returns>
        private FamilySymbol GetFamilySymbol(Element elem)
        {
            // A FamilySymbol is returned as it is, an instance gives its Symbol, and anything else
            // gives null.
            FamilySymbol symbol = elem as FamilySymbol;
            FamilyInstance instance = elem as FamilyInstance;
            if (instance != null)
            {
                symbol = instance.Symbol;
            }
            return symbol;
        }

        private MaterialType GetMaterialTypeOfSection(Element elem)
        {
            FamilySymbol symbol = GetFamilySymbol(elem);
            StructuralMaterialType matRVT = StructuralMaterialType.Undefined;
            if (symbol != null)
            {
                // Read from the family, not the symbol, so all types of one family share the
                // material type.
                Parameter matType = symbol.Family.get_Parameter(BuiltInParameter.STRUCTURAL_FAMILY_PARAMETER_STRUCTURAL_MATERIAL_TYPE);
                if (matType != null)
                {
                    matRVT = (StructuralMaterialType)matType.AsInteger();
                }
                else
                {
                    // A symbol without the parameter gives Undefined, while a null symbol reaches
                    // the same result through the Undefined mapping below.
                    return MaterialType.Undefined; // Se excluyen los que no tienen materialtype
                }
            }
            return GetMaterialSMX(matRVT);
        }

        private MaterialType GetMaterialSMX(StructuralMaterialType matRvt)
        {
            // Goes through the EMaterial mapping, so PrecastConcrete becomes Concrete and Other
            // becomes Aluminium.
            return GetMaterialSMX(GetMaterialCG(matRvt));
        }
        private MaterialType GetMaterialSMX(EMaterial mat)
        {
            switch (mat)
            {
                case EMaterial.Wood:
                    return MaterialType.Wood;
                case EMaterial.Concrete:
                    return MaterialType.Concrete;
                case EMaterial.Steel:
                    return MaterialType.Steel;
                case EMaterial.Aluminium:
                    return MaterialType.Aluminium;
                default:
                    return MaterialType.Undefined;
            }
        }

        
        private EMaterial GetMaterialCG(StructuralMaterialType matRvt)
        {
            switch (matRvt)
            {
                case StructuralMaterialType.Concrete:
                case StructuralMaterialType.PrecastConcrete:
                    return EMaterial.Concrete;
                case StructuralMaterialType.Steel:
                    return EMaterial.Steel;
                case StructuralMaterialType.Wood:
                    return EMaterial.Wood;
                // Other maps to Aluminium, and GetMaterialRVT maps Aluminium back to Other, so
                // Other survives a round trip while PrecastConcrete comes back as Concrete.
                case StructuralMaterialType.Other:
                    return EMaterial.Aluminium;
                default:
                    return EMaterial.Undefined;
            }
        }

        private EMaterial GetMaterialCG(MaterialType mat)
        {
            switch (mat)
            {
                case MaterialType.Wood:
                    return EMaterial.Wood;
                case MaterialType.Concrete:
                    return EMaterial.Concrete;
                case MaterialType.Steel:
                    return EMaterial.Steel;
                case MaterialType.Aluminium:
                    return EMaterial.Aluminium;
                default:
                    return EMaterial.Undefined;
            }
        }

        private StructuralMaterialType GetMaterialRVT(EMaterial mat)
        {
            // Inverse of GetMaterialCG(StructuralMaterialType) except for PrecastConcrete, which
            // cannot come back.
            switch (mat)
            {
                case EMaterial.Wood:
                    return StructuralMaterialType.Wood;
                case EMaterial.Concrete:
                    return StructuralMaterialType.Concrete;
                case EMaterial.Steel:
                    return StructuralMaterialType.Steel;
                case EMaterial.Aluminium:
                    return StructuralMaterialType.Other;
                default:
                    return StructuralMaterialType.Undefined;
            }
        }
        #endregion

        #region Access Family Data

        public List<FamilySymbol> FamilySymbolsForColumns
        {
            get
            {
                // Filters by the category's name string, unlike the constructor, which compares
                // built-in category ids.
                return FamilySymbols.Where(f => (f.Family.FamilyCategory.Name == "Structural Columns")).ToList();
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
                // Builds a new list on each access from every symbol id of every family; ids that
                // do not resolve to a FamilySymbol are skipped.
                List<FamilySymbol> res = new List<FamilySymbol>();
                foreach (Family f in Families)
                {
                    ISet<ElementId> ids = f.GetFamilySymbolIds();
                    foreach (ElementId id in ids)
                    {
                        Element elem = RevitAccess.RevitDocument.GetElement(id);
                        FamilySymbol famSym = elem as FamilySymbol;
                        if (famSym != null)
                        {
                            res.Add(famSym);
                        }
                    }
                }
                return res;
            }
        }

        protected List<Family> Families
        {
            get
            {
                // Queried again on each access through GetAllElementsOfType; nothing is cached.
                return GetAllElementsOfType<Family>();
            }
        }
        #endregion Access FamilyData
    }
}
