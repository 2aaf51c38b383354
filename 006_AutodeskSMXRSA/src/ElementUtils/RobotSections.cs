/*
 * Translates bar cross-sections both ways between SMX section objects and RSA bar-section labels,
 * and builds REX family types from RSA labels. On import, EnsureRsaSectionLabel tries the cheapest
 * source first. It checks the session's SectionsMap, then looks for an existing label whose name
 * (and, for parametric sections, shape) matches, and only then creates a label, either from an RSA
 * section database or by writing parametric geometry. Any non-empty label name it settles on is
 * written back into SectionsMap. On export, CreateSmxSection asks GetCGFamilyType for a database
 * family or, failing that, a parametric family filled from the label's geometry, and turns the
 * result into a SectionDB, SectionParam, SectionParamTapered or placeholder Section.
 * InitContentGenerator must run before any export call, because the family converter field is only
 * assigned there.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RobotOM;
using Autodesk.SMX.Core.Schema;
using REX.ContentGenerator.Families;
using REX.ContentGenerator.Converters;
using Autodesk.SMX.Core;
using Autodesk.SMX.RSA.Utils.LogConsole;
using Autodesk.SMX.Core.Utils;
using Schema = Autodesk.SMX.Core.Schema;

namespace Autodesk.SMX.RSA.ElementUtils
{
    /// <summary>
    /// Keeps only one piece of state of its own: the REX family converter field, which stays null
    /// until InitContentGenerator runs. Everything else it touches comes through the base class:
    /// Import.Structure.Labels for label creation and lookup, Import.SessionData.SectionsMap for
    /// the SMX-to-RSA label cache, Import.RobotAccess for project preferences, and
    /// _strategy.Structure for shape reads.
    /// </summary>
    internal class RobotSections : RobotBaseUtil
    {
		// Api
		REXFamilyConverter TheREXFamilyConverter;

        /// <summary>
        /// Only forwards the strategy to the base class. No converter is created here, so a freshly
        /// built instance cannot serve GetCGFamilyType or the directory helpers until
        /// InitContentGenerator has been called.
        /// </summary>
        public RobotSections(SMXStrategy strategy) : base(strategy)
        {
        }

		/// <summary>
		/// Creates the converter that GetCGFamilyType, GetDataProfPath and GetDataUserPath
		/// dereference; calling any of those first fails on the null field. A second call replaces
		/// the converter with a new instance carrying the same fixed settings, so nothing from an
		/// earlier one is kept.
		/// </summary>
		internal void InitContentGenerator()
		{
			TheREXFamilyConverter = new REXFamilyConverter(); 

			// All converter settings are fixed here and never changed elsewhere in this class, so
			// every database and template lookup made by GetCGFamilyType runs with the same access
			// mode and flags.
			TheREXFamilyConverter.Settings.DatabaseAccess = EDBAccess.eRDB;

			// Multi-search is turned off while multithreading, releasing the database after each
			// action and user-database support are turned on. The user-directory lookups in
			// GetCGFamilyType go through this same converter and so run under these flags.
			TheREXFamilyConverter.Settings.MultiSearch = false;
			TheREXFamilyConverter.Settings.MultiThread = true;
			TheREXFamilyConverter.Settings.ReleaseDBAfterEachAction = true;
			TheREXFamilyConverter.Settings.SupportUserDatabases = true;
		}

		/// <summary>
		/// Returns the RSA bar-section label name to assign for an SMX section on a bar of the
		/// given structural type. Three sources are tried in order: the session map, a matching
		/// label already in the model, and a newly created label. A non-empty answer is cached
		/// under the section Id, so later bars using the same section, and for concrete rectangle
		/// or T sections the same structural type, are answered from the map at once.
		/// </summary>
		internal string EnsureRsaSectionLabel(Section smxSection, BarStructuralType smxStructuralType)
        {
			// This empty start value does not survive: both lookups assign it through their out
			// parameters, and a failed name search leaves it null. When no label is found or
			// created, the method therefore returns null rather than "".
			string answerRsaSectionLabelName = "";
            // A map hit returns immediately and skips both the name search and any label creation.
            // The key it uses is built by GetMappedRsaSectionFor, which adds the structural type
            // only for the sections IsRsaSectionDependantOnBarStructuralType selects.
            if (GetMappedRsaSectionFor(smxSection, smxStructuralType, out answerRsaSectionLabelName)) return answerRsaSectionLabelName;

            // A match found here is reused as it stands. For non-parametric sections the match
            // rests on the name alone, so a model label with the same name but different geometry
            // is still taken.
            if (!FindRsaSectionWhichMatchesSmxSection(smxSection, smxStructuralType, out answerRsaSectionLabelName))
            {
                // Database sections are built from RSA section databases.
                // CreateNewRsaSectionDBLabel returns the proposed name even when every attempt
                // failed, so the name is accepted only if a label with it really exists
                // afterwards.
                if (smxSection is SectionDB)
                {
                    string proposedLabelName = CreateNewRsaSectionDBLabel(smxSection);
                    // IsAvailable is used throughout this class as an existence test. Here it
                    // confirms that one of the database attempts actually stored a label under the
                    // SMX name.
                    if (Import.Structure.Labels.IsAvailable(IRobotLabelType.I_LT_BAR_SECTION, proposedLabelName))
                    {
                        answerRsaSectionLabelName = proposedLabelName;
                    }
                }
                else if (smxSection is SectionParam)
                {
                    // Parametric sections get a new label, renamed with a bracketed section-type
                    // suffix when the SMX name is taken. The existence check below catches the
                    // cases where Create returned null or CG2RSA_PRS rejected the type and
                    // material, since in both the label was never stored.
                    string proposedLabelName = CreateNewRsaSectionParamLabel(smxSection, smxStructuralType);
                    if (Import.Structure.Labels.IsAvailable(IRobotLabelType.I_LT_BAR_SECTION, proposedLabelName))
                    {
                        answerRsaSectionLabelName = proposedLabelName;
                    }
                }
            }

            // Only a non-empty name is cached. A section that could not be resolved therefore goes
            // through the full search and creation again on its next call instead of being
            // remembered as a failure.
            if (answerRsaSectionLabelName != null && answerRsaSectionLabelName != "") 
				SetMappedRsaSectionFor(smxSection, smxStructuralType, answerRsaSectionLabelName);
            return answerRsaSectionLabelName;
        }

        /// <summary>
        /// For a SectionParam the work is delegated to the label-list search, which also checks
        /// shapes. Every other section kind is matched only through the map's ByRsaLabel index,
        /// keyed by label name, and the first entry's label name is taken. Labels that are in the
        /// model but were never added to the map, for example when AddExistingRsaSectionsToMap was
        /// not called, cannot be found this way.
        /// </summary>
        private bool FindRsaSectionWhichMatchesSmxSection(Section section, BarStructuralType structuralType, out string rsaSectionLabelName)
        {
            if (section is SectionParam) return FindRsaSectionWhichMatchesSmxSectionParam((SectionParam)section, structuralType, out rsaSectionLabelName);

            // For all other we look after rsa section which have the same Name. It is imperfect, we can not gurantee that this section is truly the same
            rsaSectionLabelName = null;
            var sessionData = Import.SessionData;
            // The key is checked before the indexer is read, so the indexer below only runs for a
            // name already present in ByRsaLabel.
            if (sessionData.SectionsMap.ByRsaLabel.ContainsKey(section.Name))
            {
                IEnumerable<SectionsMapElem> matchingSecionMap = sessionData.SectionsMap.ByRsaLabel[section.Name];
                // An entry whose list is empty leaves the out value null, and the method then
                // reports no match. With several entries under one name, the first in enumeration
                // order wins.
                if (matchingSecionMap.Count() > 0) rsaSectionLabelName = matchingSecionMap.First().RsaSectionLabelName;
            }
            return (rsaSectionLabelName != null);
        }

        /// <summary>
        /// Searches the model's current bar-section label names rather than the session map, so
        /// labels created earlier in this session are seen as well. A label matches when, after
        /// StripRMSectionLabelGeom, it equals the SMX name and CompareSectionGeomType accepts its
        /// shape; the first such label wins. Example: SMX name "B30" matches both "B30" and "B30
        /// [Rectangular1]", because the bracketed suffix is stripped before comparison.
        /// </summary>
        private bool FindRsaSectionWhichMatchesSmxSectionParam(SectionParam sectionParam, BarStructuralType structuralType, out string rsaSectionLabelName)
        {
            rsaSectionLabelName = null;
			_ = Import.SessionData;

			string proposedLabelName = sectionParam.Name;
			// Takes a fresh snapshot of the label names on each call. This costs one full name
			// list per parametric section, but it keeps up with labels added by
			// CreateNewRsaSectionParamLabel.
			IEnumerable<string> allLabels = RobotNamesArray2Enumerable(Import.Structure.Labels.GetAvailableNames(IRobotLabelType.I_LT_BAR_SECTION));
			// The Where filter is lazy, so names are stripped and compared one at a time and the
			// work stops at the break below. Comparison is exact and case-sensitive after
			// stripping and trimming.
			foreach (string existingSectionName in allLabels.Where(s => StripRMSectionLabelGeom(s) == proposedLabelName))
            {
                // A label whose shape is not in the comparable list is accepted on its name alone,
                // because CompareSectionGeomType returns true for it without looking at the SMX
                // type.
                if (CompareSectionGeomType(existingSectionName, sectionParam.SectionType))
				{
					rsaSectionLabelName = existingSectionName;
                    break;
                }
            }
            return (rsaSectionLabelName != null);
        }

        /// <summary>
        /// Returns true without any check when the label's shape is not in
        /// IsRMsectionCGcomparable's list, so database and unknown shapes match by name only.
        /// Otherwise the label's shape must appear among the candidates CG2RSA_ShapeTypes lists for
        /// the SMX type. Example: SMX Rectangular accepts USER_RECT, CONCR_COL_R, CONCR_BEAM and
        /// WOOD_RECT; Zako or Unknown yields an empty list and so rejects every comparable label.
        /// The shape is read once in each of the two calls.
        /// </summary>
        private bool CompareSectionGeomType(string sectionLabel, SectionType smxSectionType)
        {
            if (!IsRMsectionCGcomparable(sectionLabel)) return true;
            return CG2RSA_ShapeTypes(smxSectionType).Contains(GetRMSectionShape(sectionLabel));
        }

        /// <summary>
        /// Reads a label's shape through _strategy.Structure.Labels, not Import.Structure. A
        /// missing label, or data that is not bar-section data, gives I_BSST_UNKNOWN, which
        /// IsRMsectionCGcomparable classes as not comparable, so such labels match on name alone.
        /// </summary>
        private IRobotBarSectionShapeType GetRMSectionShape(string sectionLabel)
        {
            IRobotLabel label = ((RobotOM.IRobotLabelServer)_strategy.Structure.Labels)
                .Get(IRobotLabelType.I_LT_BAR_SECTION, sectionLabel);

            if (label == null) return IRobotBarSectionShapeType.I_BSST_UNKNOWN;
            IRobotBarSectionData data = label.Data as IRobotBarSectionData;
            if (data == null) return IRobotBarSectionShapeType.I_BSST_UNKNOWN;
            // ShapeType is read only after LoadFromDBase has been called with the label name. The
            // shape returned therefore comes from data loaded for that name rather than from
            // whatever the label object held before.
            data.LoadFromDBase(sectionLabel);
            return data.ShapeType;
        }


        /// <summary>
        /// Determines geometrical type which can be compared with SMX
        /// </summary>
        /// <param name="sectionLabel">RSA Section label</param>
        /// <returns>True if section can be compared against its geometry in SMX.</returns>
        private bool IsRMsectionCGcomparable(string sectionLabel)
        {
            // Lists the concrete, wood and user-defined parametric shapes, the only ones checked
            // against SMX geometry. Rolled shapes such as I_BSST_BOX, I_BSST_CHANNEL or
            // I_BSST_TUBE fall to default, and so do I_BSST_USER_BOX_3 and I_BSST_CONCR_BEAM_RECT,
            // even though RSA2CG_PRS exports them. Labels with any of these match on name only.
            IRobotBarSectionShapeType shapeType = GetRMSectionShape(sectionLabel);
            switch (shapeType)
            {
                case IRobotBarSectionShapeType.I_BSST_CONCR_COL_R:
                case IRobotBarSectionShapeType.I_BSST_CONCR_COL_T:
                case IRobotBarSectionShapeType.I_BSST_CONCR_COL_L:
                case IRobotBarSectionShapeType.I_BSST_CONCR_COL_Z:
                case IRobotBarSectionShapeType.I_BSST_CONCR_COL_P:
                case IRobotBarSectionShapeType.I_BSST_CONCR_COL_C:
                case IRobotBarSectionShapeType.I_BSST_CONCR_COL_HC:
                case IRobotBarSectionShapeType.I_BSST_CONCR_COL_QC:
                case IRobotBarSectionShapeType.I_BSST_CONCR_BEAM_I:
                case IRobotBarSectionShapeType.I_BSST_CONCR_BEAM:
                case IRobotBarSectionShapeType.I_BSST_CONCR_BEAM_T:
                case IRobotBarSectionShapeType.I_BSST_WOOD_RECT:
                case IRobotBarSectionShapeType.I_BSST_USER_I_BISYM:
                case IRobotBarSectionShapeType.I_BSST_USER_RECT:
                case IRobotBarSectionShapeType.I_BSST_USER_TUBE:
                case IRobotBarSectionShapeType.I_BSST_USER_BOX:
                case IRobotBarSectionShapeType.I_BSST_USER_I_MONOSYM:
                case IRobotBarSectionShapeType.I_BSST_USER_T_SHAPE:
                case IRobotBarSectionShapeType.I_BSST_USER_C_SHAPE:
                case IRobotBarSectionShapeType.I_BSST_USER_DRECT:
                case IRobotBarSectionShapeType.I_BSST_WOOD_CIRC:
                case IRobotBarSectionShapeType.I_BSST_USER_CIRC_FILLED:
                case IRobotBarSectionShapeType.I_BSST_USER_DBL_C:
                case IRobotBarSectionShapeType.I_BSST_USER_POLYGON:
                case IRobotBarSectionShapeType.I_BSST_USER_CROSS:
                    return true;
                default:
                    return false;
            }
        }

		/// <summary>
		/// Returns possible shapes of sections,
		/// which can be compared against the geometry in SMX
		/// </summary>
		/// <param name="smxSectionType">SMX Section geometry</param>
		/// <returns>Possible RSA Shape corresponding to SMX section</returns>
		IEnumerable<IRobotBarSectionShapeType> CG2RSA_ShapeTypes(Autodesk.SMX.Core.Schema.SectionType smxSectionType)
		{
			// Builds a new list on each call. Candidates overlap because several SMX types land on
			// the same RSA shape: USER_POLYGON serves both Polygon and PolygonHollow, CONCR_BEAM_I
			// both Box and IShapeDOUBLET, and CONCR_COL_T with CONCR_BEAM_T both TShape and
			// TSection.
			List<IRobotBarSectionShapeType> answ = new List<IRobotBarSectionShapeType>();
			// There is no HatSection case and no default. HatSection and any type not listed
			// therefore return an empty list, and a comparable label is then rejected for them.
			switch (smxSectionType)
			{
				case Autodesk.SMX.Core.Schema.SectionType.IShape:
					answ.Add(IRobotBarSectionShapeType.I_BSST_USER_I_BISYM);
					break;
				case Autodesk.SMX.Core.Schema.SectionType.Double_C:
					answ.Add(IRobotBarSectionShapeType.I_BSST_USER_DBL_C);
					break;
				case Autodesk.SMX.Core.Schema.SectionType.CSection:
					answ.Add(IRobotBarSectionShapeType.I_BSST_USER_C_SHAPE);
					break;
				case Autodesk.SMX.Core.Schema.SectionType.Cross:
					answ.Add(IRobotBarSectionShapeType.I_BSST_USER_CROSS);
					break;
				case Autodesk.SMX.Core.Schema.SectionType.DoubleRectangular:
					answ.Add(IRobotBarSectionShapeType.I_BSST_USER_DRECT);
					break;
				// Box also accepts CONCR_BEAM_I because CG2RSA_PRS writes a concrete Box as a
				// concrete I-beam shape rather than a box.
				case Autodesk.SMX.Core.Schema.SectionType.Box:
					answ.Add(IRobotBarSectionShapeType.I_BSST_USER_BOX);
					answ.Add(IRobotBarSectionShapeType.I_BSST_CONCR_BEAM_I);
					break;
				// IShapeDOUBLET likewise accepts CONCR_BEAM_I, the shape CG2RSA_PRS uses for the
				// concrete variant.
				case Autodesk.SMX.Core.Schema.SectionType.IShapeDOUBLET:
					answ.Add(IRobotBarSectionShapeType.I_BSST_USER_I_MONOSYM);
					answ.Add(IRobotBarSectionShapeType.I_BSST_CONCR_BEAM_I);
					break;
				case Autodesk.SMX.Core.Schema.SectionType.L_section:
					answ.Add(IRobotBarSectionShapeType.I_BSST_CONCR_COL_L);
					break;
				// Polygon accepts the steel user polygon and the concrete polygon column, the two
				// shapes CG2RSA_PRS may write for it depending on material.
				case Autodesk.SMX.Core.Schema.SectionType.Polygon:
					answ.Add(IRobotBarSectionShapeType.I_BSST_USER_POLYGON);
					answ.Add(IRobotBarSectionShapeType.I_BSST_CONCR_COL_P);
					break;
				case Autodesk.SMX.Core.Schema.SectionType.PolygonHollow:
					answ.Add(IRobotBarSectionShapeType.I_BSST_USER_POLYGON);
					break;
				// Rectangular lists every shape CG2RSA_PRS can give it: USER_RECT for S235,
				// CONCR_COL_R or CONCR_BEAM for concrete depending on the bar's structural type,
				// and WOOD_RECT for material R.
				case Autodesk.SMX.Core.Schema.SectionType.Rectangular:
					answ.Add(IRobotBarSectionShapeType.I_BSST_USER_RECT);
					answ.Add(IRobotBarSectionShapeType.I_BSST_CONCR_COL_R);
					answ.Add(IRobotBarSectionShapeType.I_BSST_CONCR_BEAM);
					answ.Add(IRobotBarSectionShapeType.I_BSST_WOOD_RECT);
					break;
				// RBRectangular shares USER_RECT with steel Rectangular. A label created for one
				// can therefore be matched by name for the other, since this check cannot tell
				// them apart.
				case Autodesk.SMX.Core.Schema.SectionType.RBRectangular:
					answ.Add(IRobotBarSectionShapeType.I_BSST_USER_RECT);
					break;
				case Autodesk.SMX.Core.Schema.SectionType.Circular:
					answ.Add(IRobotBarSectionShapeType.I_BSST_USER_CIRC_FILLED);
					answ.Add(IRobotBarSectionShapeType.I_BSST_CONCR_COL_C);
					answ.Add(IRobotBarSectionShapeType.I_BSST_WOOD_CIRC);
					break;
				case Autodesk.SMX.Core.Schema.SectionType.U_180:
					answ.Add(IRobotBarSectionShapeType.I_BSST_CONCR_COL_HC);
					break;
				case Autodesk.SMX.Core.Schema.SectionType.U_90:
					answ.Add(IRobotBarSectionShapeType.I_BSST_CONCR_COL_QC);
					break;
				// TShape accepts the steel user T and both concrete T shapes, because a concrete
				// TShape becomes a column or beam T according to structural type.
				case Autodesk.SMX.Core.Schema.SectionType.TShape:
					answ.Add(IRobotBarSectionShapeType.I_BSST_USER_T_SHAPE);
					answ.Add(IRobotBarSectionShapeType.I_BSST_CONCR_COL_T);
					answ.Add(IRobotBarSectionShapeType.I_BSST_CONCR_BEAM_T);
					break;
				case Autodesk.SMX.Core.Schema.SectionType.TSection:
					answ.Add(IRobotBarSectionShapeType.I_BSST_CONCR_COL_T);
					answ.Add(IRobotBarSectionShapeType.I_BSST_CONCR_BEAM_T);
					break;
				case Autodesk.SMX.Core.Schema.SectionType.CHS:
					answ.Add(IRobotBarSectionShapeType.I_BSST_USER_TUBE);
					break;
				case Autodesk.SMX.Core.Schema.SectionType.Z_section:
					answ.Add(IRobotBarSectionShapeType.I_BSST_CONCR_COL_Z);
					break;
				// Zako and Unknown leave the list empty, so CompareSectionGeomType rejects any
				// comparable label for them.
				case Autodesk.SMX.Core.Schema.SectionType.Zako:
					break;
				case Autodesk.SMX.Core.Schema.SectionType.Unknown:
					break;
			}
			return answ;
		}

		/// <summary>
		/// Removes a leading "[UNKNOWN] " and then deletes everything from the first "[" that has a
		/// later "]" through to the end, and trims. Example: "[UNKNOWN] HEA 200 [IShape2] x"
		/// becomes "HEA 200 [IShape2] x", then "HEA 200 ", then "HEA 200". A "[" with no "]" after
		/// it is left in place.
		/// </summary>
		private string StripRMSectionLabelGeom(string sectionLabel)
        {
            return System.Text.RegularExpressions.Regex.Replace(SectionFilterSubstituteName(sectionLabel), @"(\[.*?\].*)", "").Trim();
        }


        /// <summary>
        /// Fix for the section names which were filtered
        /// </summary>
        /// <param name="sectionLabel">Section name to filter</param>
        /// <returns>Unfiltered or original section name</returns>
        private string SectionFilterSubstituteName(string sectionLabel)
        {
            // Filtrowanie sekcji o nazwie ktora zaczyna sie od "[UNKNOWN] "
            string prefix = "[UNKNOWN] ";
            // IndexOf returning 0 is a prefix test, and only one leading copy is removed. A null
            // label throws here. Example: "[UNKNOWN] [UNKNOWN] A" becomes "[UNKNOWN] A", which the
            // regex in StripRMSectionLabelGeom then reduces to an empty string.
            if (sectionLabel.IndexOf(prefix) == 0)
            {
                return sectionLabel.Substring(prefix.Length);
            }
            return sectionLabel;
        }

        /// <summary>
        /// Caches the label under the SMX section Id. Only concrete Rectangular, TShape and
        /// TSection parametric sections are keyed with the bar's structural type, because
        /// CG2RSA_PRS writes them as column or beam shapes depending on it. Every other section is
        /// keyed with Unknown, so one cached label serves all bars using it.
        /// </summary>
        private void SetMappedRsaSectionFor(Section section, BarStructuralType structuralType, string rsaSectionLabelName)
        {
			// SMX Section (PARAM) dependds on section type. Section geometry changes according to input from SMX
			SessionData sessionData = Import.SessionData;
            BarStructuralType structuralTypeSetter = BarStructuralType.Unknown;
            if (IsRsaSectionDependantOnBarStructuralType(section)) structuralTypeSetter = structuralType;
            sessionData.SectionsMap.AddMap(section.Id, structuralTypeSetter, rsaSectionLabelName);
        }

        /// <summary>
        /// Must build exactly the same key as SetMappedRsaSectionFor. If the two disagree, cached
        /// labels are never found and every call falls through to searching and creating again.
        /// </summary>
        private bool GetMappedRsaSectionFor(Section section, BarStructuralType structuralType, out string rsaSectionLabelName)
        {
            SessionData sessionData = Import.SessionData;
            BarStructuralType structuralTypeGetter = BarStructuralType.Unknown;
            if (IsRsaSectionDependantOnBarStructuralType(section)) structuralTypeGetter = structuralType;
            rsaSectionLabelName = "";
            return sessionData.SectionsMap.TryGetBySmx(section.Id, structuralTypeGetter, out rsaSectionLabelName);
        }

        /// <summary>
        /// Returns true only for SectionParam instances of type Rectangular, TShape or TSection
        /// with material C, the combinations whose RSA shape depends on Column versus other bar
        /// types. Steel, wood, other shapes and any non-parametric section return false and share a
        /// single map entry per Id.
        /// </summary>
        private bool IsRsaSectionDependantOnBarStructuralType(Section section)
        {
            if (!(section is SectionParam)) return false;
            SectionParam sectionParam = (SectionParam)section;
            if (sectionParam.SectionType == Schema.SectionType.Rectangular && sectionParam.MaterialType == MaterialType.C) return true;
            if (sectionParam.SectionType == Schema.SectionType.TShape && sectionParam.MaterialType == MaterialType.C) return true;
            if (sectionParam.SectionType == Schema.SectionType.TSection && sectionParam.MaterialType == MaterialType.C) return true;
            return false;
        }

        /// <summary>
        /// Creates param section corresponding to param section
        /// </summary>
        /// <param name="section">SectionParam to convert</param>
        /// <returns>RSA Label which refers to new param section</returns>
        private string CreateNewRsaSectionParamLabel(Section section, BarStructuralType structuralType)
        {
            // The cast throws for anything other than a SectionParam, so callers must check the
            // type first, as EnsureRsaSectionLabel does. Only Zako is turned into a cable label;
            // every other type becomes a bar-section label.
            SectionParam sectionParam = (SectionParam)section;
            string proposedLabelName = sectionParam.Name;
            IRobotLabelType labelType = SmxSectionType2LabelType(sectionParam.SectionType);
            bool isLabelTypeCable = labelType == IRobotLabelType.I_LT_BAR_CABLE;

			// While the name is taken, the stripped base name plus the SMX section type in
			// brackets is tried, with a counter from 1 after the first retry. Example for
			// Rectangular "B30": "B30" taken, then "B30 [Rectangular]" taken, then "B30
			// [Rectangular1]", then "B30 [Rectangular2]". Stripping first stops suffixes from
			// stacking.
			int ite = 0;
			while (Import.Structure.Labels.IsAvailable(labelType, proposedLabelName))
			{
				proposedLabelName = StripRMSectionLabelGeom(proposedLabelName) + " [" + sectionParam.SectionType.ToString() + (ite == 0 ? "" : ite.ToString()) + "]";
				ite++;
			}

			// Create may return null. Nothing is then filled or stored, yet the proposed name is
			// still returned, which is why EnsureRsaSectionLabel checks again that the label
			// exists.
			IRobotLabel newLabel = Import.Structure.Labels.Create(labelType, proposedLabelName);

			if (newLabel != null)
            {
                RobotBarCableData cableData = null;
                RobotBarSectionData labelData = null;
                // Exactly one of the two data objects is set, matching the label type. CG2RSA_PRS
                // must only touch the one its SMX type uses: the cable object for Zako, the
                // section object for everything else.
                if (isLabelTypeCable) cableData = (RobotBarCableData)newLabel.Data;
				else labelData = (RobotBarSectionData)newLabel.Data;
                // The label is stored only when the geometry was written. An unsupported
                // combination of type and material, such as a steel U_180, leaves the created
                // label unstored and invisible to the existence check.
                if (CG2RSA_PRS(labelData, cableData, sectionParam, structuralType))
                {
                    if (isLabelTypeCable) cableData.MaterialName = sectionParam.MaterialType.ToString();
                    else
                    {
                        // CalcNonstdGeometry is called on every converted bar section before its
                        // material name is set and before Store. This includes concrete shapes
                        // that were written through Concrete values rather than nonstandard
                        // entries.
                        labelData.CalcNonstdGeometry();
                        // The material name is the SMX MaterialType enum name, for example "S235",
                        // "C" or "R", passed unchanged as the RSA material name.
                        labelData.MaterialName = sectionParam.MaterialType.ToString();
                    }

					Import.Structure.Labels.Store(newLabel);
                }
            }
            return proposedLabelName;
        }

        /// <summary>
        /// Only Zako maps to a cable label. The value decides both which label kind Create makes
        /// and which data object CreateNewRsaSectionParamLabel casts.
        /// </summary>
        private IRobotLabelType SmxSectionType2LabelType(Autodesk.SMX.Core.Schema.SectionType sectionType)
        {
            if (sectionType == Autodesk.SMX.Core.Schema.SectionType.Zako) return IRobotLabelType.I_LT_BAR_CABLE;
            return IRobotLabelType.I_LT_BAR_SECTION;
        }

        /// <summary>
		/// Writes the geometry of an SMX parametric section into a robot section or cable definition
		/// </summary>
		/// <param name="barSectionData">Robot section data to fill</param>
		/// <param name="barCableData">Robot cable data to fill</param>
		/// <param name="paramSection">SMX parametric section</param>
		/// <param name="structuralType">Structural type of the bar using the section</param>
		/// <returns>True if successfully converted, False otherwise</returns>
		private bool CG2RSA_PRS(RobotBarSectionData barSectionData, RobotBarCableData barCableData, SectionParam paramSection, BarStructuralType structuralType)
        {
            // Tapering is detected by runtime type. A plain SectionParam never gets a second
            // nonstandard entry, which later lets RSA2CG_PRS read NonstdCount == 2 as tapered.
            SectionParamTapered taperedSection = (paramSection is SectionParamTapered) ? (SectionParamTapered)paramSection : null;
            bool converted = false;
            switch (paramSection.SectionType)
            {
                // IShape converts only for S235. h, b, tw and tf go straight to the I_H, I_B, I_TW
                // and I_TF keys.
                case Schema.SectionType.IShape:
                    if (paramSection.MaterialType == MaterialType.S235)
                    {
						barSectionData.Type = RobotOM.IRobotBarSectionType.I_BST_NS_I;
                        barSectionData.ShapeType = IRobotBarSectionShapeType.I_BSST_USER_I_BISYM;
                        // RSA2CG_PRS reads these entries back through FindNonstd(0.0) and
                        // FindNonstd(1.0). The same keys must therefore be written to both entries
                        // for the round trip to recover start and end dimensions.
                        IRobotBarSectionNonstdData data = barSectionData.CreateNonstd(0);
                        if (taperedSection == null)
                        {
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_I_H, paramSection.Dimensions.h);
							data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_I_B, paramSection.Dimensions.b);
							data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_I_TW, paramSection.Dimensions.tw);
							data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_I_TF, paramSection.Dimensions.tf);
						}
						else
                        {
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_I_H, paramSection.Dimensions.h);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_I_B, paramSection.Dimensions.b);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_I_TW, paramSection.Dimensions.tw);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_I_TF, paramSection.Dimensions.tf);
                            // The end entry repeats the same four keys, filled from DimensionsEnd
                            // instead of Dimensions.
                            data = barSectionData.CreateNonstd(1);
							data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_I_H, taperedSection.DimensionsEnd.h);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_I_B, taperedSection.DimensionsEnd.b);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_I_TW, taperedSection.DimensionsEnd.tw);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_I_TF, taperedSection.DimensionsEnd.tf);
                        }
                        converted = true;
                    }
                    break;
                case Schema.SectionType.Double_C:
                    if (paramSection.MaterialType == MaterialType.S235)
                    {
                        barSectionData.Type = RobotOM.IRobotBarSectionType.I_BST_NS_DBL_C;
                        barSectionData.ShapeType = IRobotBarSectionShapeType.I_BSST_USER_DBL_C;
                        IRobotBarSectionNonstdData data = barSectionData.CreateNonstd(0);
                        if (taperedSection == null)
                        {
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_DBL_C_H, paramSection.Dimensions.h);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_DBL_C_B, paramSection.Dimensions.b);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_DBL_C_B1, paramSection.Dimensions.b1);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_DBL_C_TW, paramSection.Dimensions.tw);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_DBL_C_TF, paramSection.Dimensions.tf);
                        }
                        else
                        {
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_DBL_C_H, paramSection.Dimensions.h);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_DBL_C_B, paramSection.Dimensions.b);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_DBL_C_B1, paramSection.Dimensions.b1);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_DBL_C_TW, paramSection.Dimensions.tw);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_DBL_C_TF, paramSection.Dimensions.tf);
                            data = barSectionData.CreateNonstd(1);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_DBL_C_H, taperedSection.DimensionsEnd.h);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_DBL_C_B, taperedSection.DimensionsEnd.b);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_DBL_C_B1, taperedSection.DimensionsEnd.b1);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_DBL_C_TW, taperedSection.DimensionsEnd.tw);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_DBL_C_TF, taperedSection.DimensionsEnd.tf);
                        }
                        converted = true;
                    }
                    break;
                // HatSection uses the BOX_3 type and shape with h, b, b1, b2, tw, tf and tf2.
                // CG2RSA_ShapeTypes has no entry for HatSection, and BOX_3 is not in the
                // comparable list.
                case Schema.SectionType.HatSection:
                    if (paramSection.MaterialType == MaterialType.S235)
                    {
                        barSectionData.Type = RobotOM.IRobotBarSectionType.I_BST_NS_BOX_3;
                        barSectionData.ShapeType = IRobotBarSectionShapeType.I_BSST_USER_BOX_3;
                        IRobotBarSectionNonstdData data = barSectionData.CreateNonstd(0);
                        if (taperedSection == null)
                        {
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_3_H, paramSection.Dimensions.h);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_3_B, paramSection.Dimensions.b);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_3_B1, paramSection.Dimensions.b1);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_3_B2, paramSection.Dimensions.b2);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_3_TW, paramSection.Dimensions.tw);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_3_TF, paramSection.Dimensions.tf);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_3_TF2, paramSection.Dimensions.tf2);
                        }
                        else
                        {
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_3_H, paramSection.Dimensions.h);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_3_B, paramSection.Dimensions.b);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_3_B1, paramSection.Dimensions.b1);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_3_B2, paramSection.Dimensions.b2);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_3_TW, paramSection.Dimensions.tw);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_3_TF, paramSection.Dimensions.tf);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_3_TF2, paramSection.Dimensions.tf2);
                            data = barSectionData.CreateNonstd(1);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_3_H, taperedSection.DimensionsEnd.h);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_3_B, taperedSection.DimensionsEnd.b);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_3_B1, taperedSection.DimensionsEnd.b1);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_3_B2, taperedSection.DimensionsEnd.b2);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_3_TW, taperedSection.DimensionsEnd.tw);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_3_TF, taperedSection.DimensionsEnd.tf);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_3_TF2, taperedSection.DimensionsEnd.tf2);
                        }
                        converted = true;
                    }
                    break;
                case Schema.SectionType.CSection:
                    if (paramSection.MaterialType == MaterialType.S235)
                    {
                        barSectionData.Type = RobotOM.IRobotBarSectionType.I_BST_NS_C;
                        barSectionData.ShapeType = IRobotBarSectionShapeType.I_BSST_USER_C_SHAPE;
                        IRobotBarSectionNonstdData data = barSectionData.CreateNonstd(0);
                        if (taperedSection == null)
                        {
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_C_H, paramSection.Dimensions.h);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_C_B, paramSection.Dimensions.b);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_C_TW, paramSection.Dimensions.tw);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_C_TF, paramSection.Dimensions.tf);
                        }
                        else
                        {
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_C_H, paramSection.Dimensions.h);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_C_B, paramSection.Dimensions.b);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_C_TW, paramSection.Dimensions.tw);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_C_TF, paramSection.Dimensions.tf);
                            data = barSectionData.CreateNonstd(1);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_C_H, taperedSection.DimensionsEnd.h);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_C_B, taperedSection.DimensionsEnd.b);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_C_TW, taperedSection.DimensionsEnd.tw);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_C_TF, taperedSection.DimensionsEnd.tf);
                        }
                        converted = true;
                    }
                    break;
                // Cross copies the four P*_L and P*_T pairs to CROSS_L1 through CROSS_T4.
                // converted is set only in the untapered branch, so a SectionParamTapered cross
                // returns false and its label is left unstored.
                case Schema.SectionType.Cross:
                    if (paramSection.MaterialType == MaterialType.S235)
                    {
                        barSectionData.Type = RobotOM.IRobotBarSectionType.I_BST_NS_CROSS;
                        barSectionData.ShapeType = IRobotBarSectionShapeType.I_BSST_USER_CROSS;
                        IRobotBarSectionNonstdData data = barSectionData.CreateNonstd(0);
                        if (taperedSection == null)
                        {
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_CROSS_L1, paramSection.Dimensions.P1_L);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_CROSS_T1, paramSection.Dimensions.P1_T);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_CROSS_L2, paramSection.Dimensions.P2_L);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_CROSS_T2, paramSection.Dimensions.P2_T);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_CROSS_L3, paramSection.Dimensions.P3_L);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_CROSS_T3, paramSection.Dimensions.P3_T);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_CROSS_L4, paramSection.Dimensions.P4_L);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_CROSS_T4, paramSection.Dimensions.P4_T);
                            converted = true;
                        }
                    }
                    break;
                // DoubleRectangular converts only for material R, not S235, writing h, b and d.
                // RSA2CG_PRS exports the resulting DRECT shape with material eRebar.
                case Schema.SectionType.DoubleRectangular:
                    if (paramSection.MaterialType == MaterialType.R)
                    {
                        barSectionData.Type = RobotOM.IRobotBarSectionType.I_BST_NS_DRECT;
                        barSectionData.ShapeType = IRobotBarSectionShapeType.I_BSST_USER_DRECT;
                        IRobotBarSectionNonstdData data = barSectionData.CreateNonstd(0);
                        if (taperedSection == null)
                        {
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_DRECT_H, paramSection.Dimensions.h);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_DRECT_B, paramSection.Dimensions.b);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_DRECT_D, paramSection.Dimensions.d);
                        }
                        else
                        {
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_DRECT_H, paramSection.Dimensions.h);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_DRECT_B, paramSection.Dimensions.b);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_DRECT_D, paramSection.Dimensions.d);
                            data = barSectionData.CreateNonstd(1);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_DRECT_H, taperedSection.DimensionsEnd.h);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_DRECT_B, taperedSection.DimensionsEnd.b);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_DRECT_D, taperedSection.DimensionsEnd.d);
                        }
                        converted = true;
                    }
                    break;
                // Box converts as a steel BOX for S235 or as a concrete I-beam for C; any other
                // material returns false.
                case Schema.SectionType.Box:
                    if (paramSection.MaterialType == MaterialType.S235)
                    {
                        barSectionData.Type = RobotOM.IRobotBarSectionType.I_BST_NS_BOX;
                        barSectionData.ShapeType = IRobotBarSectionShapeType.I_BSST_USER_BOX;
                        IRobotBarSectionNonstdData data = barSectionData.CreateNonstd(0);
                        if (taperedSection == null)
                        {
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_H, paramSection.Dimensions.h);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_B, paramSection.Dimensions.b);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_TW, paramSection.Dimensions.tw);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_TF, paramSection.Dimensions.tf);
                        }
                        else
                        {
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_H, paramSection.Dimensions.h);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_B, paramSection.Dimensions.b);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_TW, paramSection.Dimensions.tw);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_TF, paramSection.Dimensions.tf);
                            data = barSectionData.CreateNonstd(1);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_H, taperedSection.DimensionsEnd.h);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_B, taperedSection.DimensionsEnd.b);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_TW, taperedSection.DimensionsEnd.tw);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_TF, taperedSection.DimensionsEnd.tf);
                        }
                        converted = true;
                    }
                    else if (paramSection.MaterialType == MaterialType.C)
                    {
                        // The concrete box sets no Type and creates no nonstandard entry;
                        // ShapeType and the Concrete values alone define it.
                        barSectionData.ShapeType = IRobotBarSectionShapeType.I_BSST_CONCR_BEAM_I;
                        if (taperedSection == null)
                        {
                            // The total height H is h plus both flanges, the inverse of
                            // RSA2CG_PRS, which subtracts HF1 and HF2 from H. Example: h = 0.5 and
                            // tf = 0.1 give H = 0.7, with both flange widths b and web width B =
                            // tw.
                            barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_H, paramSection.Dimensions.h + 2 * paramSection.Dimensions.tf);
                            barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_BF1, paramSection.Dimensions.b);
                            barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_BF2, paramSection.Dimensions.b);
                            barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_HF1, paramSection.Dimensions.tf);
                            barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_HF2, paramSection.Dimensions.tf);
                            barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_B, paramSection.Dimensions.tw);
                        }
                        else
                        {
                            barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_H, paramSection.Dimensions.h + 2 * paramSection.Dimensions.tf);
                            // Only an end height is passed to SetTapered, built the same way from
                            // DimensionsEnd.h and the start tf. Flange and web sizes therefore
                            // stay constant along the bar.
                            barSectionData.Concrete.SetTapered(taperedSection.DimensionsEnd.h + 2 * paramSection.Dimensions.tf);
                            barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_BF1, paramSection.Dimensions.b);
                            barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_BF2, paramSection.Dimensions.b);
                            barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_HF1, paramSection.Dimensions.tf);
                            barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_HF2, paramSection.Dimensions.tf);
                            barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_B, paramSection.Dimensions.tw);
                        }
                        converted = true;
                    }
                    break;
                // IShapeDOUBLET carries separate flange widths b1, b2 and thicknesses tf1, tf2,
                // written to the II keys for steel.
                case Schema.SectionType.IShapeDOUBLET:
                    if (paramSection.MaterialType == MaterialType.S235)
                    {
                        barSectionData.Type = RobotOM.IRobotBarSectionType.I_BST_NS_II;
                        barSectionData.ShapeType = IRobotBarSectionShapeType.I_BSST_USER_I_MONOSYM;
                        IRobotBarSectionNonstdData data = barSectionData.CreateNonstd(0);
                        if (taperedSection == null)
                        {
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_II_H, paramSection.Dimensions.h);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_II_B1, paramSection.Dimensions.b1);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_II_B2, paramSection.Dimensions.b2);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_II_TW, paramSection.Dimensions.tw);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_II_TF1, paramSection.Dimensions.tf1);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_II_TF2, paramSection.Dimensions.tf2);
                        }
                        else
                        {
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_II_H, paramSection.Dimensions.h);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_II_B1, paramSection.Dimensions.b1);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_II_B2, paramSection.Dimensions.b2);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_II_TW, paramSection.Dimensions.tw);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_II_TF1, paramSection.Dimensions.tf1);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_II_TF2, paramSection.Dimensions.tf2);
                            data = barSectionData.CreateNonstd(1);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_II_H, taperedSection.DimensionsEnd.h);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_II_B1, taperedSection.DimensionsEnd.b1);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_II_B2, taperedSection.DimensionsEnd.b2);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_II_TW, taperedSection.DimensionsEnd.tw);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_II_TF1, taperedSection.DimensionsEnd.tf1);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_II_TF2, taperedSection.DimensionsEnd.tf2);
                        }
                        converted = true;
                    }
                    else if (paramSection.MaterialType == MaterialType.C)
                    {
                        barSectionData.ShapeType = IRobotBarSectionShapeType.I_BSST_CONCR_BEAM_I;
                        if (taperedSection == null)
                        {
                            // The concrete total height is h + tf1 + tf2. Example: h = 0.4, tf1 =
                            // 0.1, tf2 = 0.15 give H = 0.65, and the flanges keep their own widths
                            // b1 and b2.
                            barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_H, paramSection.Dimensions.h + paramSection.Dimensions.tf1 + paramSection.Dimensions.tf2);
                            barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_BF1, paramSection.Dimensions.b1);
                            barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_BF2, paramSection.Dimensions.b2);
                            barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_HF1, paramSection.Dimensions.tf1);
                            barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_HF2, paramSection.Dimensions.tf2);
                            barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_B, paramSection.Dimensions.tw);
                        }
                        else
                        {
                            barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_H, paramSection.Dimensions.h + paramSection.Dimensions.tf1 + paramSection.Dimensions.tf2);
                            barSectionData.Concrete.SetTapered(taperedSection.DimensionsEnd.h + paramSection.Dimensions.tf1 + paramSection.Dimensions.tf2);
                            barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_BF1, paramSection.Dimensions.b1);
                            barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_BF2, paramSection.Dimensions.b2);
                            barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_HF1, paramSection.Dimensions.tf1);
                            barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_HF2, paramSection.Dimensions.tf2);
                            barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_B, paramSection.Dimensions.tw);
                        }
                        converted = true;
                    }
                    break;
                // Concrete only, and untapered even for SectionParamTapered. L1 = b − tw and H1 =
                // h − tf. Example: h = 0.6, b = 0.4, tw = 0.2, tf = 0.15 give L1 = 0.2 and H1 =
                // 0.45. RSA2CG_PRS recovers tw = B − L1 and tf = H − H1.
                case Schema.SectionType.L_section:
                    if (paramSection.MaterialType == MaterialType.C)
                    {
                        barSectionData.ShapeType = IRobotBarSectionShapeType.I_BSST_CONCR_COL_L;
                        barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_H, paramSection.Dimensions.h);
                        barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_B, paramSection.Dimensions.b);
                        barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_L1, paramSection.Dimensions.b - paramSection.Dimensions.tw);
                        barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_H1, paramSection.Dimensions.h - paramSection.Dimensions.tf);
                        converted = true;
                    }
                    break;
                // Steel Polygon writes POLYGON_INSCRIBED 1, D from d, N fixed at 6 and thickness
                // 0. Every polygon written by this class therefore has N = 6, whatever SMX section
                // is given.
                case Schema.SectionType.Polygon:
                    if (paramSection.MaterialType == MaterialType.S235)
                    {
                        barSectionData.Type = RobotOM.IRobotBarSectionType.I_BST_NS_POLYGON;
                        barSectionData.ShapeType = IRobotBarSectionShapeType.I_BSST_USER_POLYGON;
                        IRobotBarSectionNonstdData data = barSectionData.CreateNonstd(0);
                        if (taperedSection == null)
                        {
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGON_INSCRIBED, 1);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGON_D, paramSection.Dimensions.d);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGON_N, 6);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGON_T, 0);
                        }
                        else
                        {
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGON_INSCRIBED, 1);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGON_D, paramSection.Dimensions.d);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGON_N, 6);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGON_T, 0);
                            data = barSectionData.CreateNonstd(1);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGON_INSCRIBED, 1);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGON_D, taperedSection.DimensionsEnd.d);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGON_N, 6);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGON_T, 0);
                        }
                        converted = true;
                    }
                    else if (paramSection.MaterialType == MaterialType.C)
                    {
                        // The concrete polygon uses the CONCR_COL_P shape with D = d and N = 6.
                        // End dimensions of a tapered input are ignored.
                        barSectionData.ShapeType = IRobotBarSectionShapeType.I_BSST_CONCR_COL_P;
                        barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_D, paramSection.Dimensions.d);
                        barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_N, 6);
                        converted = true;
                    }
                    break;
                // PolygonHollow matches steel Polygon except that the thickness comes from t. Only
                // S235 converts, and there is no concrete variant.
                case Schema.SectionType.PolygonHollow:
                    if (paramSection.MaterialType == MaterialType.S235)
                    {
                        barSectionData.Type = RobotOM.IRobotBarSectionType.I_BST_NS_POLYGON;
                        barSectionData.ShapeType = IRobotBarSectionShapeType.I_BSST_USER_POLYGON;
                        IRobotBarSectionNonstdData data = barSectionData.CreateNonstd(0);
                        if (taperedSection == null)
                        {
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGON_INSCRIBED, 1);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGON_D, paramSection.Dimensions.d);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGON_N, 6);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGON_T, paramSection.Dimensions.t);
                        }
                        else
                        {
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGON_INSCRIBED, 1);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGON_D, paramSection.Dimensions.d);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGON_N, 6);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGON_T, paramSection.Dimensions.t);
                            data = barSectionData.CreateNonstd(1);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGON_INSCRIBED, 1);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGON_D, taperedSection.DimensionsEnd.d);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGON_N, 6);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGON_T, taperedSection.DimensionsEnd.t);
                        }
                        converted = true;
                    }
                    break;
                // Rectangular converts for S235, concrete and material R. Each uses a different
                // shape, which is why CG2RSA_ShapeTypes lists four candidates for it.
                case Schema.SectionType.Rectangular:
                    if (paramSection.MaterialType == MaterialType.S235)
                    {
                        barSectionData.Type = RobotOM.IRobotBarSectionType.I_BST_NS_RECT;
                        barSectionData.ShapeType = IRobotBarSectionShapeType.I_BSST_USER_RECT;
                        IRobotBarSectionNonstdData data = barSectionData.CreateNonstd(0);
                        if (taperedSection == null)
                        {
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_H, paramSection.Dimensions.h);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_B, paramSection.Dimensions.b);
                        }
                        else
                        {
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_H, paramSection.Dimensions.h);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_B, paramSection.Dimensions.b);
                            data = barSectionData.CreateNonstd(1);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_H, taperedSection.DimensionsEnd.h);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_B, taperedSection.DimensionsEnd.b);
                        }
                        converted = true;
                    }
                    else if (paramSection.MaterialType == MaterialType.C)
                    {
                        // A concrete rectangle becomes a column shape only for Column bars; every
                        // other structural type, including Unknown, gets the beam shape. Both are
                        // untapered, and this split is why these sections are keyed by structural
                        // type in the map.
                        if (structuralType == BarStructuralType.Column)
                        {
                            barSectionData.ShapeType = IRobotBarSectionShapeType.I_BSST_CONCR_COL_R;
                            barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_H, paramSection.Dimensions.h);
                            barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_B, paramSection.Dimensions.b);
                        }
                        else
                        {
                            barSectionData.ShapeType = IRobotBarSectionShapeType.I_BSST_CONCR_BEAM;
                            barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_H, paramSection.Dimensions.h);
                            barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_B, paramSection.Dimensions.b);
                        }
                        converted = true;
                    }
                    else if (paramSection.MaterialType == MaterialType.R)
                    {
                        barSectionData.Type = RobotOM.IRobotBarSectionType.I_BST_NS_RECT;
                        barSectionData.ShapeType = IRobotBarSectionShapeType.I_BSST_WOOD_RECT;
                        IRobotBarSectionNonstdData data = barSectionData.CreateNonstd(0);
                        if (taperedSection == null)
                        {
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_H, paramSection.Dimensions.h);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_B, paramSection.Dimensions.b);
                        }
                        else
                        {
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_H, paramSection.Dimensions.h);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_B, paramSection.Dimensions.b);
                            data = barSectionData.CreateNonstd(1);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_H, taperedSection.DimensionsEnd.h);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_B, taperedSection.DimensionsEnd.b);
                        }
                        converted = true;
                    }
                    break;
                // RBRectangular adds the wall thickness t to the RECT keys. RSA2CG_PRS tells it
                // apart from a filled Rectangular by RECT_T on nonstandard entry 1.
                case Schema.SectionType.RBRectangular:
                    if (paramSection.MaterialType == MaterialType.S235)
                    {
                        barSectionData.Type = RobotOM.IRobotBarSectionType.I_BST_NS_RECT;
                        barSectionData.ShapeType = IRobotBarSectionShapeType.I_BSST_USER_RECT;
                        IRobotBarSectionNonstdData data = barSectionData.CreateNonstd(0);
                        if (taperedSection == null)
                        {
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_H, paramSection.Dimensions.h);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_B, paramSection.Dimensions.b);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_T, paramSection.Dimensions.t);
                        }
                        else
                        {
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_H, paramSection.Dimensions.h);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_B, paramSection.Dimensions.b);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_T, paramSection.Dimensions.t);
                            data = barSectionData.CreateNonstd(1);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_H, taperedSection.DimensionsEnd.h);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_B, taperedSection.DimensionsEnd.b);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_T, taperedSection.DimensionsEnd.t);
                        }
                        converted = true;
                    }
                    break;
                // Steel Circular is written as a user tube with thickness 0. RSA2CG_PRS turns a
                // tube whose thickness is below 1e-12 back into Circular when untapered.
                case Schema.SectionType.Circular:
                    if (paramSection.MaterialType == MaterialType.S235)
                    {
                        barSectionData.Type = RobotOM.IRobotBarSectionType.I_BST_NS_TUBE;
                        barSectionData.ShapeType = IRobotBarSectionShapeType.I_BSST_USER_CIRC_FILLED;
                        IRobotBarSectionNonstdData data = barSectionData.CreateNonstd(0);
                        if (taperedSection == null)
                        {
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_TUBE_D, paramSection.Dimensions.d);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_TUBE_T, 0);
                        }
                        else
                        {
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_TUBE_D, paramSection.Dimensions.d);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_TUBE_T, 0);
                            data = barSectionData.CreateNonstd(1);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_TUBE_D, taperedSection.DimensionsEnd.d);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_TUBE_T, 0);
                        }
                        converted = true;
                    }
                    else if (paramSection.MaterialType == MaterialType.C)
                    {
                        barSectionData.ShapeType = IRobotBarSectionShapeType.I_BSST_CONCR_COL_C;
                        barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_D, paramSection.Dimensions.d);
                        converted = true;
                    }
                    else if (paramSection.MaterialType == MaterialType.R)
                    {
                        barSectionData.Type = RobotOM.IRobotBarSectionType.I_BST_NS_TUBE;
                        barSectionData.ShapeType = IRobotBarSectionShapeType.I_BSST_WOOD_CIRC;
                        barSectionData.CreateNonstd(0).SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_TUBE_D, paramSection.Dimensions.d);
                        converted = true;
                    }
                    break;
                // U_180 and U_90 below convert only for concrete, each with a single diameter and
                // no tapering.
                case Schema.SectionType.U_180:
                    if (paramSection.MaterialType == MaterialType.C)
                    {
                        barSectionData.ShapeType = IRobotBarSectionShapeType.I_BSST_CONCR_COL_HC;
                        barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_D, paramSection.Dimensions.d);
                        converted = true;
                    }
                    break;
                case Schema.SectionType.U_90:
                    if (paramSection.MaterialType == MaterialType.C)
                    {
                        barSectionData.ShapeType = IRobotBarSectionShapeType.I_BSST_CONCR_COL_QC;
                        barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_D, paramSection.Dimensions.d);
                        converted = true;
                    }
                    break;
                // TShape converts as a steel user T for S235, or for concrete as a column or beam
                // T depending on structural type.
                case Schema.SectionType.TShape:
                    if (paramSection.MaterialType == MaterialType.S235)
                    {
                        barSectionData.Type = RobotOM.IRobotBarSectionType.I_BST_NS_T;
                        barSectionData.ShapeType = IRobotBarSectionShapeType.I_BSST_USER_T_SHAPE;
                        IRobotBarSectionNonstdData data = barSectionData.CreateNonstd(0);
                        if (taperedSection == null)
                        {
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_T_H, paramSection.Dimensions.h);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_T_B, paramSection.Dimensions.b);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_T_TW, paramSection.Dimensions.tw);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_T_TF, paramSection.Dimensions.tf);
                        }
                        else
                        {
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_T_H, paramSection.Dimensions.h);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_T_B, paramSection.Dimensions.b);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_T_TW, paramSection.Dimensions.tw);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_T_TF, paramSection.Dimensions.tf);
                            data = barSectionData.CreateNonstd(1);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_T_H, taperedSection.DimensionsEnd.h);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_T_B, taperedSection.DimensionsEnd.b);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_T_TW, taperedSection.DimensionsEnd.tw);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_T_TF, taperedSection.DimensionsEnd.tf);
                        }
                        converted = true;
                    }
                    else if (paramSection.MaterialType == MaterialType.C)
                    {
                        // Concrete TShape column: H = h + tf, L1 = L2 = (b − tw) / 2, H1 = H2 = h,
                        // B = b. Example: h = 0.5, tf = 0.15, b = 0.6, tw = 0.2 give H = 0.65 and
                        // L1 = L2 = 0.2. End dimensions are ignored for columns.
                        if (structuralType == BarStructuralType.Column)
                        {
                            barSectionData.ShapeType = IRobotBarSectionShapeType.I_BSST_CONCR_COL_T;
                            barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_H, paramSection.Dimensions.h + paramSection.Dimensions.tf);
                            barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_L1, (paramSection.Dimensions.b - paramSection.Dimensions.tw) / 2);
                            barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_L2, (paramSection.Dimensions.b - paramSection.Dimensions.tw) / 2);
                            barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_H1, paramSection.Dimensions.h);
                            barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_H2, paramSection.Dimensions.h);
                            barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_B, paramSection.Dimensions.b);
                        }
                        else
                        {
                            // Concrete beam T: H = h + tf, BF = b, B = tw, HF = tf. RSA2CG_PRS
                            // reverses this as h = H − HF. A tapered input passes only its end
                            // total height, DimensionsEnd.h + tf.
                            barSectionData.ShapeType = IRobotBarSectionShapeType.I_BSST_CONCR_BEAM_T;
                            if (taperedSection == null)
                            {
                                barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_H, paramSection.Dimensions.h + paramSection.Dimensions.tf);
                                barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_BF, paramSection.Dimensions.b);
                                barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_B, paramSection.Dimensions.tw);
                                barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_HF, paramSection.Dimensions.tf);
                            }
                            else
                            {
                                barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_H, paramSection.Dimensions.h + paramSection.Dimensions.tf);
                                barSectionData.Concrete.SetTapered(taperedSection.DimensionsEnd.h + paramSection.Dimensions.tf);
                                barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_BF, paramSection.Dimensions.b);
                                barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_B, paramSection.Dimensions.tw);
                                barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_HF, paramSection.Dimensions.tf);
                            }
                        }
                        converted = true;
                    }
                    break;
                // TSection converts only for concrete. The column passes h, b, h1, h2, l1 and l2
                // straight through; the beam derives HF = h − h1 and B = b − l1 − l2. Example: h =
                // 0.6, h1 = 0.45, b = 0.8, l1 = l2 = 0.3 give HF = 0.15 and B = 0.2.
                case Schema.SectionType.TSection:
                    if (paramSection.MaterialType == MaterialType.C)
                    {
                        if (structuralType == BarStructuralType.Column)
                        {
                            barSectionData.ShapeType = IRobotBarSectionShapeType.I_BSST_CONCR_COL_T;
                            barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_H, paramSection.Dimensions.h);
                            barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_B, paramSection.Dimensions.b);
                            barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_H1, paramSection.Dimensions.h1);
                            barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_H2, paramSection.Dimensions.h2);
                            barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_L1, paramSection.Dimensions.l1);
                            barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_L2, paramSection.Dimensions.l2);
                        }
                        else
                        {
                            barSectionData.ShapeType = IRobotBarSectionShapeType.I_BSST_CONCR_BEAM_T;
                            barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_H, paramSection.Dimensions.h);
                            barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_BF, paramSection.Dimensions.b);
                            barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_HF, paramSection.Dimensions.h - paramSection.Dimensions.h1);
                            barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_B, paramSection.Dimensions.b - paramSection.Dimensions.l1 - paramSection.Dimensions.l2);
                        }
                        converted = true;
                    }
                    break;
                // CHS writes diameter and wall thickness for S235 only, with a second entry for
                // the end when tapered.
                case Schema.SectionType.CHS:
                    if (paramSection.MaterialType == MaterialType.S235)
                    {
                        barSectionData.Type = RobotOM.IRobotBarSectionType.I_BST_NS_TUBE;
                        barSectionData.ShapeType = IRobotBarSectionShapeType.I_BSST_USER_TUBE;
                        IRobotBarSectionNonstdData data = barSectionData.CreateNonstd(0);
                        if (taperedSection == null)
                        {
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_TUBE_D, paramSection.Dimensions.d);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_TUBE_T, paramSection.Dimensions.t);
                        }
                        else
                        {
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_TUBE_D, paramSection.Dimensions.d);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_TUBE_T, paramSection.Dimensions.t);
                            data = barSectionData.CreateNonstd(1);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_TUBE_D, taperedSection.DimensionsEnd.d);
                            data.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_TUBE_T, taperedSection.DimensionsEnd.t);
                        }
                        converted = true;
                    }
                    break;
                // Z_section converts only for concrete, passing h, b, h1, h2, l1 and l2 straight
                // through.
                case Schema.SectionType.Z_section:
                    if (paramSection.MaterialType == MaterialType.C)
                    {
                        barSectionData.ShapeType = IRobotBarSectionShapeType.I_BSST_CONCR_COL_Z;
                        barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_H, paramSection.Dimensions.h);
                        barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_B, paramSection.Dimensions.b);
                        barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_H1, paramSection.Dimensions.h1);
                        barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_H2, paramSection.Dimensions.h2);
                        barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_L1, paramSection.Dimensions.l1);
                        barSectionData.Concrete.SetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_L2, paramSection.Dimensions.l2);
                        converted = true;
                    }
                    break;
                // The cable path writes only the area A and does not check material.
                // barSectionData is null here, since the label was created as a cable, so this
                // case must not touch it.
                case Schema.SectionType.Zako:
                    barCableData.SectionAX = paramSection.Characteristics.A;
                    converted = true;
                    break;
                // Unknown, and any enum value without a case, leave converted false, so
                // CreateNewRsaSectionParamLabel does not store the label.
                case Schema.SectionType.Unknown:
                    break;
            }
            return converted;
        }


        /// <summary>
        /// Makes a label named after the SMX section from RSA's active section databases, in at
        /// most two passes. Each pass tries the SMX name, then ROName, then RONameRevit stored
        /// under the SMX name, and stops once the label exists. After a failed first pass the
        /// section's database is activated before the second. The SMX name is returned whether or
        /// not anything was stored.
        /// </summary>
        private string CreateNewRsaSectionDBLabel(Section section)
        {
            SectionDB sectionDB = (SectionDB)section;
            string proposedLabelName = sectionDB.Name;
            string dbRoName = sectionDB.ROName;
            string dbRoNameRevit = sectionDB.RONameRevit;

            string matName = sectionDB.MaterialType.ToString();
            // The second pass repeats the same attempts and only differs in outcome if
            // AddSectionDatabase changed the active list during the first.
            for (int tries = 1; tries <= 2; ++tries)
            {
                // The label is checked before any creation so that an existing label is reused and
                // never rebuilt.
                if (Import.Structure.Labels.IsAvailable(IRobotLabelType.I_LT_BAR_SECTION, proposedLabelName)) break;
                // An empty userSecName makes CreateSecFromDatabase store the label under the
                // database name itself, which here is the SMX name.
                CreateSecFromDatabase(proposedLabelName, matName, "");

                if (Import.Structure.Labels.IsAvailable(IRobotLabelType.I_LT_BAR_SECTION, proposedLabelName)) break;

                // ROName is tried only when it is set and differs from the SMX name just tried. A
                // hit is stored under the SMX name, not under ROName.
                if (dbRoName != null && dbRoName != "" && dbRoName != proposedLabelName)
                {
                    CreateSecFromDatabase(dbRoName, matName, proposedLabelName);

                    if (Import.Structure.Labels.IsAvailable(IRobotLabelType.I_LT_BAR_SECTION, proposedLabelName)) break;
                }

                // RONameRevit is skipped when it is empty or equals either earlier candidate, so
                // no database name is tried twice in a pass.
                if (dbRoNameRevit != null && dbRoNameRevit != "" && dbRoNameRevit != proposedLabelName && dbRoNameRevit != dbRoName)
                {
                    CreateSecFromDatabase(dbRoNameRevit, matName, proposedLabelName);

                    if (Import.Structure.Labels.IsAvailable(IRobotLabelType.I_LT_BAR_SECTION, proposedLabelName)) break;
                }

                if (tries == 1)
                {
                    // The database name is upper-cased and a trailing PRO or JST removed. Example:
                    // "euroPro" becomes "EUROPRO" and then "EURO". A name that strips to empty
                    // ends the loop with no second pass; a null Database throws at ToUpper.
                    string dbName = sectionDB.Database;
                    dbName = dbName.ToUpper();
                    if (dbName.EndsWith("PRO") || dbName.EndsWith("JST")) dbName = dbName.Substring(0, dbName.Length - 3);
                    if (dbName == "") break;
                    // The result is ignored. The second pass runs even if the database was already
                    // active or could not be added.
                    AddSectionDatabase(dbName);
                }
            }
            return proposedLabelName;
        }

		/// <summary>
		/// Ensures that robot section which is named @param name is active
		/// </summary>
		/// <param name="name"></param>
		/// <returns></returns>
		private bool AddSectionDatabase(string name)
        {
            List<string> allSections = new List<string>();
            int ct = Import.RobotAccess.ProjectPreferences.SectionsActive.Count;
            for (int i = 1; i <= ct; ++i)
            {
                allSections.Add(Import.RobotAccess.ProjectPreferences.SectionsActive.Get(i));
            }
            // Find returning 0 means the name is not in the active list. An already active
            // database makes the method return false without changing anything.
            if (Import.RobotAccess.ProjectPreferences.SectionsActive.Find(name) == 0)
            {
                if (Import.RobotAccess.ProjectPreferences.SectionsActive.Add(name) > 0)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Creates a label under a database profile name and stores it only if the profile is a
        /// joist or has a positive ALUX_Y value. When userSecName is given, the label is stored
        /// under that name, so a profile found under its database name can appear under the SMX
        /// name.
        /// </summary>
        private void CreateSecFromDatabase(string sectionName, string materialName, string userSecName)
        {
            // Returns at once if a label with this profile name already exists. In that case
            // nothing is stored under userSecName either, so the caller's existence check fails
            // for that candidate.
            if (Import.Structure.Labels.IsAvailable(IRobotLabelType.I_LT_BAR_SECTION, sectionName)) return;
            IRobotLabel label = Import.Structure.Labels.Create(IRobotLabelType.I_LT_BAR_SECTION, sectionName);

			if (label != null)
            {
                // The material is assigned before the validity test, so a stored label always
                // carries the SMX material name passed in.
                IRobotBarSectionData data = (IRobotBarSectionData)label.Data;
                data.MaterialName = materialName;
                // ALUX_Y is not read for joists, which are always stored. For other profiles a
                // value of zero or below is treated as a failed database lookup and the label is
                // not stored.
                double aluxY = 0;
                if (!data.IsJoist)
                    aluxY = data.GetValue(RobotOM.IRobotBarSectionDataValue.I_BSDV_ALUX_Y);
                if (data.IsJoist || aluxY > 0)
                {
					if (userSecName == "")
                        Import.Structure.Labels.Store(label);
                    else
                        Import.Structure.Labels.StoreWithName(label, userSecName);
                }
            }
        }

        /// <summary>
        /// Adds a map entry with SMX Id -1 and structural type Unknown for every bar-section label
        /// now in the model. Non-parametric SMX sections are matched only through the map's
        /// ByRsaLabel index, so this must run before EnsureRsaSectionLabel for such sections to
        /// reuse labels that were already in the model.
        /// </summary>
        internal void AddExistingRsaSectionsToMap()
        {
            IEnumerable<string> allBarSections = RobotNamesArray2Enumerable(Import.Structure.Labels.GetAvailableNames(IRobotLabelType.I_LT_BAR_SECTION));
            SessionData sessionData = Import.SessionData;
            foreach (string oneLabelName in allBarSections)
            {
                sessionData.SectionsMap.AddMap(-1, BarStructuralType.Unknown, oneLabelName);
            }
        }

        /// <summary>
        /// Picks a REX family for an RSA label. Non-concrete, non-cable sections are first sought
        /// as database families by their NAME_REVIT alias or the symbol name. If none is found, the
        /// category switches to eParametric and a parametric template is filled from the label's
        /// geometry. When that fill fails, CG_FamilyType stays null.
        /// </summary>
        internal void GetCGFamilyType(IRobotLabel rsaBarSectionLabel, bool isCable, IRobotObjectStructuralType rsaBarStructuralType, string symbolName, out ECategoryType CG_CategoryType, out REXFamilyType CG_FamilyType)
		{
			bool isConcrete = false;
			RobotBarSectionData labelData = null;

			// Cable labels carry cable data, not bar-section data, so labelData stays null and
			// isConcrete stays false for them.
			if (!isCable) labelData = (RobotBarSectionData)rsaBarSectionLabel.Data;

			if (labelData != null) isConcrete = labelData.IsConcrete;

			CG_FamilyType = null;

			CG_CategoryType = ECategoryType.eDB_System;
            EElementType cgElementType = RSA2CG_ElementType(rsaBarStructuralType);
            // Concrete and cable sections keep the eSteelS235 default for the lookups. For
            // concrete labels, RSA2CG_PRS later sets eConcrete on the parametric family itself.
            EMaterial materialType = EMaterial.eSteelS235;
            if (!isConcrete && !isCable) materialType = RSA2CG_MaterialType(labelData);

			if (!isConcrete && !isCable && labelData != null)
			{
				string name_revit = SectionsDB_GetNameRevit(labelData);
				// An empty NAME_REVIT alias falls back to the symbol name, which CreateSmxSection
				// derives from the stripped label name.
				if (name_revit == "") name_revit = symbolName;

				// The database name is alias 0 with "JST" or "Pro" appended, or empty when there
				// is no alias or reading it fails.
				string dbname = SectionsDB_GetDBName(labelData);

				// Four lookups in order: system directory with DB name, user directory with DB
				// name, then system and user directories by name only. The first non-null result
				// wins.
				REXFamilyType_DBSection family = TheREXFamilyConverter.GetFamilyDBSection(cgElementType, materialType, name_revit, dbname, GetDataProfPath());
				if (family == null) family = TheREXFamilyConverter.GetFamilyDBSection(cgElementType, materialType, name_revit, dbname, GetDataUserPath());
				if (family == null) family = TheREXFamilyConverter.GetFamilyDBSection(cgElementType, materialType, name_revit, GetDataProfPath());
				if (family == null) family = TheREXFamilyConverter.GetFamilyDBSection(cgElementType, materialType, name_revit, GetDataUserPath());

				if (family != null)
				{
					// TypeName is set to the name used for the lookup, and CreateSmxDbSection
					// later uses it as the SMX section name.
					family.TypeName = name_revit;
					CG_FamilyType = family;
				}
			}

			if (CG_FamilyType == null)
            {
                // The category becomes eParametric before the geometry is read. If the read fails,
                // the caller sees eParametric with a null family, which CreateSmxParamSection
                // turns into an unknown placeholder section.
                CG_CategoryType = ECategoryType.eParametric;
                // A null template throws on the next line, and a template of another REXFamilyType
                // subtype throws InvalidCastException at the cast below.
                REXFamilyType familyTemplate = TheREXFamilyConverter.GetFamilyTemplate(cgElementType, materialType, CG_CategoryType);
                familyTemplate.ElementType = cgElementType;
                REXFamilyType_ParamSection family = (REXFamilyType_ParamSection)familyTemplate;
                if (RSA2CG_PRS(symbolName, labelData, isCable, rsaBarSectionLabel, family))
                {
                    CG_FamilyType = family;
                }
            }
        }

        /// <summary>
        /// Requesting CG family (bar section).
        /// </summary>
        /// <param name="SymbolName">CG_name (sharedParameters)</param>
        /// <returns>True if successfully converted, false otherwise.</returns>
        private bool RSA2CG_PRS(string SymbolName,
            RobotBarSectionData LabelData /* Rsa section */,
            bool IsCable /* if cable, just use the section Area */,
            IRobotLabel pLabeCable /* Rsa cabel */,
            REXFamilyType_ParamSection CG_ParamSection /* CG Section */)
		{
			// Tapering is decided before the switch. Concrete labels ask Concrete.GetTapered for
			// an end height; other sections count as tapered when they hold exactly two
			// nonstandard entries. Each case sets the section type and reads start values through
			// FindNonstd(0.0) and, if tapered, end values through FindNonstd(1.0). Unlisted shapes
			// leave the result false.
			bool resultAnwser = false;
			IRobotBarSectionShapeType barSectionType = IRobotBarSectionShapeType.I_BSST_UNKNOWN;
			bool isTapered = false, isInvertedT = false, isRectFilled = false;
			double taperedHeight = 0;
			if (!IsCable)
			{
				bool isConcreteType = LabelData.IsConcrete;
				isInvertedT = IsRMSectionInvertedT(LabelData);
				// This decides below whether a USER_RECT label exports as a filled Rectangular or
				// as RBRectangular with a thickness.
				isRectFilled = IsRMSectionFilledRect(LabelData);
				if (isConcreteType)
				{
					RobotOM.RobotBarSectionConcreteData concreteData = LabelData.Concrete;
					if (concreteData != null)
					{
						// taperedHeight holds the concrete end height. Only the CONCR_BEAM,
						// CONCR_BEAM_RECT, CONCR_BEAM_T and CONCR_BEAM_I cases read it.
						isTapered = concreteData.GetTapered(out taperedHeight);
					}
					// Concrete material is forced here, overriding the steel material the template
					// was requested with.
					CG_ParamSection.Material = EMaterial.eConcrete;
				}
				// This is just not to lose tapered profiles:
				else if (LabelData.NonstdCount == 2) isTapered = true;
				barSectionType = LabelData.ShapeType;
			}
			if (!IsCable)
			{
				// Any exception while reading returns false at once, skipping
				// CalculataMainAxisAndCharacteristics and the TypeName assignment, so the family
				// may be left partly filled.
				try
				{
					switch (barSectionType)
					{
						case IRobotBarSectionShapeType.I_BSST_USER_I_BISYM:
							{
								// The index is found through FindNonstd(0.0) rather than fixed.
								// Every steel-like case follows the same pattern for the start
								// entry and, when tapered, uses FindNonstd(1.0) for the end.
								int index = LabelData.FindNonstd(0.0);
								CG_ParamSection.Parameters.SectionType = ESectionType.eIShape;
								if (!isTapered)
								{
                                    CG_ParamSection.Parameters.Tapered = false;
									CG_ParamSection.Parameters.Dimensions.h = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_I_H);
									CG_ParamSection.Parameters.Dimensions.b = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_I_B);
									CG_ParamSection.Parameters.Dimensions.tw = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_I_TW);
									CG_ParamSection.Parameters.Dimensions.tf = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_I_TF);
                                }
                                else
                                {
                                    CG_ParamSection.Parameters.Tapered = true;
									CG_ParamSection.Parameters.Dimensions.h = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_I_H);
									CG_ParamSection.Parameters.Dimensions.b = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_I_B);
									CG_ParamSection.Parameters.Dimensions.tw = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_I_TW);
									CG_ParamSection.Parameters.Dimensions.tf = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_I_TF);
                                    index = LabelData.FindNonstd(1.0);
									CG_ParamSection.Parameters.DimensionsEnd.h = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_I_H);
									CG_ParamSection.Parameters.DimensionsEnd.b = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_I_B);
									CG_ParamSection.Parameters.DimensionsEnd.tw = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_I_TW);
									CG_ParamSection.Parameters.DimensionsEnd.tf = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_I_TF);
                                }
                                resultAnwser = true;
                                break;
                            }
                        case IRobotBarSectionShapeType.I_BSST_USER_RECT:
                            {
                                int index = LabelData.FindNonstd(0.0);
                                // A filled steel rectangle, with RECT_T equal to zero on entry 1,
                                // exports as Rectangular with h and b. Otherwise it exports as
                                // RBRectangular and also reads t.
                                if (isRectFilled)
                                {
                                    CG_ParamSection.Parameters.SectionType = ESectionType.eRectangular;
                                    if (!isTapered)
                                    {
										CG_ParamSection.Parameters.Tapered = false;
										CG_ParamSection.Parameters.Dimensions.h = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_H);
										CG_ParamSection.Parameters.Dimensions.b = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_B);
									}
                                    else
                                    {
										CG_ParamSection.Parameters.Tapered = true;
										CG_ParamSection.Parameters.Dimensions.h = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_H);
										CG_ParamSection.Parameters.Dimensions.b = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_B);
										index = LabelData.FindNonstd(1.0);
										CG_ParamSection.Parameters.DimensionsEnd.h = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_H);
										CG_ParamSection.Parameters.DimensionsEnd.b = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_B);
									}
                                }
                                else
                                {
                                    CG_ParamSection.Parameters.SectionType = ESectionType.eRBRectangular;
                                    if (!isTapered)
                                    {
										CG_ParamSection.Parameters.Tapered = false;
										CG_ParamSection.Parameters.Dimensions.h = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_H);
										CG_ParamSection.Parameters.Dimensions.b = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_B);
										CG_ParamSection.Parameters.Dimensions.t = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_T);
									}
                                    else
                                    {
										CG_ParamSection.Parameters.Tapered = true;
										CG_ParamSection.Parameters.Dimensions.h = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_H);
										CG_ParamSection.Parameters.Dimensions.b = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_B);
                                        CG_ParamSection.Parameters.Dimensions.t = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_T);
                                        index = LabelData.FindNonstd(1.0);
										CG_ParamSection.Parameters.DimensionsEnd.h = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_H);
										CG_ParamSection.Parameters.DimensionsEnd.b = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_B);
										CG_ParamSection.Parameters.DimensionsEnd.t = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_T);
									}
                                }
                                resultAnwser = true;
                                break;
                            }
                        case IRobotBarSectionShapeType.I_BSST_USER_TUBE:
                        case IRobotBarSectionShapeType.I_BSST_TUBE:
                            {
                                int index = LabelData.FindNonstd(0.0);
                                // A thickness below 1e-12 counts as filled. A filled, untapered
                                // tube exports as Circular with d only. A tapered tube always
                                // exports as CHS with t, even when filled. Example: T = 0 on a
                                // single entry gives Circular; T = 0.005 gives CHS with d and t.
                                double thickness = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_TUBE_T);
                                bool isFilled = false;
                                if (thickness < 1e-12) isFilled = true;
                                if (isFilled && !isTapered) CG_ParamSection.Parameters.SectionType = ESectionType.eCircular;
                                else CG_ParamSection.Parameters.SectionType = ESectionType.eCHS;
                                if (!isTapered)
                                {
                                    CG_ParamSection.Parameters.Tapered = false;
                                    CG_ParamSection.Parameters.Dimensions.d = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_TUBE_D);
                                    if (!isFilled) CG_ParamSection.Parameters.Dimensions.t = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_TUBE_T);
                                }
                                else
                                {
                                    CG_ParamSection.Parameters.Tapered = true;
                                    CG_ParamSection.Parameters.Dimensions.d = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_TUBE_D);
                                    CG_ParamSection.Parameters.Dimensions.t = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_TUBE_T);
                                    index = LabelData.FindNonstd(1.0);
                                    CG_ParamSection.Parameters.DimensionsEnd.d = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_TUBE_D);
                                    CG_ParamSection.Parameters.DimensionsEnd.t = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_TUBE_T);
                                }
                                resultAnwser = true;
                                break;
                            }
                        // User boxes, rolled boxes and hollow rectangles all map to Box and read
                        // the BOX keys.
                        case IRobotBarSectionShapeType.I_BSST_USER_BOX:
                        case IRobotBarSectionShapeType.I_BSST_BOX:
                        case IRobotBarSectionShapeType.I_BSST_RECT_HOLLOW:
                            {
                                int index = LabelData.FindNonstd(0.0);
                                CG_ParamSection.Parameters.SectionType = ESectionType.eBox;
                                if (!isTapered)
                                {
									CG_ParamSection.Parameters.Tapered = false;
									CG_ParamSection.Parameters.Dimensions.b = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_B);
									CG_ParamSection.Parameters.Dimensions.h = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_H);
									CG_ParamSection.Parameters.Dimensions.tf = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_TF);
									CG_ParamSection.Parameters.Dimensions.tw = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_TW);
								}
                                else
                                {
									CG_ParamSection.Parameters.Tapered = true;
									CG_ParamSection.Parameters.Dimensions.b = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_B);
									CG_ParamSection.Parameters.Dimensions.h = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_H);
									CG_ParamSection.Parameters.Dimensions.tf = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_TF);
									CG_ParamSection.Parameters.Dimensions.tw = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_TW);
									index = LabelData.FindNonstd(1.0);
									CG_ParamSection.Parameters.DimensionsEnd.b = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_B);
									CG_ParamSection.Parameters.DimensionsEnd.h = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_H);
									CG_ParamSection.Parameters.DimensionsEnd.tf = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_TF);
									CG_ParamSection.Parameters.DimensionsEnd.tw = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_TW);
								}
                                resultAnwser = true;
                                break;
                            }
                        case IRobotBarSectionShapeType.I_BSST_USER_I_MONOSYM:
                            {
                                int index = LabelData.FindNonstd(0.0);
                                CG_ParamSection.Parameters.SectionType = ESectionType.eIShapeDOUBLET;
                                if (!isTapered)
                                {
									CG_ParamSection.Parameters.Tapered = false;
									CG_ParamSection.Parameters.Dimensions.b1 = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_II_B1);
									CG_ParamSection.Parameters.Dimensions.b2 = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_II_B2);
									CG_ParamSection.Parameters.Dimensions.h = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_II_H);
									CG_ParamSection.Parameters.Dimensions.tf1 = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_II_TF1);
									CG_ParamSection.Parameters.Dimensions.tf2 = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_II_TF2);
									CG_ParamSection.Parameters.Dimensions.tw = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_II_TW);
								}
                                else
                                {
									CG_ParamSection.Parameters.Tapered = true;
									CG_ParamSection.Parameters.Dimensions.b1 = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_II_B1);
									CG_ParamSection.Parameters.Dimensions.b2 = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_II_B2);
									CG_ParamSection.Parameters.Dimensions.h = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_II_H);
									CG_ParamSection.Parameters.Dimensions.tf1 = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_II_TF1);
									CG_ParamSection.Parameters.Dimensions.tf2 = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_II_TF2);
									CG_ParamSection.Parameters.Dimensions.tw = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_II_TW);
									index = LabelData.FindNonstd(1.0);
									CG_ParamSection.Parameters.DimensionsEnd.b1 = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_II_B1);
									CG_ParamSection.Parameters.DimensionsEnd.b2 = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_II_B2);
									CG_ParamSection.Parameters.DimensionsEnd.h = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_II_H);
									CG_ParamSection.Parameters.DimensionsEnd.tf1 = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_II_TF1);
									CG_ParamSection.Parameters.DimensionsEnd.tf2 = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_II_TF2);
									CG_ParamSection.Parameters.DimensionsEnd.tw = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_II_TW);
								}
                                resultAnwser = true;
                                break;
                            }
                        case IRobotBarSectionShapeType.I_BSST_USER_T_SHAPE:
                            {
                                int index = LabelData.FindNonstd(0.0);
                                CG_ParamSection.Parameters.SectionType = ESectionType.eTShape;
                                if (!isTapered)
                                {
									CG_ParamSection.Parameters.Tapered = false;
									CG_ParamSection.Parameters.Dimensions.h = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_T_H);
									CG_ParamSection.Parameters.Dimensions.b = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_T_B);
									CG_ParamSection.Parameters.Dimensions.tf = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_T_TF);
									CG_ParamSection.Parameters.Dimensions.tw = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_T_TW);
								}
                                else
                                {
									CG_ParamSection.Parameters.Tapered = true;
									CG_ParamSection.Parameters.Dimensions.h = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_T_H);
									CG_ParamSection.Parameters.Dimensions.b = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_T_B);
									CG_ParamSection.Parameters.Dimensions.tf = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_T_TF);
									CG_ParamSection.Parameters.Dimensions.tw = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_T_TW);
                                    index = LabelData.FindNonstd(1.0);
                                    CG_ParamSection.Parameters.DimensionsEnd.h = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_T_H);
                                    CG_ParamSection.Parameters.DimensionsEnd.b = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_T_B);
                                    CG_ParamSection.Parameters.DimensionsEnd.tf = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_T_TF);
                                    CG_ParamSection.Parameters.DimensionsEnd.tw = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_T_TW);
                                }
                                resultAnwser = true;
                                break;
                            }
                        case IRobotBarSectionShapeType.I_BSST_USER_C_SHAPE:
                        // Rolled channels share the user C-section keys and export as CSection.
                        case IRobotBarSectionShapeType.I_BSST_CHANNEL:
                            {
                                int index = LabelData.FindNonstd(0.0);
                                CG_ParamSection.Parameters.SectionType = ESectionType.eCSection;
                                if (!isTapered)
                                {
									CG_ParamSection.Parameters.Tapered = false;
									CG_ParamSection.Parameters.Dimensions.h = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_C_H);
									CG_ParamSection.Parameters.Dimensions.b = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_C_B);
									CG_ParamSection.Parameters.Dimensions.tw = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_C_TW);
									CG_ParamSection.Parameters.Dimensions.tf = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_C_TF);
								}
                                else
                                {
									CG_ParamSection.Parameters.Tapered = true;
									CG_ParamSection.Parameters.Dimensions.h = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_C_H);
									CG_ParamSection.Parameters.Dimensions.b = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_C_B);
									CG_ParamSection.Parameters.Dimensions.tw = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_C_TW);
									CG_ParamSection.Parameters.Dimensions.tf = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_C_TF);
                                    index = LabelData.FindNonstd(1.0);
                                    CG_ParamSection.Parameters.DimensionsEnd.h = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_C_H);
                                    CG_ParamSection.Parameters.DimensionsEnd.b = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_C_B);
                                    CG_ParamSection.Parameters.DimensionsEnd.tw = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_C_TW);
                                    CG_ParamSection.Parameters.DimensionsEnd.tf = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_C_TF);
                                }
                                resultAnwser = true;
                                break;
                            }
                        case IRobotBarSectionShapeType.I_BSST_USER_DRECT:
                            {
                                int index = LabelData.FindNonstd(0.0);
                                CG_ParamSection.Parameters.SectionType = ESectionType.eDoubleRectangular;
                                if (!isTapered)
                                {
                                    CG_ParamSection.Parameters.Tapered = false;
                                    CG_ParamSection.Parameters.Dimensions.b = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_DRECT_B);
                                    CG_ParamSection.Parameters.Dimensions.h = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_DRECT_H);
                                    CG_ParamSection.Parameters.Dimensions.d = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_DRECT_D);
                                }
                                else
                                {
                                    CG_ParamSection.Parameters.Tapered = true;
                                    CG_ParamSection.Parameters.Dimensions.b = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_DRECT_B);
                                    CG_ParamSection.Parameters.Dimensions.h = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_DRECT_H);
                                    CG_ParamSection.Parameters.Dimensions.d = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_DRECT_D);
                                    index = LabelData.FindNonstd(1.0);
                                    CG_ParamSection.Parameters.DimensionsEnd.b = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_DRECT_B);
                                    CG_ParamSection.Parameters.DimensionsEnd.h = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_DRECT_H);
                                    CG_ParamSection.Parameters.DimensionsEnd.d = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_DRECT_D);
                                }
                                // DRECT exports with material eRebar, matching CG2RSA_PRS, which
                                // writes DRECT only for SMX material R.
                                CG_ParamSection.Material = EMaterial.eRebar;
                                resultAnwser = true;
                                break;
                            }
                        // Wood circles are always read untapered with d only, matching the single
                        // entry CG2RSA_PRS writes for them; they export with material eRebar.
                        case IRobotBarSectionShapeType.I_BSST_WOOD_CIRC:
                            {
                                int index = LabelData.FindNonstd(0.0);
                                CG_ParamSection.Parameters.SectionType = ESectionType.eCircular;
                                CG_ParamSection.Parameters.Tapered = false;
                                CG_ParamSection.Parameters.Dimensions.d = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_TUBE_D);
                                CG_ParamSection.Material = EMaterial.eRebar;
                                resultAnwser = true;
                                break;
                            }
                        case IRobotBarSectionShapeType.I_BSST_USER_CIRC_FILLED:
                        // Round bars share the tube-diameter key with USER_CIRC_FILLED and export
                        // as Circular.
                        case IRobotBarSectionShapeType.I_BSST_ROUND_BAR:
                            {
                                int index = LabelData.FindNonstd(0.0);
                                CG_ParamSection.Parameters.SectionType = ESectionType.eCircular;
                                if (!isTapered)
                                {
                                    CG_ParamSection.Parameters.Tapered = false;
                                    CG_ParamSection.Parameters.Dimensions.d = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_TUBE_D);
                                }
                                else
                                {
                                    CG_ParamSection.Parameters.Tapered = true;
                                    CG_ParamSection.Parameters.Dimensions.d = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_TUBE_D);
                                    index = LabelData.FindNonstd(1.0);
                                    CG_ParamSection.Parameters.DimensionsEnd.d = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_TUBE_D);
                                }
                                resultAnwser = true;
                                break;
                            }
                        case IRobotBarSectionShapeType.I_BSST_USER_DBL_C:
                            {
                                int index = LabelData.FindNonstd(0.0);
                                CG_ParamSection.Parameters.SectionType = ESectionType.eDoubleC;
                                if (!isTapered)
                                {
                                    CG_ParamSection.Parameters.Tapered = false;
                                    CG_ParamSection.Parameters.Dimensions.h = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_DBL_C_H);
                                    CG_ParamSection.Parameters.Dimensions.b = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_DBL_C_B);
                                    CG_ParamSection.Parameters.Dimensions.b1 = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_DBL_C_B1);
                                    CG_ParamSection.Parameters.Dimensions.tw = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_DBL_C_TW);
                                    CG_ParamSection.Parameters.Dimensions.tf = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_DBL_C_TF);
                                }
                                else
                                {
                                    CG_ParamSection.Parameters.Tapered = true;
                                    CG_ParamSection.Parameters.Dimensions.h = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_DBL_C_H);
                                    CG_ParamSection.Parameters.Dimensions.b = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_DBL_C_B);
                                    CG_ParamSection.Parameters.Dimensions.b1 = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_DBL_C_B1);
                                    CG_ParamSection.Parameters.Dimensions.tw = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_DBL_C_TW);
                                    CG_ParamSection.Parameters.Dimensions.tf = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_DBL_C_TF);
                                    index = LabelData.FindNonstd(1.0);
                                    CG_ParamSection.Parameters.DimensionsEnd.h = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_DBL_C_H);
                                    CG_ParamSection.Parameters.DimensionsEnd.b = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_DBL_C_B);
                                    CG_ParamSection.Parameters.DimensionsEnd.b1 = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_DBL_C_B1);
                                    CG_ParamSection.Parameters.DimensionsEnd.tw = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_DBL_C_TW);
                                    CG_ParamSection.Parameters.DimensionsEnd.tf = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_DBL_C_TF);
                                }
                                resultAnwser = true;
                                break;
                            }
                        case IRobotBarSectionShapeType.I_BSST_USER_POLYGON:
                            {
                                int index = LabelData.FindNonstd(0.0);
                                // USER_POLYGON always exports as PolygonHollow. A steel Polygon
                                // written with thickness 0 therefore comes back as PolygonHollow
                                // with t = 0, and the N value is not read.
                                CG_ParamSection.Parameters.SectionType = ESectionType.ePolygonHollow;
                                if (!isTapered)
                                {
                                    CG_ParamSection.Parameters.Tapered = false;
                                    CG_ParamSection.Parameters.Dimensions.d = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGON_D);
                                    CG_ParamSection.Parameters.Dimensions.t = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGON_T);
                                }
                                else
                                {
                                    CG_ParamSection.Parameters.Tapered = true;
                                    CG_ParamSection.Parameters.Dimensions.d = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGON_D);
                                    CG_ParamSection.Parameters.Dimensions.t = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGON_T);
                                    index = LabelData.FindNonstd(1.0);
                                    CG_ParamSection.Parameters.DimensionsEnd.d = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGON_D);
                                    CG_ParamSection.Parameters.DimensionsEnd.t = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_POLYGON_T);
                                }
                                resultAnwser = true;
                                break;
                            }
                        case IRobotBarSectionShapeType.I_BSST_USER_BOX_3:
                            {
                                int index = LabelData.FindNonstd(0.0);
                                // BOX_3 labels export as HatSection, reading the same seven keys
                                // CG2RSA_PRS writes.
                                CG_ParamSection.Parameters.SectionType = ESectionType.eHatSection;
                                if (!isTapered)
                                {
                                    CG_ParamSection.Parameters.Tapered = false;
                                    CG_ParamSection.Parameters.Dimensions.h = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_3_H);
                                    CG_ParamSection.Parameters.Dimensions.b = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_3_B);
                                    CG_ParamSection.Parameters.Dimensions.b1 = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_3_B1);
                                    CG_ParamSection.Parameters.Dimensions.b2 = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_3_B2);
                                    CG_ParamSection.Parameters.Dimensions.tw = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_3_TW);
                                    CG_ParamSection.Parameters.Dimensions.tf = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_3_TF);
                                    CG_ParamSection.Parameters.Dimensions.tf2 = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_3_TF2);
                                }
                                else
                                {
                                    CG_ParamSection.Parameters.Tapered = true;
                                    CG_ParamSection.Parameters.Dimensions.h = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_3_H);
                                    CG_ParamSection.Parameters.Dimensions.b = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_3_B);
                                    CG_ParamSection.Parameters.Dimensions.b1 = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_3_B1);
                                    CG_ParamSection.Parameters.Dimensions.b2 = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_3_B2);
                                    CG_ParamSection.Parameters.Dimensions.tw = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_3_TW);
                                    CG_ParamSection.Parameters.Dimensions.tf = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_3_TF);
                                    CG_ParamSection.Parameters.Dimensions.tf2 = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_3_TF2);
                                    index = LabelData.FindNonstd(1.0);
                                    CG_ParamSection.Parameters.DimensionsEnd.h = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_3_H);
                                    CG_ParamSection.Parameters.DimensionsEnd.b = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_3_B);
                                    CG_ParamSection.Parameters.DimensionsEnd.b1 = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_3_B1);
                                    CG_ParamSection.Parameters.DimensionsEnd.b2 = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_3_B2);
                                    CG_ParamSection.Parameters.DimensionsEnd.tw = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_3_TW);
                                    CG_ParamSection.Parameters.DimensionsEnd.tf = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_3_TF);
                                    CG_ParamSection.Parameters.DimensionsEnd.tf2 = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_BOX_3_TF2);
                                }
                                resultAnwser = true;
                                break;
                            }
                        case IRobotBarSectionShapeType.I_BSST_USER_CROSS:
                            {
                                int index = LabelData.FindNonstd(0.0);
                                CG_ParamSection.Parameters.SectionType = ESectionType.eCross;
                                // Cross is always exported untapered, which matches CG2RSA_PRS
                                // converting only untapered crosses.
                                CG_ParamSection.Parameters.Tapered = false;
                                CG_ParamSection.Parameters.Dimensions.P1_L = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_CROSS_L1);
                                CG_ParamSection.Parameters.Dimensions.P1_T = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_CROSS_T1);
                                CG_ParamSection.Parameters.Dimensions.P2_L = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_CROSS_L2);
                                CG_ParamSection.Parameters.Dimensions.P2_T = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_CROSS_T2);
                                CG_ParamSection.Parameters.Dimensions.P3_L = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_CROSS_L3);
                                CG_ParamSection.Parameters.Dimensions.P3_T = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_CROSS_T3);
                                CG_ParamSection.Parameters.Dimensions.P4_L = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_CROSS_L4);
                                CG_ParamSection.Parameters.Dimensions.P4_T = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_CROSS_T4);
                                resultAnwser = true;
                                break;
                            }
                        case IRobotBarSectionShapeType.I_BSST_WOOD_RECT:
                            {
                                int index = LabelData.FindNonstd(0.0);
                                CG_ParamSection.Parameters.SectionType = ESectionType.eRectangular;
                                if (!isTapered)
                                {
                                    CG_ParamSection.Parameters.Tapered = false;
                                    CG_ParamSection.Parameters.Dimensions.b = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_B);
                                    CG_ParamSection.Parameters.Dimensions.h = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_H);
                                }
                                else
                                {
                                    CG_ParamSection.Parameters.Tapered = true;
                                    CG_ParamSection.Parameters.Dimensions.b = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_B);
                                    CG_ParamSection.Parameters.Dimensions.h = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_H);
                                    index = LabelData.FindNonstd(1.0);
                                    CG_ParamSection.Parameters.DimensionsEnd.b = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_B);
                                    CG_ParamSection.Parameters.DimensionsEnd.h = LabelData.GetNonstd(index).GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_H);
                                }
                                // Wood rectangles export as Rectangular with material eRebar, the
                                // counterpart of the material R import.
                                CG_ParamSection.Material = EMaterial.eRebar;
                                resultAnwser = true;
                                break;
                            }
                        // The concrete column shapes below are read from Concrete values and
                        // always exported untapered, even when isTapered is true.
                        case IRobotBarSectionShapeType.I_BSST_CONCR_COL_C:
                            {
                                CG_ParamSection.Parameters.SectionType = ESectionType.eCircular;
                                CG_ParamSection.Parameters.Tapered = false;
                                CG_ParamSection.Parameters.Dimensions.d = LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_D);
                                resultAnwser = true;
                                break;
                            }
                        case IRobotBarSectionShapeType.I_BSST_CONCR_COL_HC:
                            {
                                CG_ParamSection.Parameters.SectionType = ESectionType.eU180;
                                CG_ParamSection.Parameters.Tapered = false;
                                CG_ParamSection.Parameters.Dimensions.d = LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_D);
                                resultAnwser = true;
                                break;
                            }
                        case IRobotBarSectionShapeType.I_BSST_CONCR_COL_QC:
                            {
                                CG_ParamSection.Parameters.SectionType = ESectionType.eU90;
                                CG_ParamSection.Parameters.Tapered = false;
                                CG_ParamSection.Parameters.Dimensions.d = LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_D);
                                resultAnwser = true;
                                break;
                            }
                        case IRobotBarSectionShapeType.I_BSST_CONCR_COL_L:
                            {
                                CG_ParamSection.Parameters.SectionType = ESectionType.eLSection;
                                CG_ParamSection.Parameters.Tapered = false;
                                CG_ParamSection.Parameters.Dimensions.h = LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_H);
                                CG_ParamSection.Parameters.Dimensions.b = LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_B);
                                // tw and tf are recovered as B − L1 and H − H1, the inverse of the
                                // L_section import. Example: B = 0.4, L1 = 0.2, H = 0.6, H1 = 0.45
                                // give tw = 0.2 and tf = 0.15.
                                CG_ParamSection.Parameters.Dimensions.tw = LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_B) - LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_L1);
                                CG_ParamSection.Parameters.Dimensions.tf = LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_H) - LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_H1);
                                resultAnwser = true;
                                break;
                            }
                        case IRobotBarSectionShapeType.I_BSST_CONCR_COL_P:
                            {
                                CG_ParamSection.Parameters.SectionType = ESectionType.ePolygon;
                                CG_ParamSection.Parameters.Tapered = false;
                                CG_ParamSection.Parameters.Dimensions.d = LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_D);
                                resultAnwser = true;
                                break;
                            }
                        case IRobotBarSectionShapeType.I_BSST_CONCR_COL_R:
                            {
                                CG_ParamSection.Parameters.SectionType = ESectionType.eRectangular;
                                CG_ParamSection.Parameters.Tapered = false;
                                CG_ParamSection.Parameters.Dimensions.b = LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_B);
                                CG_ParamSection.Parameters.Dimensions.h = LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_H);
                                resultAnwser = true;
                                break;
                            }
                        case IRobotBarSectionShapeType.I_BSST_CONCR_COL_T:
                            {
                                // Concrete T columns export as TSection with h1, l1, h2 and l2
                                // copied directly, so a concrete TShape imported as a column comes
                                // back as a TSection.
                                CG_ParamSection.Parameters.SectionType = ESectionType.eTSection;
                                CG_ParamSection.Parameters.Tapered = false;
                                CG_ParamSection.Parameters.Dimensions.h = LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_H);
                                CG_ParamSection.Parameters.Dimensions.b = LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_B);
                                CG_ParamSection.Parameters.Dimensions.h1 = LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_H1);
                                CG_ParamSection.Parameters.Dimensions.l1 = LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_L1);
                                CG_ParamSection.Parameters.Dimensions.h2 = LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_H2);
                                CG_ParamSection.Parameters.Dimensions.l2 = LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_L2);
                                resultAnwser = true;
                                break;
                            }
                        case IRobotBarSectionShapeType.I_BSST_CONCR_COL_Z:
                            {
                                CG_ParamSection.Parameters.SectionType = ESectionType.eZSection;
                                CG_ParamSection.Parameters.Tapered = false;
                                CG_ParamSection.Parameters.Dimensions.h = LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_H);
                                CG_ParamSection.Parameters.Dimensions.b = LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_B);
                                CG_ParamSection.Parameters.Dimensions.h1 = LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_H1);
                                CG_ParamSection.Parameters.Dimensions.l1 = LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_L1);
                                CG_ParamSection.Parameters.Dimensions.h2 = LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_H2);
                                CG_ParamSection.Parameters.Dimensions.l2 = LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_L2);
                                resultAnwser = true;
                                break;
                            }
                        // Rectangular concrete beams take the end height from taperedHeight when
                        // tapered and repeat b, so only the height varies along the bar.
                        case IRobotBarSectionShapeType.I_BSST_CONCR_BEAM_RECT:
                        case IRobotBarSectionShapeType.I_BSST_CONCR_BEAM:
                            {
                                CG_ParamSection.Parameters.SectionType = ESectionType.eRectangular;
                                if (!isTapered)
                                {
                                    CG_ParamSection.Parameters.Tapered = false;
                                    CG_ParamSection.Parameters.Dimensions.h = LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_H);
                                    CG_ParamSection.Parameters.Dimensions.b = LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_B);
                                }
                                else
                                {
                                    CG_ParamSection.Parameters.Tapered = true;
                                    CG_ParamSection.Parameters.Dimensions.h = LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_H);
                                    CG_ParamSection.Parameters.Dimensions.b = LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_B);
                                    CG_ParamSection.Parameters.DimensionsEnd.h = taperedHeight;
                                    CG_ParamSection.Parameters.DimensionsEnd.b = LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_B);
                                }
                                resultAnwser = true;
                                break;
                            }
                        case IRobotBarSectionShapeType.I_BSST_CONCR_BEAM_T:
                            {
                                CG_ParamSection.Parameters.SectionType = ESectionType.eTShape;
                                if (!isTapered)
                                {
                                    CG_ParamSection.Parameters.Tapered = false;
                                    // h excludes the flange: h = H − HF. Example: H = 0.65 and HF
                                    // = 0.15 give h = 0.5, reversing the beam TShape import.
                                    CG_ParamSection.Parameters.Dimensions.h = LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_H) - LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_HF);
                                    CG_ParamSection.Parameters.Dimensions.b = LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_BF);
                                    CG_ParamSection.Parameters.Dimensions.tf = LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_HF);
                                    CG_ParamSection.Parameters.Dimensions.tw = LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_B);
                                }
                                else
                                {
                                    CG_ParamSection.Parameters.Tapered = true;
                                    CG_ParamSection.Parameters.Dimensions.h = LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_H) - LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_HF);
                                    CG_ParamSection.Parameters.Dimensions.b = LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_BF);
                                    CG_ParamSection.Parameters.Dimensions.tf = LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_HF);
                                    CG_ParamSection.Parameters.Dimensions.tw = LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_B);

                                    // The end height subtracts the same start HF from the tapered
                                    // total height, so the flange thickness is taken as constant.
                                    CG_ParamSection.Parameters.DimensionsEnd.h = taperedHeight - LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_HF);
                                    CG_ParamSection.Parameters.DimensionsEnd.b = LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_BF);
                                    CG_ParamSection.Parameters.DimensionsEnd.tf = LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_HF);
                                    CG_ParamSection.Parameters.DimensionsEnd.tw = LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_B);
                                }
                                resultAnwser = true;
                                break;
                            }
                        case IRobotBarSectionShapeType.I_BSST_CONCR_BEAM_I:
                            {
                                // Concrete I-beams export as IShapeDOUBLET. A concrete Box
                                // imported as CONCR_BEAM_I therefore returns as IShapeDOUBLET with
                                // b1 = b2 and tf1 = tf2.
                                CG_ParamSection.Parameters.SectionType = ESectionType.eIShapeDOUBLET;
                                if (!isTapered)
                                {
                                    CG_ParamSection.Parameters.Tapered = false;
                                    // h = H − HF1 − HF2. Example: H = 0.7 and HF1 = HF2 = 0.1 give
                                    // h = 0.5, reversing the import formula.
                                    CG_ParamSection.Parameters.Dimensions.h = LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_H) - LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_HF1) - LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_HF2);
                                    CG_ParamSection.Parameters.Dimensions.b1 = LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_BF1);
                                    CG_ParamSection.Parameters.Dimensions.b2 = LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_BF2);
                                    CG_ParamSection.Parameters.Dimensions.tf1 = LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_HF1);
                                    CG_ParamSection.Parameters.Dimensions.tf2 = LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_HF2);
                                    CG_ParamSection.Parameters.Dimensions.tw = LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_B);
                                }
                                else
                                {
                                    CG_ParamSection.Parameters.Tapered = true;
                                    CG_ParamSection.Parameters.Dimensions.h = LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_H) - LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_HF1) - LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_HF2);
                                    CG_ParamSection.Parameters.Dimensions.b1 = LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_BF1);
                                    CG_ParamSection.Parameters.Dimensions.b2 = LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_BF2);
                                    CG_ParamSection.Parameters.Dimensions.tf1 = LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_HF1);
                                    CG_ParamSection.Parameters.Dimensions.tf2 = LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_HF2);
                                    CG_ParamSection.Parameters.Dimensions.tw = LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_B);

                                    CG_ParamSection.Parameters.DimensionsEnd.h = taperedHeight - LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_HF1) - LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_HF2);
                                    CG_ParamSection.Parameters.DimensionsEnd.b1 = LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_BF1);
                                    CG_ParamSection.Parameters.DimensionsEnd.b2 = LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_BF2);
                                    CG_ParamSection.Parameters.DimensionsEnd.tf1 = LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_HF1);
                                    CG_ParamSection.Parameters.DimensionsEnd.tf2 = LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_HF2);
                                    CG_ParamSection.Parameters.DimensionsEnd.tw = LabelData.Concrete.GetValue(IRobotBarSectionConcreteDataValue.I_BSCDV_B);
                                }
                                resultAnwser = true;
                                break;
                            }
						// Any other shape, including database shapes and I_BSST_UNKNOWN, leaves
						// the result false, so GetCGFamilyType returns no family.
						default:
							break;
					}
				}
				catch
				{
					return false;
				}
			}
			else
			{
				// Curently section in Cable columns is replaced with single value of its Area
				RobotBarCableData cableData = (RobotBarCableData)pLabeCable.Data;
				// Cable sections carry only the area, under section type Zako, matching what
				// CG2RSA_PRS writes for cables.
				CG_ParamSection.Parameters.SectionType = ESectionType.eZako;
				CG_ParamSection.Parameters.Tapered = false;
				CG_ParamSection.Parameters.Characteristics.A = cableData.SectionAX;
				resultAnwser = true;
			}
			// Characteristics are recalculated even when the result is false, but TypeName is
			// assigned only on success.
			CG_ParamSection.Parameters.CalculataMainAxisAndCharacteristics();
			if (resultAnwser) CG_ParamSection.TypeName = SymbolName;
			return resultAnwser;
		}

        /// <summary>
        /// Only non-concrete USER_RECT labels can be filled. RECT_T is read from nonstandard entry
        /// 1 and compared exactly with zero. A null entry or any nonzero thickness returns false.
        /// </summary>
        private bool IsRMSectionFilledRect(RobotBarSectionData LabelData)
        {
            bool result = false;
            IRobotBarSectionShapeType ShapeType = LabelData.ShapeType;
            if (ShapeType == IRobotBarSectionShapeType.I_BSST_USER_RECT)
            {
                // This option detects Steel rectangular sections, made of sheets.
                // Result Yes- Rectangle filled.  No = Sheets options
                if (!LabelData.IsConcrete)
                {
                    RobotBarSectionNonstdData nonStd = LabelData.GetNonstd(1);
                    if (nonStd != null && nonStd.GetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_RECT_T) == 0) result = true;
                }
            }
            return result;
        }

        /// <summary>
        /// Returns true for concrete beam-T labels whose GAMMA angle lies within 10 of +180 or
        /// −180. Example: 175 gives |175 − 180| = 5, so true; 165 gives 15, so false; −172 gives 8,
        /// so true.
        /// </summary>
        private bool IsRMSectionInvertedT(RobotBarSectionData LabelData)
        {
            // RSA ma profile ktore sa niesymetryczne w orientacji lokalnej.
            // To musimyc sobiesledzic, gdyz profil obraca sie wraz z nimi.
            bool result = false;
            if (LabelData.ShapeType == IRobotBarSectionShapeType.I_BSST_CONCR_BEAM_T && LabelData.IsConcrete)
            {
                double angle = LabelData.GetValue(IRobotBarSectionDataValue.I_BSDV_GAMMA);
                // The tolerance is strict, so an angle of exactly 170 or 190 gives a difference of
                // 10 and returns false.
                if (Math.Abs(angle - 180) < 10 || Math.Abs(angle - -180) < 10) result = true;
            }
            return result;
        }

        /// <summary>
        /// System database directory for eDB_System, used by the first and third lookups in
        /// GetCGFamilyType.
        /// </summary>
        private string GetDataProfPath()
        {
            return TheREXFamilyConverter.GetDatabaseDirectory(ECategoryType.eDB_System);
        }

        /// <summary>
        /// User database directory for eDB_System, used by the second and fourth lookups in
        /// GetCGFamilyType.
        /// </summary>
        private string GetDataUserPath()
        {
            return TheREXFamilyConverter.GetUserDatabaseDirectory(ECategoryType.eDB_System);
        }

        /// <summary>
        /// Concrete maps to eConcrete, the wood and DRECT shapes to eRebar, and everything else to
        /// eSteelS235. The eNone start value is never returned because every branch overwrites it.
        /// </summary>
        private EMaterial RSA2CG_MaterialType(RobotBarSectionData LabelData)
        {
            EMaterial result = EMaterial.eNone;
            if (LabelData.IsConcrete) result = EMaterial.eConcrete;
            else
            {
                IRobotBarSectionShapeType shapeType = LabelData.ShapeType;
                if (shapeType == IRobotBarSectionShapeType.I_BSST_WOOD_RECT || shapeType == IRobotBarSectionShapeType.I_BSST_USER_DRECT || shapeType == IRobotBarSectionShapeType.I_BSST_WOOD_CIRC)
                {
                    result = EMaterial.eRebar;
                }
                else
                {
                    result = EMaterial.eSteelS235;
                }
            }

            return result;
        }

        /// <summary>
        /// Try get SectionNameRevit - this usually is setn from Revitsent sections or from scripts which create RFA section in Revit,
        /// Without this, the RFA'S would bear confusing automatic names. This other way we can tell which name should be used even if dbname
        /// varies.
        /// </summary>
        /// <param name="LabelData">RSA section</param>
        /// <returns>Assigned NAME_REVIT names (e.g. IPE160ProUJ), or empty string if not assigned or error </returns>
        private string SectionsDB_GetNameRevit(RobotBarSectionData LabelData)
        {
            // Exceptions from FindAlias are swallowed and an empty alias counts as missing, so
            // callers only need to test the result against "".
            string revitName = "";
            try
            {
                string value = "";
                if (LabelData.FindAlias("NAME_REVIT",out value) && value != "")
                {
                    revitName = value;
                }
            }
            catch (System.Exception)
            {
                // no assigned revit name for section
            }
            return revitName;
        }

		/// <summary>
		/// Example: alias "EURO" gives "EUROPro", or "EUROJST" for a joist.
		/// CreateNewRsaSectionDBLabel strips these suffixes after upper-casing when it goes the
		/// other way. Exceptions and an empty alias both yield "".
		/// </summary>
		private string SectionsDB_GetDBName(RobotBarSectionData LabelData)
        {
            string result = "";
            try
            {
                string rsaAlias = LabelData.GetAlias(0); // Alias number zero.
                if (rsaAlias != "") 
				{
					if (LabelData.IsJoist) result = rsaAlias + "JST";
                    else result = rsaAlias + "Pro";
				}
            }
            catch (System.Exception)
            {
                // no asigned alias
            }
            return result;
        }

        /// <summary>
        /// Only columns and beams map explicitly; every other RSA structural type becomes general
        /// framing.
        /// </summary>
        private EElementType RSA2CG_ElementType(IRobotObjectStructuralType rsaBarStructuralType)
        {
            switch (rsaBarStructuralType)
            {
                case IRobotObjectStructuralType.I_OST_COLUMN:
                    return EElementType.eStructColumn;
                case IRobotObjectStructuralType.I_OST_BEAM:
                    return EElementType.eStructBeam;
                default:
                    return EElementType.eStructFraming;
            }
        }


		/// <summary>
		/// Creates SMX Section from existing family and RSA Section dependant on the needs.
		/// creates sectionParam, sectionParamTapered or SectionDB
		/// </summary>
		/// <param name="rsaBarSectionLabel">RSA Section label</param>
		/// <param name="isCable">Is this section is defined to be for cable-type section</param>
		/// <param name="rsaBar">reference of a bar used for which to section is dependant</param>
		/// <returns></returns>
		internal Section CreateSmxSection(IRobotLabel rsaBarSectionLabel, bool isCable, RobotBar rsaBar)
        {
            Section smxSection = null;
            IRobotObjectStructuralType rsaBarStructuralType = rsaBar.StructuralType;
            string name = StripRMSectionLabelGeom(rsaBarSectionLabel.Name);

			ECategoryType CG_CategoryType;
            REXFamilyType CG_FamilyType;

            GetCGFamilyType(rsaBarSectionLabel, isCable, rsaBarStructuralType, name, out CG_CategoryType, out CG_FamilyType);
			switch (CG_CategoryType)
			{
				case ECategoryType.eParametric:
					smxSection = CreateSmxParamSection((REXFamilyType_ParamSection)CG_FamilyType, rsaBar);
					break;
				case ECategoryType.eDB_System:
					smxSection = CreateSmxDbSection((REXFamilyType_DBSection)CG_FamilyType);
					break;
				default:
					break;
			}
			
            return smxSection;
        }

        private Section CreateSmxParamSection(REXFamilyType_ParamSection family, RobotBar rsaBar)
        {
            // A null family, or one whose section type is unknown, yields a placeholder section
            // named after the bar's structural type.
            if (family == null || family.Parameters.SectionType == ESectionType.eUNKNOWN) return CreateUnknownSection(rsaBar);
            // Tapered families produce SectionParamTapered and copy end dimensions and end
            // characteristics as well. Untapered ones copy only the start groups.
            if (family.Parameters.Tapered)
            {
                var smxSectionTapered = new SectionParamTapered();
                smxSectionTapered.Certified = family.Certified;
                smxSectionTapered.Name = family.TypeName;
                smxSectionTapered.MaterialType = GetMaterialSMX(family.Material);
                smxSectionTapered.SectionType = GetSectionType(family.Parameters.SectionType);
                Autodesk.SMX.Core.Objects.UpdateProperties(smxSectionTapered.Dimensions, family.Parameters.Dimensions);
                Autodesk.SMX.Core.Objects.UpdateProperties(smxSectionTapered.Characteristics, family.Parameters.Characteristics);
                Autodesk.SMX.Core.Objects.UpdateProperties(smxSectionTapered.DimensionsEnd, family.Parameters.DimensionsEnd);
                Autodesk.SMX.Core.Objects.UpdateProperties(smxSectionTapered.CharacteristicsEnd, family.Parameters.CharacteristicsEnd);
                return smxSectionTapered;
            }
            else
            {
                var smxSection = new SectionParam();
                smxSection.Certified = family.Certified;
                smxSection.Name = family.TypeName;
                smxSection.MaterialType = GetMaterialSMX(family.Material);
                smxSection.SectionType = GetSectionType(family.Parameters.SectionType);
                Autodesk.SMX.Core.Objects.UpdateProperties(smxSection.Dimensions, family.Parameters.Dimensions);
                Autodesk.SMX.Core.Objects.UpdateProperties(smxSection.Characteristics, family.Parameters.Characteristics);
                return smxSection;
            }
        }

        /// <summary>
        /// Converting CG's material into SMX equivalent
        /// </summary>
        /// <param name="mat">Material from CONTENT_GENERATOR</param>
        /// <returns>Equivalent material in SMX</returns>
        private MaterialType GetMaterialSMX(EMaterial mat)
        {
            // Materials outside the four listed map to Other.
            switch (mat) {
                case EMaterial.eConcrete:
                    return MaterialType.C;
                case EMaterial.eSteelS235:
                    return MaterialType.S235;
                case EMaterial.eRebar:
                    return MaterialType.R;
                case EMaterial.eAluminium:
                    return MaterialType.A;
                default:
                    return MaterialType.Other;
            }
        }

		/// <summary>
		/// Converting CG's Section geom type into SMX equivalent
		/// </summary>
		/// <param name="sectionType">SectionG eometry type from CONTENT_GENERATOR</param>
		/// <returns>SectionG equivalent type in SMX</returns>
		private SectionType GetSectionType(ESectionType sectionType)
        {
            // The conversion goes through Objects.GetEnumType with both enum types, not through a
            // table in this class.
            return (SectionType)Objects.GetEnumType(sectionType, typeof(ESectionType), typeof(Schema.SectionType));
        }

        private Section CreateUnknownSection(RobotBar rsaBar)
        {
            string smxSectionName = "";
            MaterialType smxMaterialType = MaterialType.Other;
            // The name is the structural type's enum member name plus "_Unknown", for example
            // "I_OST_COLUMN_Unknown". The result is a plain Section, neither SectionParam nor
            // SectionDB.
            smxSectionName = rsaBar.StructuralType.ToString() + "_Unknown";
            
            return new Section
            {
                Certified = false,
                Name = smxSectionName,
                MaterialType = smxMaterialType
            };
        }


        /// <summary>
        /// Converting CG's Section database type into SMX
        /// </summary>
        /// <param name="family">Family conerted from CGs database</param>
        /// <returns>SectionDB representing CG  family in SMX or null(indicating error)</returns>
        private Section CreateSmxDbSection(REXFamilyType_DBSection family)
        {
            // A null family returns null, which CreateSmxSection passes on. ROName and RONameRevit
            // are stored so that a later import can rebuild the label through
            // CreateNewRsaSectionDBLabel.
            if (family == null) return null;
            return new SectionDB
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
    }
}
