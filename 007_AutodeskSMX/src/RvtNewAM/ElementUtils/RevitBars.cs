/*
 * Transfers structural bars between Revit analytical members and an SMX model in both directions.
 * Export walks the analytical members queued for export and reads each one's end points, section,
 * material, end releases, cross-section rotation (gamma), structural role and tessellation. It
 * then replaces the matching SMX Bar, or adds a new one, and records the pairing in the session id
 * map. Import takes the INSERT and UPDATE actions on the Bars table of a transfer plan and runs
 * them through the base tool's ImportElement: columns first, then all other bars. A regeneration
 * precedes applying gamma and releases, and an optional refinement loop runs at the end. The
 * GetRefinedStructuralType overloads decide column versus beam from the ratio of a bar's
 * horizontal projection to its length.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Media.Media3D;
using Autodesk.Revit.Creation;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Structure;
using Autodesk.SMX.Core;
using Autodesk.SMX.Core.Schema;
using REX.Common.Geometry;
using REX.Common.Revit.Geometry;
using Curve = Autodesk.Revit.DB.Curve;
using Autodesk.SMX.RvtNewAM.Geometry;

namespace Autodesk.SMX.RvtNewAM.ElementUtils
{
	/// <summary>
	/// Bar exporter and importer; every Revit document access goes through the RevitAccess passed
	/// to the base tool.
	/// </summary>
	public class RevitBars : RevitBaseTool
	{
		#region Constants

		/// <summary>
		/// Slope limit, about 0.349 rad; a non-column bar inclined more than this from horizontal
		/// is created as a brace instead of a beam.
		/// </summary>
		private const double MAX_AUTO_BEAM_ANGLE_RAD = 20 * Math.PI / 180;
		#endregion Constants

		#region Data Members

		/// <summary>
		/// SMX bar id to Revit family instance; emptied again at the start of every import.
		/// </summary>
		private Dictionary<long, FamilyInstance> _MappedImportedElements;
		/// <summary>
		/// SMX bar id to the analytical member created or updated for it during the current import;
		/// filled by the creation and update hooks.
		/// </summary>
		private Dictionary<long, AnalyticalMember> _MappedImportedElementsAM;

		/// <summary>
		/// Created lazily by the first GetNeutralAxis call and reused after that.
		/// </summary>
		private REXAnalyseElement _ElementAnalyzer = null;

		/// <summary>
		/// Set the first time a pinned member is met during an update, so that the pinned-elements
		/// warning is sent only once per instance.
		/// </summary>
		private bool PinnedMembersExist;

		#endregion //Data Members

		#region Constructor

		/// <summary>
		/// Initializes a new instance of the RevitBars class
		/// </summary>
		/// <param name="revitAccess"></param>
		public RevitBars ( RevitAccess revitAccess ) : base(revitAccess)
		{
			_MappedImportedElements = new Dictionary<long, FamilyInstance>();
			_MappedImportedElementsAM = new Dictionary<long, AnalyticalMember>();
		}
		#endregion //Constructor

		/// <summary>
		/// Turns every AnalyticalMember in the export set into an SMX Bar. An existing bar is
		/// cloned, removed and re-added, which keeps its SMX id and attributes while letting its
		/// geometry and properties be rewritten.
		/// </summary>
		public override void ExportToSMX( )
		{
			// Bars not selected for export -> nothing need to be exported
			if (!RevitExporter.Settings.ExportBars)
				return;

			//Enumerable cast
			IEnumerable<AnalyticalMember> elements =
			        from e
			        in RevitExporter.Elements2Export.Values
			        where e is AnalyticalMember
			        select (AnalyticalMember)e;

			// Count() runs the filtering query once here, and the foreach below runs it again.
			MessageStartElementsProcess(typeof(Bar), elements.Count());
			// Export bars
			foreach (AnalyticalMember member in elements)
			{
				Autodesk.Revit.DB.Element element = RevitAccess.RevitDocument.GetElement(member.SectionTypeId);
				MessageProcessElement(typeof(Bar), member.Id.ToString());

				// The native id map returns null when this member was never exported before; that
				// null selects the new-bar branch below.
				IdMapElem smxIdMap = RevitExporter.SessionData.BarsIdMap.ByNativeId[member.Id.Value];

				XYZ startPoint; XYZ endPoint;
				// GetRevitMember always returns true, so this skip is never taken in the shown
				// code.
				if (!GetRevitMember(member, out startPoint, out endPoint))
					continue;
				{
					Bar smxBar;
					// Re-export: the old bar is cloned before removal so that fields this method
					// does not set survive the update.
					if (smxIdMap != null)
					{
						// BarsById is keyed by SMX id, which comes from the session map entry
						// found above.
						Bar smxBarOld = RevitExporter.CurrentModelSMX.Data.BarsById[smxIdMap.SmxId];
						smxBar = smxBarOld.Clone() as Bar;

						//Remove existing bar
						RevitExporter.CurrentModelSMX.Data.Bars.Remove(smxBarOld);
					}
					else
					{
						smxBar = new Bar();
					}


					//Set Bar data
					smxBar.StartNode = RevitExporter.CurrentModelSMX.Data.EnsureNode(RevitExporter.CSTransform.GetPointInCoordSystemSMX(startPoint)).Id;
					smxBar.EndNode = RevitExporter.CurrentModelSMX.Data.EnsureNode(RevitExporter.CSTransform.GetPointInCoordSystemSMX(endPoint)).Id;

					// Stores the Revit element id on the SMX bar; the import side reads it back
					// with GetSmxRevitId to find the member again.
					RevitExternalSmxParams.SetSmxRevitId(smxBar, member.Id);

					//Section
					if (member.SectionTypeId.Value > -1)
					{
						// A negative section type id means no section is assigned, so SectionId is
						// left as it was, either from the clone or as the default.
						FamilySymbol familySymbol = RevitAccess.RevitDocument.GetElement(member.SectionTypeId) as FamilySymbol;      //section?
						long sectionId = RevitExporter.Families.AddSection(familySymbol);                    //SMX sectionId
						smxBar.SectionId = sectionId;
					}


					//Material
					if (member.MaterialId.Value > -1)
					{
						Autodesk.Revit.DB.Element material = RevitAccess.RevitDocument.GetElement(member.MaterialId);
						long materialId = RevitExporter.Families.AddMaterial(material);//SMX materialId
						smxBar.MaterialId = materialId;
					}

					// Two release entries are read, one per end; each entry's Start flag tells
					// which end it describes.
					IList<ReleaseConditions> releaseConditionsAM = member.GetReleaseConditions();

					// True when this end has any released degree of freedom; used below to decide
					// whether any release list is written at all.
					bool atLeastOneNotZero0 = releaseConditionsAM[0].Fx || releaseConditionsAM[0].Fy || releaseConditionsAM[0].Fz ||
					                          releaseConditionsAM[0].Mx || releaseConditionsAM[0].My || releaseConditionsAM[0].Mz;

					// Six flags in the order Fx, Fy, Fz, Mx, My, Mz, each stored as 0 or 1; for
					// example, only Fx released gives [1,0,0,0,0,0].
					IList<long> releases0 = new List<long>();
					releases0.Add(Convert.ToInt64(releaseConditionsAM[0].Fx));
					releases0.Add(Convert.ToInt64(releaseConditionsAM[0].Fy));
					releases0.Add(Convert.ToInt64(releaseConditionsAM[0].Fz));
					releases0.Add(Convert.ToInt64(releaseConditionsAM[0].Mx));
					releases0.Add(Convert.ToInt64(releaseConditionsAM[0].My));
					releases0.Add(Convert.ToInt64(releaseConditionsAM[0].Mz));

					bool atLeastOneNotZero1 = releaseConditionsAM[1].Fx || releaseConditionsAM[1].Fy || releaseConditionsAM[1].Fz ||
					                          releaseConditionsAM[1].Mx || releaseConditionsAM[1].My || releaseConditionsAM[1].Mz;

					IList<long> releases1 = new List<long>();
					releases1.Add(Convert.ToInt64(releaseConditionsAM[1].Fx));
					releases1.Add(Convert.ToInt64(releaseConditionsAM[1].Fy));
					releases1.Add(Convert.ToInt64(releaseConditionsAM[1].Fz));
					releases1.Add(Convert.ToInt64(releaseConditionsAM[1].Mx));
					releases1.Add(Convert.ToInt64(releaseConditionsAM[1].My));
					releases1.Add(Convert.ToInt64(releaseConditionsAM[1].Mz));

					// When neither end has a release, StartReleases and EndReleases keep the
					// cloned or default values.
					if (atLeastOneNotZero0 | atLeastOneNotZero1)
					{
						// The entry is routed by its own Start flag rather than by its index in
						// the list.
						if (releaseConditionsAM[0].Start == true)
						{
							smxBar.StartReleases = new System.Collections.ObjectModel.ObservableCollection<long>(releases0);
						}
						else
						{
							smxBar.EndReleases = new System.Collections.ObjectModel.ObservableCollection<long>(releases0);
						}
						if (releaseConditionsAM[1].Start == true)
						{
							smxBar.StartReleases = new System.Collections.ObjectModel.ObservableCollection<long>(releases1);
						}
						else
						{
							smxBar.EndReleases = new System.Collections.ObjectModel.ObservableCollection<long>(releases1);
						}
					}

					//rotation
					double gamma = GetRevitBarGammaDeg(member);
					// Angles within the tolerance of zero are written as exactly 0.
					if (Autodesk.SMX.Core.Geometry.AngleEqual(gamma, 0))
						smxBar.Gamma = 0;                                   //avoid a gamma = -0
					else
						smxBar.Gamma = gamma;

					// Revit roles map to SMX types: Unset gives Free, Member gives
					// ColumnPerimetralThreeNodes, Girder gives BeamThreeNodes. Any other role
					// leaves the type and name untouched.
					switch (member.StructuralRole)
					{
						case AnalyticalStructuralRole.StructuralRoleUnset:
							smxBar.StructuralType = BarStructuralType.Free;
							smxBar.Name = string.Format("Member {0}", member.Id.ToString());
							break;
						case AnalyticalStructuralRole.StructuralRoleMember:
							smxBar.StructuralType = BarStructuralType.ColumnPerimetralThreeNodes;
							smxBar.Name = string.Format("Member {0}", member.Id.ToString());
							break;
						case AnalyticalStructuralRole.StructuralRoleBeam:
							smxBar.StructuralType = BarStructuralType.Beam;
							smxBar.Name = string.Format("Beam {0}", member.Id.ToString());
							break;
						case AnalyticalStructuralRole.StructuralRoleGirder:
							smxBar.StructuralType = BarStructuralType.BeamThreeNodes;
							smxBar.StructuralInstanceUsage = Autodesk.SMX.Core.Schema.StructuralInstanceUsage.Girder;
							smxBar.Name = string.Format("Girder {0}", member.Id.ToString());
							break;
						case AnalyticalStructuralRole.StructuralRoleColumn:
							smxBar.StructuralType = BarStructuralType.Column;
							smxBar.StructuralInstanceUsage = Autodesk.SMX.Core.Schema.StructuralInstanceUsage.Column;
							smxBar.Name = string.Format("Column {0}", member.Id.ToString());
							break;
						default:
							break;
					}


					//Tessellation
					IList<XYZ> tessellation = GetRevitBarTessellation(member);
					// A straight member tessellates to its two end points, so only curved members
					// with three or more distinct points keep a tessellation. Each point becomes
					// an SMX node id.
					if (tessellation != null && tessellation.Count > 2)
					{
						smxBar.Tessellation = new System.Collections.ObjectModel.ObservableCollection<long>(tessellation.Select(p => RevitExporter.CurrentModelSMX.Data.EnsureNode(RevitExporter.CSTransform.GetPointInCoordSystemSMX(p)).Id));
					}
					else
					{
						smxBar.Tessellation = null;
					}


					// The bar is added only after all fields are set, and the session map is
					// updated with the same object.
					RevitExporter.CurrentModelSMX.Data.Bars.Add(smxBar);
					RevitExporter.SessionData.AddBar(member.Id.Value, smxBar);
					// Selection state is taken from the Revit selection of the member.
					smxBar.Selected = RevitExporter.IsSelected(member, true);       //mark as selected
				}
			}
			MessageEndElementsProcess(typeof(Bar));
		}

		/// <summary>
		/// Finds the axis through the centres of the element's first two section profiles and
		/// returns their SMX node ids. Any exception, or a null profile array, yields -1 for both
		/// nodes and false.
		/// </summary>
		public bool GetNeutralAxis(FamilyInstance familyInstance, out long startNode, out long endNode)
		{
			if (_ElementAnalyzer == null)
				_ElementAnalyzer = new REXAnalyseElement(RevitExporter.RevitDocument);
			try
			{
				// Profiles are read at medium detail level; index 0 and 1 are taken as the two
				// ends.
				REXCompoundSectionProfile[] profiles = _ElementAnalyzer.GetProfiles(familyInstance, Autodesk.Revit.DB.ViewDetailLevel.Medium, true);
				if (profiles != null)
				{
					// Profile centres are local to each profile, so they are moved to global
					// coordinates with the profile transform before the SMX conversion.
					REXxyz ptCenter0 = profiles[0].GetCenter();
					REXxyz ptCenter1 = profiles[1].GetCenter();
					REXxyz vCenter0 = REXGeometry.TransformSinglePt2Global(ptCenter0, profiles[0].Transform);
					REXxyz vCenter1 = REXGeometry.TransformSinglePt2Global(ptCenter1, profiles[1].Transform);
					Point3D origGlob0 = RevitExporter.CSTransform.GetPointInCoordSystemSMX(new XYZ(vCenter0.x, vCenter0.y, vCenter0.z));
					Point3D origGlob1 = RevitExporter.CSTransform.GetPointInCoordSystemSMX(new XYZ(vCenter1.x, vCenter1.y, vCenter1.z));

					startNode = RevitExporter.CurrentModelSMX.Data.EnsureNode(origGlob0).Id;
					endNode = RevitExporter.CurrentModelSMX.Data.EnsureNode(origGlob1).Id;
					return true;
				}
			}
			catch
			{
			}

			// Reached on null profiles or after a swallowed exception.
			startNode = -1;
			endNode = -1;
			return false;
		}

		/// <summary>
		/// Beam, Brace and Column map one to one; every other Revit structural type becomes Free.
		/// </summary>
		private BarStructuralType GetStructuralType(FamilyInstance famInstance)
		{
			switch (famInstance.StructuralType)
			{
				case StructuralType.Beam:                   // Beam, horizontal structural element
					return BarStructuralType.Beam;
				case StructuralType.Brace:
					return BarStructuralType.Brace;
				case StructuralType.Column:                 // Column, vertical structural member
					return BarStructuralType.Column;
				default:
					return BarStructuralType.Free;
			}
		}

		/// <summary>
		/// One-to-one mapping between the Revit and SMX usage enums; values not listed become
		/// Undefined.
		/// </summary>
		private Autodesk.SMX.Core.Schema.StructuralInstanceUsage GetStructuralUsage(FamilyInstance famInstance)
		{
			switch (famInstance.StructuralUsage)
			{
				case Autodesk.Revit.DB.Structure.StructuralInstanceUsage.TrussChord:
					return Autodesk.SMX.Core.Schema.StructuralInstanceUsage.TrussChord;
				case Autodesk.Revit.DB.Structure.StructuralInstanceUsage.HorizontalBracing:
					return Autodesk.SMX.Core.Schema.StructuralInstanceUsage.HorizontalBracing;
				case Autodesk.Revit.DB.Structure.StructuralInstanceUsage.Column:
					return Autodesk.SMX.Core.Schema.StructuralInstanceUsage.Column;
				case Autodesk.Revit.DB.Structure.StructuralInstanceUsage.Girder:
					return Autodesk.SMX.Core.Schema.StructuralInstanceUsage.Girder;
				case Autodesk.Revit.DB.Structure.StructuralInstanceUsage.KickerBracing:
					return Autodesk.SMX.Core.Schema.StructuralInstanceUsage.KickerBracing;
				case Autodesk.Revit.DB.Structure.StructuralInstanceUsage.Joist:
					return Autodesk.SMX.Core.Schema.StructuralInstanceUsage.Joist;
				case Autodesk.Revit.DB.Structure.StructuralInstanceUsage.Other:
					return Autodesk.SMX.Core.Schema.StructuralInstanceUsage.Other;
				case Autodesk.Revit.DB.Structure.StructuralInstanceUsage.Brace:
					return Autodesk.SMX.Core.Schema.StructuralInstanceUsage.Brace;
				case Autodesk.Revit.DB.Structure.StructuralInstanceUsage.Purlin:
					return Autodesk.SMX.Core.Schema.StructuralInstanceUsage.Purlin;
				case Autodesk.Revit.DB.Structure.StructuralInstanceUsage.TrussWeb:
					return Autodesk.SMX.Core.Schema.StructuralInstanceUsage.TrussWeb;
				case Autodesk.Revit.DB.Structure.StructuralInstanceUsage.Automatic:
					return Autodesk.SMX.Core.Schema.StructuralInstanceUsage.Automatic;
				case Autodesk.Revit.DB.Structure.StructuralInstanceUsage.Wall:
					return Autodesk.SMX.Core.Schema.StructuralInstanceUsage.Wall;
				default:
					return Autodesk.SMX.Core.Schema.StructuralInstanceUsage.Undefined;
			}
		}

		/// <summary>
		/// Wraps the member's single curve in a list so the shared tessellation routine can be
		/// used.
		/// </summary>
		private IList<XYZ> GetRevitBarTessellation(AnalyticalMember am)
		{
			IList<Curve> cs = new List<Curve>();
			cs.Add(am.GetCurve());
			if (cs == null || cs.Count == 0)
				return null;
			return GetCurvesTessellation(cs);
		}

		/// <summary>
		/// Concatenates the tessellation points of all curves and drops a point that lies within
		/// Eps of the previous one, so shared joints between consecutive curves appear once.
		/// </summary>
		private static IList<XYZ> GetCurvesTessellation(IList<Curve> curves)
		{
			List<XYZ> pts = new List<XYZ>();
			foreach (Curve crv in curves)
			{
				foreach (XYZ p in crv.Tessellate())
				{
					// Compares only with the last kept point, so a point is dropped only when it
					// repeats its neighbour.
					if (pts.Count == 0 || pts.Last().DistanceTo(p) > Autodesk.SMX.Core.Geometry.Eps)
						pts.Add(p);
				}
			}
			return pts;
		}

		/// <summary>
		/// Returns the member curve's parameter 0 and 1 end points in Revit coordinates.
		/// </summary>
		public bool GetRevitMember(AnalyticalMember am, out XYZ pointStart, out XYZ pointEnd)
		{
			pointStart = new XYZ();
			pointEnd = new XYZ();
			pointStart = am.GetCurve().GetEndPoint(0);
			pointEnd = am.GetCurve().GetEndPoint(1);

			return true;
		}

		/// <summary>
		/// Adds an SMX rigid link for each analytical link unless one between the same two nodes
		/// already exists. Each element is cast to AnalyticalLink by the foreach, which throws for
		/// any other element type.
		/// </summary>
		private void AddRevitRigidLinks(IList<Autodesk.Revit.DB.Element> AnalyticalLinks)
		{
			foreach (AnalyticalLink aLink in AnalyticalLinks)
			{
				Point3D origGlob0 = this.RevitAccess.CSTransform.GetPointInCoordSystemSMX(aLink.Start);
				Point3D origGlob1 = this.RevitAccess.CSTransform.GetPointInCoordSystemSMX(aLink.End);

				Node node0 = RevitExporter.CurrentModelSMX.Data.EnsureNode(origGlob0);
				Node node1 = RevitExporter.CurrentModelSMX.Data.EnsureNode(origGlob1);
				// The lookup is by node pair, so a second Revit link between the same points adds
				// nothing.
				RigidLink link = RevitExporter.CurrentModelSMX.Data.GetExistingRigidLink(node0.Id, node1.Id);
				if (link == null)
				{
					link = new RigidLink
					{
						StartNode = RevitExporter.CurrentModelSMX.Data.EnsureNode(origGlob0).Id,
						EndNode = RevitExporter.CurrentModelSMX.Data.EnsureNode(origGlob1).Id
					};
					RevitExternalSmxParams.SetSmxRevitId(link, aLink.Id);
					RevitExporter.CurrentModelSMX.Data.RigidLinks.Add(link);
				}
			}
		}

		/// <summary>
		/// Returns null when no member was mapped for this SMX id during the current import.
		/// </summary>
		public AnalyticalMember GetMappedImportedElementAM(long importedSMXid)
		{
			AnalyticalMember revitElement;
			return !_MappedImportedElementsAM.TryGetValue(importedSMXid, out revitElement) ? null : revitElement;
		}

		/// <summary>
		/// Looks in the family instance map, which ImportFromSMX resets and nothing in this class
		/// fills.
		/// </summary>
		public FamilyInstance GetMappedImportedElement(int importedSMXid)
		{
			FamilyInstance revitElement;
			return !_MappedImportedElements.TryGetValue(importedSMXid, out revitElement) ? null : revitElement;
		}

		/// <summary>
		/// Accepts an existing Revit element only when it is an analytical member, whatever the SMX
		/// type argument.
		/// </summary>
		protected override bool VerifyExistingElement<Tsmx>( Autodesk.Revit.DB.Element rvtElement)
		{
			return rvtElement is AnalyticalMember;
		}

		/// <summary>
		/// Creation hook for an imported bar. The mapping is recorded even when creation returns
		/// null, and Dictionary.Add throws if the same SMX id is added twice.
		/// </summary>
		protected override Autodesk.Revit.DB.Element CreateNewRevitElement<T>( Autodesk.SMX.Core.Schema.Element importedElement, out bool createInSMXIffailed)
		{
			createInSMXIffailed = true;
			Bar importedBar = importedElement as Bar;
			AnalyticalMember rstBar = CreateRevitBarAM(importedBar, RevitImporter.ImportedModelSMX, RevitImporter.CSTransform);
			_MappedImportedElementsAM.Add(importedElement.Id, rstBar);

			// A bar with the RobotSuperBar attribute set to "1" clears the flag, so a failed
			// creation is not kept in SMX.
			if (ExternalParameters.GetSmxAttribute(importedBar, "RobotSuperBar") == "1")
				createInSMXIffailed = false;

			return rstBar;
		}

		/// <summary>
		/// Update hook: records the mapping first, then rewrites section, role, material and
		/// placement.
		/// </summary>
		protected override void UpdateRevitElement<T>( Autodesk.SMX.Core.Schema.Element importedElement, Autodesk.Revit.DB.Element revitElement)
		{
			_MappedImportedElementsAM.Add(importedElement.Id, revitElement as AnalyticalMember);
			UpdateRevitBar(revitElement as AnalyticalMember, importedElement as Bar, RevitImporter.ImportedModelSMX, RevitImporter.CSTransform);
		}


		/// <summary>
		/// Imports SMX file into RST Model.
		/// </summary>
		public void ImportFromSMX( TransferPlan plan)
		{
			//prepare and do "second-third level actions"
			List<TransferAction> insertUpdateActions = plan.Actions.Where(a => a.AffectedTable == ETable.Bars && (a.Kind == TransferAction.ActionKind.INSERT || a.Kind == TransferAction.ActionKind.UPDATE)).ToList();

			// Progress is reported against all bars in the imported model, not only against the
			// insert and update actions.
			MessageStartElementsProcess(typeof(Bar), RevitImporter.ImportedModelSMX.Data.Bars.Count);
			// Fresh maps per import, so ids from a previous run cannot resolve to old elements.
			_MappedImportedElements = new Dictionary<long, FamilyInstance>();
			_MappedImportedElementsAM = new Dictionary<long, AnalyticalMember>();

			// Each action's type is refined once from its first incoming bar in raw SMX
			// coordinates. This decides the pass in which it runs: refined Column goes first,
			// everything else second.
			Dictionary<TransferAction, BarStructuralType> action2BarStructuralType = insertUpdateActions.ToDictionary(a => a, a => GetRefinedStructuralType(plan.IncomingModel.Data,  plan.getIncomingEntities<Bar>(a).FirstOrDefault()));

			// PASS 1: Columns
			foreach (TransferAction action in insertUpdateActions.Where(a => action2BarStructuralType[a] == BarStructuralType.Column))
			{
				// Columns are created or updated before the other bars.
				this.ImportElement<Bar>(plan, action);
			}

			// Regeneration makes the new columns' geometry and transforms current before gamma and
			// releases are applied, since gamma is read back from the member's transform.
			RevitImporter.RevitDocument.Regenerate();


			// Second loop over the same columns; settings are applied only after all columns exist
			// and the document has regenerated.
			foreach (TransferAction action in insertUpdateActions.Where(a => action2BarStructuralType[a] == BarStructuralType.Column))
			{
				BarStructuralType elemType = action2BarStructuralType[action];
				ApplyBarSettingsFromAction(plan, action, elemType);

			}


			// PASS 2, first: Create bars
			foreach (TransferAction action in insertUpdateActions.Where(a =>  action2BarStructuralType[a] != BarStructuralType.Column))
			{
				// Non-column bars follow the same create, regenerate, then apply-settings order as
				// columns.
				this.ImportElement<Bar>(plan, action);
			}
			
			// Needed for the same reason as after the columns: gamma is computed from regenerated
			// geometry.
			RevitImporter.RevitDocument.Regenerate();

			// PASS 2, second: apply parameters
			foreach (TransferAction action in insertUpdateActions.Where(a => action2BarStructuralType[a] != BarStructuralType.Column))
			{
				BarStructuralType elemType = action2BarStructuralType[action];
				ApplyBarSettingsFromAction(plan, action, elemType);

			}

			// The refinement loop is skipped for incoming models whose ForeignIdName is "ReactId".
			if (plan.IncomingModel.Data.ForeignIdName != "ReactId")
			{
				// PASS 3: Iterate on potential refinements
				// iterate with regeneration loop
				for (int i = 0; i < 3; i++)                                                     
				{
					// Regenerates before every refinement pass, including the first.
					RevitImporter.RevitDocument.Regenerate();
					// At most three passes; only the second one forces changes. The loop stops as
					// soon as a pass reports no effective change.
					if (!BarsAmRefinementLoop(plan, insertUpdateActions, i == 1))
						break;
				}
			}

			MessageEndElementsProcess(typeof(Bar));
		}

		/// <summary>
		/// One refinement pass over all insert and update actions; returns true if any placement
		/// call reported a change. Errors are reported per action, and the pass goes on with the
		/// next action.
		/// </summary>
		private bool BarsAmRefinementLoop( TransferPlan plan,  List<TransferAction> insertUpdateActions, bool forceChange)
		{
			bool effectiveChange = false;
			foreach (TransferAction action in insertUpdateActions)
			{
				try
				{

					IEnumerable<Bar> smxNodes = plan.getIncomingEntities<Bar>(action);
					//perform actions
					if (smxNodes.Count() > 1)
					{
						// Actions whose entity set holds more than one bar are skipped.
						continue;
					}

					Bar smxNode = smxNodes.FirstOrDefault();

					if (smxNode == null)
						continue;                   // no sense for remove actions

					long? revitIdBar = RevitExternalSmxParams.GetSmxRevitId(smxNode);
					if (revitIdBar == null)
						continue;

					// The element is fetched as a FamilyInstance, so the FamilyInstance overload
					// of EnsureAnalModelLinePlacement is the one called. That overload returns
					// true, so any action reaching it counts as a change.
					FamilyInstance famInstance = RevitAccess.RevitDocument.GetElement(RevitExternalSmxParams.Int2ElementId(revitIdBar)) as FamilyInstance;

					if (this.EnsureAnalModelLinePlacement(famInstance, smxNode, plan.IncomingModel, RevitImporter.CSTransform, forceChange))
						effectiveChange = true;
				}
				catch (Exception rex)
				{                                                         // incorrect Revit actions -> store into existing Message structure  
					RevitImporter.HandleImportException(plan, action, rex);
				}

			}
			// False only when no action reached the placement call.
			return effectiveChange;
		}

		/// <summary>
		/// Applies gamma and end releases from the action's single incoming bar to its Revit
		/// member. Sets of more than one bar, super bars, bars with no stored Revit id, and
		/// elements that are not analytical members are left alone.
		/// </summary>
		void ApplyBarSettingsFromAction( TransferPlan plan, TransferAction action, BarStructuralType structuralType)
		{
			try
			{
				IEnumerable<Bar> smxNodes = plan.getIncomingEntities<Bar>(action);
				//ignore entity set change (see specific scenario report)
				if (smxNodes.Count() <= 1)
				{
					// Count is at most one here, so SingleOrDefault cannot throw for a duplicate.
					Bar smxBar = smxNodes.SingleOrDefault();
					if (smxBar != null)
					{
						// Bars carrying the RobotSuperBar attribute "1" get neither gamma nor
						// releases.
						if (ExternalParameters.GetSmxAttribute(smxBar, "RobotSuperBar") == "1") //skip super bars
							return;

						long? revitId = RevitExternalSmxParams.GetSmxRevitId(smxBar);
						if (revitId != null)
						{
							AnalyticalMember analyticalMember = RevitAccess.RevitDocument.GetElement(RevitExternalSmxParams.Int2ElementId(revitId)) as AnalyticalMember;
							if (analyticalMember != null)
							{
								// Bar local-x axis is aligned with global axes (for vertical elements, the major axis is the global x axis)
								analyticalMember.CrossSectionRotation = 0;  // reset rotation before applying gamma
								// The rotation was zeroed just above, so the current gamma read
								// inside is that of the unrotated section. The difference to the
								// target is then applied as a whole.
								SetRevitBarGamma(analyticalMember, smxBar.Gamma);   // Rotation is only accessible using the API

								// The current conditions are read but not used; the member's
								// releases are overwritten from the SMX lists below.
								IList<ReleaseConditions> releaseConditionsAM = analyticalMember.GetReleaseConditions();
								IList<long> releases = smxBar.StartReleases;
								// A release list counts only with exactly six entries in Fx, Fy,
								// Fz, Mx, My, Mz order; any other length is treated as absent and
								// the end is set to Fixed.
								if (releases != null && releases.Count == 6)
								{
									// Any nonzero entry makes the end released. Convert.ToBoolean
									// maps each nonzero value to true, so [0,0,0,0,1,1] releases
									// My and Mz at the start.
									if (releases.Any(r => r != 0))
									{
										// Constructed for the start end; the Start flag is also
										// set explicitly so SetReleaseConditions applies it to
										// that end.
										ReleaseConditions rlsCondo = new ReleaseConditions(true);
										rlsCondo.Start = true;
										rlsCondo.Fx = Convert.ToBoolean(releases[0]);
										rlsCondo.Fy = Convert.ToBoolean(releases[1]);
										rlsCondo.Fz = Convert.ToBoolean(releases[2]);
										rlsCondo.Mx = Convert.ToBoolean(releases[3]);
										rlsCondo.My = Convert.ToBoolean(releases[4]);
										rlsCondo.Mz = Convert.ToBoolean(releases[5]);
										analyticalMember.SetReleaseConditions(rlsCondo);
									}
									else
									{
										// when bar has no releases, force release type to 'fixed' 
										// because after duplication of an existing Revit beam, is not properly set.
										analyticalMember.SetReleaseType(true, Autodesk.Revit.DB.Structure.ReleaseType.Fixed);
									}
								}
								else
								{
									// when bar releases property not specified, force release type to 'fixed' 
									// because after duplication of an existing Revit beam, is not properly set.
									analyticalMember.SetReleaseType(true, Autodesk.Revit.DB.Structure.ReleaseType.Fixed);
								}

								// Same rules for the end: the false start flag passed to both
								// calls targets the other end of the member.
								releases = smxBar.EndReleases;
								if (releases != null && releases.Count == 6)
								{
									if (releases.Any(r => r != 0))
									{
										ReleaseConditions rlsCondo = new ReleaseConditions(false);
										rlsCondo.Start = false;
										rlsCondo.Fx = Convert.ToBoolean(releases[0]);
										rlsCondo.Fy = Convert.ToBoolean(releases[1]);
										rlsCondo.Fz = Convert.ToBoolean(releases[2]);
										rlsCondo.Mx = Convert.ToBoolean(releases[3]);
										rlsCondo.My = Convert.ToBoolean(releases[4]);
										rlsCondo.Mz = Convert.ToBoolean(releases[5]);
										analyticalMember.SetReleaseConditions(rlsCondo);
									}
									else
									{
										// when bar has no releases, force release type to 'fixed' 
										// because after duplication of an existing Revit beam, is not properly set.
										analyticalMember.SetReleaseType(false, Autodesk.Revit.DB.Structure.ReleaseType.Fixed);
									}
								}
								else
								{
									// when bar releases property not specified, force release type to 'fixed' 
									// because after duplication of an existing Revit beam, is not properly set.
									analyticalMember.SetReleaseType(false, Autodesk.Revit.DB.Structure.ReleaseType.Fixed);
								}
							}
						}
					}
				}
			}
			catch (Exception rex)
			{                                                         // incorrect Revit actions -> store into existing Message structure  
				// Exceptions from any Revit call above are handed to the importer for this action
				// instead of stopping the import.
				RevitImporter.HandleImportException(plan, action, rex);
			}
		}

		/// <summary>
		/// Updates Bar in Revit (application side).
		/// </summary>
		/// <param name="analyticalMember"></param>
		/// <param name="bar"></param>
		/// <param name="smxInput">First input parameter of smx input file.</param>
		private void UpdateRevitBar( AnalyticalMember analyticalMember, Bar bar, Model smxInput, RevitCSTransform CSTransform)
		{
			// Update path for an analytical member: section, then role, then material, then
			// end-point placement, with pinning lifted around the move.
			XYZ startPoint, endPoint;
			GetRstBarEndPoints(bar, smxInput, CSTransform, out startPoint, out endPoint);
			// The refined type uses the bar's end points in Revit coordinates. A Free bar refined
			// to Column stays Beam if the member already had the beam role.
			BarStructuralType refinedStructuralType = GetRefinedStructuralType(bar.StructuralType, startPoint, endPoint, analyticalMember.StructuralRole);

			// The section is replaced only when the SMX section id exists and the user selected
			// the Sections aspect; a null family symbol keeps the current section.
			if (smxInput.Data.SectionsById.ContainsKey(bar.SectionId))
			{
				Autodesk.SMX.Core.Schema.Section section = smxInput.Data.SectionsById[bar.SectionId];
				if (RevitImporter.AspectSelection.Sections)
				{
					FamilySymbol newSym = RevitAccess.Families.AddSection(section, refinedStructuralType);
					if (newSym != null)
						analyticalMember.SectionTypeId = newSym.Id;
				}
			}

			// The role is taken from the unrefined SMX type. Types not listed, such as Brace,
			// leave the member's current role.
			switch (bar.StructuralType)
			{
				case BarStructuralType.Column:
					analyticalMember.StructuralRole = AnalyticalStructuralRole.StructuralRoleColumn;
					break;
				case BarStructuralType.Beam:
					analyticalMember.StructuralRole = AnalyticalStructuralRole.StructuralRoleBeam;
					break;
				case BarStructuralType.BeamThreeNodes:
					analyticalMember.StructuralRole = AnalyticalStructuralRole.StructuralRoleGirder;
					break;
				case BarStructuralType.ColumnPerimetralThreeNodes:
				case BarStructuralType.Free:
					analyticalMember.StructuralRole = AnalyticalStructuralRole.StructuralRoleMember;
					break;
			}
			UpdateBarMaterial(bar, smxInput, analyticalMember);

			// pinned members cannot be moved: unpin temporarily and report it once
			bool wasPinned = analyticalMember.Pinned;
			// Pinned members reject a change of curve, so the pin is removed and restored after
			// placement.
			if (analyticalMember.Pinned)
			{
				// The warning goes out once per RevitBars instance, because the flag is never
				// reset in the shown code.
				if (!PinnedMembersExist)
				{
					ExportMessage message = new ExportMessage
					{
						Type = Autodesk.SMX.Core.Message.MessageType.Warning,
						ExportMessageContent = ExportMessage.ExportMessageType.PinnedElements,
						Table = ETable.Bars
					};
					RevitImporter.Observer.Message(message);
					PinnedMembersExist = true;
				}
				// Unpins before EnsureAnalModelLinePlacement so that SetCurve can move the member.
				analyticalMember.Pinned = false;
			}

			EnsureAnalModelLinePlacement(analyticalMember, startPoint, endPoint);

			// The pin is restored only if this method removed it.
			if (wasPinned)
				analyticalMember.Pinned = true;
		}

		/// <summary>
		/// Updates Bar in Revit (application side).
		/// </summary>
		/// <param name="familyInstance"></param>
		/// <param name="bar"></param>
		/// <param name="smxInput">First input parameter of smx input file.</param>
		private void UpdateRevitBar(FamilyInstance familyInstance, Bar bar, Model smxInput, RevitCSTransform CSTransform)
		{
			// Family instance variant: the section becomes the instance's family type and material
			// is updated, but placement is not touched.
			XYZ startPoint, endPoint;
			GetRstBarEndPoints(bar, smxInput, CSTransform, out startPoint, out endPoint);
			// A Free bar refined to Column is turned back into Beam or Brace when the instance was
			// a Revit beam or brace.
			BarStructuralType refinedStructuralType = GetRefinedStructuralType(bar.StructuralType, startPoint, endPoint, familyInstance.StructuralType);

			Autodesk.SMX.Core.Schema.Section section = smxInput.Data.SectionsById[bar.SectionId];
			if (RevitImporter.AspectSelection.Sections)
			{
				FamilySymbol newSym = RevitAccess.Families.AddSection(section, refinedStructuralType);
				// Assigning Symbol changes the instance's type, which is where the section lives
				// for family instances.
				if (newSym != null)
					familyInstance.Symbol = newSym;                 //the section is stored in family instance and not on AM
			}

			UpdateBarMaterial(bar, smxInput, familyInstance);
		}

		/// <summary>
		/// Ensures that the analytical model point has the correct placement.
		/// <param name="smxInput">SMX input file.</param>
		/// <param name="analyticalMember">Revit analytical member.</param>
		/// <param name="bar">SMX bar to check its placement.</param>
		/// <param name="forceChange">Force change when two curve elements are found on the same line, to be used by multiquantity recovering model.</param>
		/// </summary>
		public bool EnsureAnalModelLinePlacement(AnalyticalMember analyticalMember, Bar bar, Model smxInput, RevitCSTransform CSTransform, bool forceChange = false)
		{
			// Resolves the bar's SMX nodes to Revit points and rewrites the member's curve as a
			// straight line between them.
			XYZ startPoint, endPoint;
			GetRstBarEndPoints(bar, smxInput, CSTransform, out startPoint, out endPoint);
			return EnsureAnalModelLinePlacement(analyticalMember, startPoint, endPoint, forceChange);
		}

		/// <summary>
		/// Placement of family instances is not adjusted; always reports a change.
		/// <param name="smxInput">SMX input file.</param>
		/// <param name="familyInstance">Revit family instance.</param>
		/// <param name="bar">SMX bar.</param>
		/// <param name="forceChange">Not used.</param>
		/// </summary>
		public bool EnsureAnalModelLinePlacement(FamilyInstance familyInstance, Bar bar, Model smxInput, RevitCSTransform CSTransform, bool forceChange = false)
		{
			// Always reports a change so that the refinement loop sees the action as changed.
			return true;
		}


		/// <summary>
		/// Looks up both nodes by id and converts them from SMX to Revit coordinates.
		/// </summary>
		private static void GetRstBarEndPoints(Bar bar, Model smxInput, RevitCSTransform CSTransform, out XYZ pointStart, out XYZ pointEnd)
		{
			Node nodeStart = smxInput.Data.NodesById[bar.StartNode];
			Node nodeEnd = smxInput.Data.NodesById[bar.EndNode];

			// Conversion goes from the SMX frame to Revit through the transform passed in, the
			// inverse of the export conversion.
			pointStart = CSTransform.GetPointInCoordSystemRevit(nodeStart.GetPoint3D());
			pointEnd = CSTransform.GetPointInCoordSystemRevit(nodeEnd.GetPoint3D());
		}

		/// <summary>
		/// Ensures that the line has the correct placement.
		/// </summary>
		/// <param name="analyticalMember">Revit analytical member.</param>
		/// <param name="startPoint">Reference start point of the bar in SMX model.</param>
		/// <param name="endPoint">Reference end point of the bar in SMX model.</param>
		/// <param name="firstPlacementFailure">Not relevant for this method.</param>
		public bool EnsureAnalModelLinePlacement(AnalyticalMember analyticalMember, XYZ startPoint, XYZ endPoint, bool firstPlacementFailure = false)
		{
			// Replaces any curve, arcs included, with a straight line through the two points.
			// Revit rejects points closer than its short-curve tolerance, and the flag argument is
			// ignored.
			Line curve = Line.CreateBound(startPoint, endPoint);
			analyticalMember.SetCurve(curve);
			return true;
		}

		/// <summary>
		/// Element-by-element comparison of two six-entry release lists; returns false at the first
		/// differing entry.
		/// </summary>
		bool Compare(List<long> releases1, List<long> releases2)
		{
			if (releases1.Count == 6 && releases2.Count == 6)
			{
				for (int i = 0; i < 6; i++)
				{
					if (releases1[i] != releases2[i])
						return false;
				}
			}
			return true;
		}
		/// <summary>
		/// Creates an analytical member from an SMX bar: resolve end points, refine the type, find
		/// or create the section, create the member, set material, then write the Revit id back
		/// onto the bar.
		/// </summary>
		private AnalyticalMember CreateRevitBarAM(Bar bar, Model smxInput, RevitCSTransform CSTransform)
		{
			// Tessellated bars not implemented
			if (bar.Tessellation != null && bar.Tessellation.Count > 2)
			{
				// A bar with more than two tessellation points yields no member.
				return null;
			}
			XYZ startPoint = CSTransform.GetPointInCoordSystemRevit(smxInput.Data.NodesById[bar.StartNode].GetPoint3D());
			XYZ endPoint = CSTransform.GetPointInCoordSystemRevit(smxInput.Data.NodesById[bar.EndNode].GetPoint3D());
			// No original Revit type is known for a new member, so only the geometric refinement
			// applies.
			BarStructuralType refinedStructuralType = GetRefinedStructuralType(bar.StructuralType, startPoint, endPoint);

			Autodesk.SMX.Core.Schema.Section section = smxInput.Data.SectionsById[bar.SectionId];
			// A null family symbol aborts creation before anything is added to the document.
			FamilySymbol familySymbol = RevitAccess.Families.AddSection(section, refinedStructuralType);
			if (familySymbol == null)
				return null;

			AnalyticalMember analyticalMember = CreateRevitBarAM(startPoint, endPoint, refinedStructuralType, familySymbol);

			if (analyticalMember == null)
				return null;

			UpdateBarMaterial(bar, smxInput, analyticalMember);
			// The SMX bar now carries the new member's id, which later passes use to find it.
			RevitExternalSmxParams.SetSmxRevitId(bar, analyticalMember.Id);
			return analyticalMember;
		}

		/// <summary>
		/// Family instance counterpart of CreateRevitBarAM with the same order of steps.
		/// </summary>
		private FamilyInstance CreateRevitBar(Bar bar, Model smxInput, RevitCSTransform CSTransform)
		{
			// Tessellated bars not implemented
			if (bar.Tessellation != null && bar.Tessellation.Count > 2)
			{
				return null;
			}
			XYZ startPoint = CSTransform.GetPointInCoordSystemRevit(smxInput.Data.NodesById[bar.StartNode].GetPoint3D());
			XYZ endPoint = CSTransform.GetPointInCoordSystemRevit(smxInput.Data.NodesById[bar.EndNode].GetPoint3D());
			BarStructuralType refinedStructuralType = GetRefinedStructuralType(bar.StructuralType, startPoint, endPoint);

			Autodesk.SMX.Core.Schema.Section section = smxInput.Data.SectionsById[bar.SectionId];
			FamilySymbol familySymbol = RevitAccess.Families.AddSection(section, refinedStructuralType);
			if (familySymbol == null)
				return null;

			// The point-based overload chooses between a vertical column and a curve-driven beam
			// or brace.
			FamilyInstance famInstance = CreateRevitBar(startPoint, endPoint, refinedStructuralType, familySymbol);

			if (famInstance == null)
				return null;

			UpdateBarMaterial(bar, smxInput, famInstance);
			RevitExternalSmxParams.SetSmxRevitId(bar, famInstance.Id);
			return famInstance;
		}

		/// <summary>
		/// Sets the member's material only when the bar's material id exists in the SMX model and
		/// AddMaterial returns a Revit material.
		/// </summary>
		private void UpdateBarMaterial(Bar bar, Model smxInput, AnalyticalMember analyticalMember)
		{
			if (smxInput.Data.MaterialsById.ContainsKey(bar.MaterialId))
			{
				Autodesk.SMX.Core.Schema.Material material = smxInput.Data.MaterialsById[bar.MaterialId];
				Autodesk.Revit.DB.Material revitMaterial = RevitAccess.Families.AddMaterial(material);
				if (revitMaterial != null)
					RevitAccess.Families.SetMaterialParameter(revitMaterial, analyticalMember);
			}
		}

		/// <summary>
		/// Same as the analytical member overload, applied to a family instance.
		/// </summary>
		private void UpdateBarMaterial(Bar bar, Model smxInput, FamilyInstance famInstance)
		{
			if (smxInput.Data.MaterialsById.ContainsKey(bar.MaterialId))
			{
				Autodesk.SMX.Core.Schema.Material material = smxInput.Data.MaterialsById[bar.MaterialId];
				Autodesk.Revit.DB.Material revitMaterial = RevitAccess.Families.AddMaterial(material);
				if (revitMaterial != null)
					RevitAccess.Families.SetMaterialParameter(revitMaterial, famInstance);
			}
		}
		/// <summary>
		/// Column stays Column. Free and ColumnPerimetralThreeNodes become Column when nearly
		/// vertical and Beam otherwise. Every other type, Brace included, becomes Beam.
		/// </summary>
		public BarStructuralType GetRefinedStructuralType(BarStructuralType startStructType, XYZ pointStart, XYZ pointEnd)
		{
			BarStructuralType result = BarStructuralType.Beam;
			switch (startStructType)
			{
				case BarStructuralType.Column:
					result = BarStructuralType.Column;
					break;
				case BarStructuralType.ColumnPerimetralThreeNodes:
				case BarStructuralType.Free:
					// Slanted factor below 0.2 means the horizontal projection is under a fifth of
					// the length. For example, horizontal offset 1 over length 10 gives 0.1, a
					// Column, while offset 3 over length 5 gives 0.6, a Beam.
					if (GetSlantedFactor(pointStart, pointEnd) < 0.2)
						result = BarStructuralType.Column;
					else
						result = BarStructuralType.Beam;
					break;
				case BarStructuralType.BeamThreeNodes:
				default:
					result = BarStructuralType.Beam;
					break;
			}
			return result;
		}

		/// <summary>
		/// Adds one rule to the geometric refinement: a Free bar that looks vertical stays Beam
		/// when its Revit member had the beam role.
		/// </summary>
		private BarStructuralType GetRefinedStructuralType(BarStructuralType incomingSmxStructuralType, XYZ pointStart, XYZ pointEnd, AnalyticalStructuralRole originalRstStructuralRole)
		{
			BarStructuralType result = GetRefinedStructuralType(incomingSmxStructuralType, pointStart, pointEnd);
			//Free bar only happens if the initial RST member is filter out as non beam or non column
			if (incomingSmxStructuralType == BarStructuralType.Free && result == BarStructuralType.Column && originalRstStructuralRole == AnalyticalStructuralRole.StructuralRoleBeam)
			{
				result = BarStructuralType.Beam;
			}
			return result;
		}

		/// <summary>
		/// Same rule for family instances, also covering braces: a Free bar that looks vertical
		/// keeps the Revit instance's Beam or Brace type.
		/// </summary>
		private BarStructuralType GetRefinedStructuralType(BarStructuralType incomingSmxStructuralType, XYZ pointStart, XYZ pointEnd, StructuralType originalRstStructuralType)
		{
			BarStructuralType result = GetRefinedStructuralType(incomingSmxStructuralType, pointStart, pointEnd);
			//Free bar only happens if the initial RST member is filter out as non beam or non column
			if (incomingSmxStructuralType == BarStructuralType.Free && result == BarStructuralType.Column)
			{
				// Both checks run; at most one can match, since the type has a single value.
				if (originalRstStructuralType == StructuralType.Beam)
					result = BarStructuralType.Beam;
				if (originalRstStructuralType == StructuralType.Brace)
					result = BarStructuralType.Brace;
			}
			return result;
		}

		/// <summary>
		/// Refines from raw SMX node coordinates, with no CS transform, which is how ImportFromSMX
		/// sorts actions into passes.
		/// </summary>
		public BarStructuralType GetRefinedStructuralType( SMXModel smxInput, Bar smxBar)
		{
			Point3D pointStart = smxInput.NodesById[smxBar.StartNode].GetPoint3D();
			Point3D pointEnd = smxInput.NodesById[smxBar.EndNode].GetPoint3D();

			// Point3D values are copied into XYZ only so the XYZ overload can be reused.
			return GetRefinedStructuralType(smxBar.StructuralType, new XYZ(pointStart.X, pointStart.Y, pointStart.Z), new XYZ(pointEnd.X, pointEnd.Y, pointEnd.Z));
		}

		/// <summary>
		/// Creates an analytical member. A nearly vertical Column gets a column role and level
		/// constraints. Anything else gets a straight curve whose role comes from the type or from
		/// its slope.
		/// </summary>
		public AnalyticalMember CreateRevitBarAM(XYZ pointStart, XYZ pointEnd, BarStructuralType elemType, FamilySymbol familySymbol)
		{
			// The nearest level to each end point is the reference for the column's base and top
			// offsets.
			Autodesk.Revit.DB.Level lvlStart = RevitAccess.Levels.NearestLevel(pointStart);
			Autodesk.Revit.DB.Level lvlEnd = RevitAccess.Levels.NearestLevel(pointEnd);

			AnalyticalMember analyticalMember;
			// Slanted factor below 0.001 means almost perfectly vertical; only a Column type
			// qualifies for this branch.
			if (GetSlantedFactor(pointStart, pointEnd) < 1e-3 && elemType == BarStructuralType.Column)
			{
				XYZ newStartPnt = new XYZ(pointStart.X, pointStart.Y, lvlStart.Elevation);

				familySymbol.Activate();
				Line curve = Autodesk.Revit.DB.Line.CreateBound(pointStart, pointEnd);

				analyticalMember = AnalyticalMember.Create(RevitAccess.RevitDocument, curve);
				// Role and section are set right after creation, before the level parameters are
				// written.
				analyticalMember.StructuralRole = Autodesk.Revit.DB.Structure.AnalyticalStructuralRole.StructuralRoleColumn;
				analyticalMember.SectionTypeId = familySymbol.Id;

				#region algorithm
				// get bot/top for sorting
				XYZ ptTopLvl, ptBotLvl;
				Autodesk.Revit.DB.Level levelTop, levelBot;
				// Orders the ends by Z so the lower end is tied to the base level and the upper
				// end to the top level, whichever end came first.
				if (pointStart.Z < pointEnd.Z)
				{
					ptBotLvl = pointStart;
					levelBot = lvlStart;
					ptTopLvl = pointEnd;
					levelTop = lvlEnd;
				}
				else
				{
					ptBotLvl = pointEnd;
					levelBot = lvlEnd;
					ptTopLvl = pointStart;
					levelTop = lvlStart;
				}

				// Offsets are heights above each end's level. For example, a bottom at Z 0.5 with
				// the level at 0 gives a base offset of 0.5.
				double topOffset = ptTopLvl.Z - levelTop.Elevation;
				double botOffset = ptBotLvl.Z - levelBot.Elevation;

                // Sets the same base and top level parameters that Revit columns carry.
                REXGeometryRvt.SetParameter(analyticalMember, BuiltInParameter.FAMILY_BASE_LEVEL_PARAM, levelBot.Id);     //built-in parameter integrity with Revit built-in columns
				REXGeometryRvt.SetParameter(analyticalMember, BuiltInParameter.FAMILY_BASE_LEVEL_OFFSET_PARAM, botOffset);
				REXGeometryRvt.SetParameter(analyticalMember, BuiltInParameter.FAMILY_TOP_LEVEL_PARAM, levelTop.Id);
				REXGeometryRvt.SetParameter(analyticalMember, BuiltInParameter.FAMILY_TOP_LEVEL_OFFSET_PARAM, topOffset);
				#endregion algorithm
			}
			else
			{
				// Beam by default. Column and Brace types are kept. A bar whose slope angle
				// asin(dz / length) exceeds 20° becomes a Brace; dz 4 over length 5 gives about
				// 53°, a Brace. Zero-length bars skip the angle test.
				StructuralType rstType = StructuralType.Beam;
				if (elemType == BarStructuralType.Column)
					rstType = StructuralType.Column;
				else if (elemType == BarStructuralType.Brace)
					rstType = StructuralType.Brace;
				else if (Math.Abs(pointStart.DistanceTo(pointEnd)) > 0 && Math.Abs(Math.Asin((pointStart.Z - pointEnd.Z) / pointStart.DistanceTo(pointEnd))) > MAX_AUTO_BEAM_ANGLE_RAD)		//>20 deg
					rstType = StructuralType.Brace;

				#region algorithm old
				XYZ ptAbove, ptBelow;
				// Beams keep the start-to-end direction. Columns and braces are drawn from their
				// lower end to their upper end.
				if (pointStart.Z < pointEnd.Z || rstType == StructuralType.Beam)
				{
					ptAbove = pointEnd;
					ptBelow = pointStart;
				}
				else
				{
					ptAbove = pointStart;
					ptBelow = pointEnd;
				}

				Line curve = Autodesk.Revit.DB.Line.CreateBound(ptBelow, ptAbove);
				familySymbol.Activate();
				analyticalMember = AnalyticalMember.Create(RevitAccess.RevitDocument, curve);
				
				// Braces receive the generic Member role, because analytical roles have no brace
				// value.
				switch (rstType)
				{
					case StructuralType.Beam:
						analyticalMember.StructuralRole = Autodesk.Revit.DB.Structure.AnalyticalStructuralRole.StructuralRoleBeam;
						break;
					case StructuralType.Column:
						analyticalMember.StructuralRole = Autodesk.Revit.DB.Structure.AnalyticalStructuralRole.StructuralRoleColumn;
						break;
					case StructuralType.Brace:
						// Brace maps to the Member role.
						analyticalMember.StructuralRole = Autodesk.Revit.DB.Structure.AnalyticalStructuralRole.StructuralRoleMember;
						break;
				}
				analyticalMember.SectionTypeId = familySymbol.Id;
				#endregion algorithm old
			}
			return analyticalMember;
		}

		/// <summary>
		/// Family instance counterpart of CreateRevitBarAM; both branches use the start end's level
		/// as the host level.
		/// </summary>
		public FamilyInstance CreateRevitBar(XYZ pointStart, XYZ pointEnd, BarStructuralType elemType, FamilySymbol familySymbol)
		{            
			Autodesk.Revit.DB.Level lvlStart = RevitAccess.Levels.NearestLevel(pointStart);
			Autodesk.Revit.DB.Level lvlEnd = RevitAccess.Levels.NearestLevel(pointEnd);

			FamilyInstance famInstance;
			if (GetSlantedFactor(pointStart, pointEnd) < 1e-3 && elemType == BarStructuralType.Column)
			{
				XYZ newStartPnt = new XYZ(pointStart.X, pointStart.Y, lvlStart.Elevation);

				familySymbol.Activate();
				// A vertical column is placed by a point: the start's XY at the start level's
				// elevation. Its actual height then comes from the level parameters below.
				famInstance = RevitAccess.CreationDoc.NewFamilyInstance(newStartPnt, familySymbol, lvlStart, Autodesk.Revit.DB.Structure.StructuralType.Column);

				#region algorithm
				// get bot/top for sorting
				XYZ ptTopLvl, ptBotLvl;
				Autodesk.Revit.DB.Level levelTop, levelBot;
				if (pointStart.Z < pointEnd.Z)
				{
					ptBotLvl = pointStart;
					levelBot = lvlStart;
					ptTopLvl = pointEnd;
					levelTop = lvlEnd;
				}
				else
				{
					ptBotLvl = pointEnd;
					levelBot = lvlEnd;
					ptTopLvl = pointStart;
					levelTop = lvlStart;
				}

				double topOffset = ptTopLvl.Z - levelTop.Elevation;
				double botOffset = ptBotLvl.Z - levelBot.Elevation;

                REXGeometryRvt.SetParameter(famInstance, BuiltInParameter.FAMILY_BASE_LEVEL_PARAM, levelBot.Id);     //built-in parameter integrity with Revit built-in columns
				REXGeometryRvt.SetParameter(famInstance, BuiltInParameter.FAMILY_BASE_LEVEL_OFFSET_PARAM, botOffset);
				REXGeometryRvt.SetParameter(famInstance, BuiltInParameter.FAMILY_TOP_LEVEL_PARAM, levelTop.Id);
				REXGeometryRvt.SetParameter(famInstance, BuiltInParameter.FAMILY_TOP_LEVEL_OFFSET_PARAM, topOffset);
				#endregion algorithm
			}
			else
			{
				// Same type choice as the analytical member version: Column and Brace are kept,
				// and slopes over 20° become Brace.
				StructuralType rstType = StructuralType.Beam;
				if (elemType == BarStructuralType.Column)
					rstType = StructuralType.Column;
				else if (elemType == BarStructuralType.Brace)
					rstType = StructuralType.Brace;
				else if (Math.Abs(pointStart.DistanceTo(pointEnd)) > 0 && Math.Abs(Math.Asin((pointStart.Z - pointEnd.Z) / pointStart.DistanceTo(pointEnd))) > MAX_AUTO_BEAM_ANGLE_RAD)		//>20 deg
					rstType = StructuralType.Brace;

				#region algorithm old
				XYZ ptAbove, ptBelow;
				// Beams run start to end; other types run from the lower end to the upper end.
				if (pointStart.Z < pointEnd.Z || rstType == StructuralType.Beam)
				{
					ptAbove = pointEnd;
					ptBelow = pointStart;
				}
				else
				{
					ptAbove = pointStart;
					ptBelow = pointEnd;
				}

				Line curve = Autodesk.Revit.DB.Line.CreateBound(ptBelow, ptAbove);
				familySymbol.Activate();
				// The curve-driven instance uses the computed structural type and the start
				// point's nearest level.
				famInstance = RevitAccess.CreationDoc.NewFamilyInstance(curve, familySymbol, lvlStart, rstType);
				#endregion algorithm old
			}
			
			return famInstance;
		}

		/// <summary>
		/// Ratio of horizontal projection length to full length: 0 for a vertical bar, 1 for a
		/// horizontal one. Coincident points give 0/0, which is NaN, and every comparison against
		/// NaN is false.
		/// </summary>
		static double GetSlantedFactor( XYZ pointStart, XYZ pointEnd)
		{
			XYZ beamStart = new XYZ(pointStart.X, pointStart.Y, 0);
			XYZ beamEnd = new XYZ(pointEnd.X, pointEnd.Y, 0);
			// Z is dropped on both points to measure the projection in the XY plane.
			return beamStart.DistanceTo(beamEnd) / pointStart.DistanceTo(pointEnd);
		}

		/// <summary>
		/// Gets the gamma of Revit bar, i.e. rotation around its center axis [deg]. Result is in FRR's local reference frame.
		/// </summary>
		/// <param name="analyticalMember">Revit member.</param>
		/// <returns>Gamma angle [deg].</returns>
		public double GetRevitBarGammaDeg(AnalyticalMember analyticalMember)
		{
			// get reference system
			Autodesk.Revit.DB.Transform trans = new Autodesk.Revit.DB.Transform(analyticalMember.GetTransform());

			//compute gamma 
			if (!analyticalMember.IsSingleCurve())
				return 0;

			// Returns 0 for members that are not a single curve or whose end points nearly
			// coincide. Otherwise it measures the section normal against a reference direction
			// about the member axis.
			bool bIsVertical = false;

			// The direction comes from the curve's end points only, so an arc is measured along
			// its chord.
			Curve curve = analyticalMember.GetCurve();
			XYZ startPnt = curve.GetEndPoint(0);
			XYZ midDir = curve.GetEndPoint(1) - startPnt;
			// A chord shorter than the epsilon length gives no usable axis, so gamma is 0.
			if (midDir.GetLength() < REXGeometry.EpsilonLength)
				return 0;
			midDir = midDir.Normalize();

			// Verticality is tested on the axis converted to meters, the units the SMX geometry
			// helpers work in.
			bIsVertical = Autodesk.SMX.Core.Geometry.IsVerticalBar(RevitAccess.CSTransform.GetVectorInMeters(midDir));

			XYZ stickDir = midDir;
			#region algorithm by revit CrossSectionRotation
			XYZ normal;
			// All listed roles take the transform's Z basis as the section normal; any other role
			// takes the Y basis.
			switch (analyticalMember.StructuralRole)
			{
				case AnalyticalStructuralRole.StructuralRoleUnset:
				case AnalyticalStructuralRole.StructuralRoleBeam:
				case AnalyticalStructuralRole.StructuralRoleGirder:
				case AnalyticalStructuralRole.StructuralRoleMember:
				case AnalyticalStructuralRole.StructuralRoleColumn:
					normal = trans.BasisZ;
					break;
				default:
					normal = trans.BasisY.Normalize();
					break;
			}
			#endregion algorithm

			Transform trans1 = new Transform(trans);
			// Removes the normal's component along the axis and renormalizes it, so the normal is
			// perpendicular to the bar before any angle is measured.
			normal = (normal - midDir.DotProduct(normal) * midDir).Normalize();
			trans1.BasisX = stickDir;
			trans1.BasisZ = normal;
			trans1.BasisY = trans1.BasisZ.CrossProduct(trans1.BasisX);

			#region gamma algorithm
			double gamma = 0;
			if (bIsVertical)
			{
				// For a vertical bar, gamma is the plan angle of the normal plus 180°. For
				// example, normal (0,1,0) gives 90 + 180 = 270 before normalization.
				gamma = 180 + Autodesk.SMX.Core.Geometry.Rad2Deg(Math.Atan2(normal.Y, normal.X));
			}
			else
			{
				// For a non-vertical bar, the reference is global Z projected perpendicular to the
				// axis. Gamma is the directed angle from the normal to that reference about the
				// axis.
				XYZ beamX = XYZ.BasisZ - stickDir.DotProduct(XYZ.BasisZ) * stickDir ;
				gamma = Autodesk.SMX.Core.Geometry.Rad2Deg(Autodesk.SMX.Core.Geometry.DirectedAngle(
					RevitAccess.CSTransform.GetVectorInMeters(normal), RevitAccess.CSTransform.GetVectorInMeters(beamX), RevitAccess.CSTransform.GetVectorInMeters(stickDir)));
			}
			// Brings the result into the range from -180 to +180 degrees.
			gamma = Autodesk.SMX.Core.Geometry.NormalizeDegAngleToMinusPlus180(gamma);
			#endregion gamma algorithm

			return gamma;
		}

		/// <summary>
		/// Sets the gamma of Revit bar, i.e. rotation around its center axis [deg]. Inserted value is in FRR's local reference frame.
		/// Revit uses other local reference frame, therefore there is a conversion involved.
		/// </summary>
		/// <param name="analyticalMember">Revit member.</param>
		/// <param name="gammaDeg">Gamma angle [deg]. Provide angle according to FRR's global coordinate system.</param>
		public void SetRevitBarGamma(AnalyticalMember analyticalMember, double gammaDeg)
		{
			// Reads the current gamma from the member, so the result depends on the rotation
			// already on it. ApplyBarSettingsFromAction zeroes that rotation first.
			double currentFRRGammaDeg = GetRevitBarGammaDeg(analyticalMember);
			double diff = Autodesk.SMX.Core.Geometry.Deg2Rad(gammaDeg - currentFRRGammaDeg);

			// Sets the rotation to the negated difference in radians. For example, target 30° with
			// current 10° gives Deg2Rad(20) ≈ 0.349, so the rotation becomes -0.349.
			analyticalMember.CrossSectionRotation = -diff;
		}

		/// <summary>
		/// Columns use bottom and top release parameters; every other type uses the start and end
		/// beam parameters.
		/// </summary>
		public BuiltInParameter GetBarReleaseTypeParameter(bool start, BarStructuralType structType)
		{
			if (start)
			{
				// Start means bottom for a column.
				return structType == BarStructuralType.Column ? BuiltInParameter.STRUCTURAL_BOTTOM_RELEASE_TYPE : BuiltInParameter.ANALYTICAL_BEAM_START_RELEASE_TYPE;
			}
			else
			{
				return structType == BarStructuralType.Column ? BuiltInParameter.STRUCTURAL_TOP_RELEASE_TYPE : BuiltInParameter.ANALYTICAL_BEAM_END_RELEASE_TYPE;
			}
		}

		/// <summary>
		/// Returns six parameters in Fx, Fy, Fz, Mx, My, Mz order, the same order as the SMX
		/// release lists.
		/// </summary>
		public List<BuiltInParameter> GetBarReleasesParamsList(bool start, BarStructuralType structType)
		{
			if (start)
			{
				//returns the list of BuiltInParameters to be found on an element for the start releases <x, y, z, moment x, moment y, moment z>
				return (structType == BarStructuralType.Column ? new List<BuiltInParameter>() {
							BuiltInParameter.STRUCTURAL_BOTTOM_RELEASE_FX,
							BuiltInParameter.STRUCTURAL_BOTTOM_RELEASE_FY,
							BuiltInParameter.STRUCTURAL_BOTTOM_RELEASE_FZ,
							BuiltInParameter.STRUCTURAL_BOTTOM_RELEASE_MX,
							BuiltInParameter.STRUCTURAL_BOTTOM_RELEASE_MY,
							BuiltInParameter.STRUCTURAL_BOTTOM_RELEASE_MZ
						}
					: new List<BuiltInParameter>() {
							BuiltInParameter.ANALYTICAL_BEAM_START_RELEASE_FORCE_X,
							BuiltInParameter.ANALYTICAL_BEAM_START_RELEASE_FORCE_Y,
							BuiltInParameter.ANALYTICAL_BEAM_START_RELEASE_FORCE_Z,
							BuiltInParameter.ANALYTICAL_BEAM_START_RELEASE_MOMENT_X,
							BuiltInParameter.ANALYTICAL_BEAM_START_RELEASE_MOMENT_Y,
							BuiltInParameter.ANALYTICAL_BEAM_START_RELEASE_MOMENT_Z
						}
			);
			}
			else
			{
				// End releases map to the top parameters for a column and the beam end parameters
				// otherwise.
				return (structType == BarStructuralType.Column ? new List<BuiltInParameter>() {
							BuiltInParameter.STRUCTURAL_TOP_RELEASE_FX,
							BuiltInParameter.STRUCTURAL_TOP_RELEASE_FY,
							BuiltInParameter.STRUCTURAL_TOP_RELEASE_FZ,
							BuiltInParameter.STRUCTURAL_TOP_RELEASE_MX,
							BuiltInParameter.STRUCTURAL_TOP_RELEASE_MY,
							BuiltInParameter.STRUCTURAL_TOP_RELEASE_MZ
						}
					: new List<BuiltInParameter>() {
							BuiltInParameter.ANALYTICAL_BEAM_END_RELEASE_FORCE_X,
							BuiltInParameter.ANALYTICAL_BEAM_END_RELEASE_FORCE_Y,
							BuiltInParameter.ANALYTICAL_BEAM_END_RELEASE_FORCE_Z,
							BuiltInParameter.ANALYTICAL_BEAM_END_RELEASE_MOMENT_X,
							BuiltInParameter.ANALYTICAL_BEAM_END_RELEASE_MOMENT_Y,
							BuiltInParameter.ANALYTICAL_BEAM_END_RELEASE_MOMENT_Z
						}
			);
			}
		}


		#region oldAlgorithms
		/// <summary>
		/// Creates a Revit bar, based on the provided two (3D) points.
		/// </summary>
		/// <param name="pointStart">First 3D point.</param>
		/// <param name="pointEnd">Second 3D point.</param>
		/// <returns>Created bar.</returns>
		public FamilyInstance CreateRevitBar(XYZ pointStart, XYZ pointEnd)
		{
			// Creates nothing and returns null.
			return null;
		}

		/// <summary>
		/// Creates a Revit bar, based on the provided two (3D) points and an intermediary point. Curve will be an arc of circle.
		/// </summary>
		/// <param name="pointStart">First 3D point.</param>
		/// <param name="pointEnd">Second 3D point.</param>
		/// <param name="pointOnArc">Point passed by the arc of circle represeting the bar.</param>
		/// <returns>Created bar.</returns>
		public FamilyInstance CreateRevitBarArc(XYZ pointStart, XYZ pointEnd, XYZ pointOnArc)
		{
			// The end level is looked up but only the start level is used to host the instance.
			Autodesk.Revit.DB.Level levelStart = RevitAccess.Levels.NearestLevel(pointStart);
			Autodesk.Revit.DB.Level levelEnd = RevitAccess.Levels.NearestLevel(pointEnd);

			// The arc passes through the start point, the end point and the point on the arc;
			// Revit rejects collinear points.
			Autodesk.Revit.DB.Arc curve = Autodesk.Revit.DB.Arc.Create(pointStart, pointEnd, pointOnArc);

			//Beams
			RevitAccess.Families.FamilySymbolsForBeams.First().Activate();

			// Uses the first available beam family type; First() throws if no beam family types
			// are loaded.
			return RevitAccess.CreationDoc.NewFamilyInstance(curve, RevitAccess.Families.FamilySymbolsForBeams.First(), levelStart, StructuralType.Beam);
		}

		/// <summary>
		/// Ensures a node at the given Revit point and returns its id.
		/// </summary>
		/// <param name="p"></param>
		/// <returns></returns>

		private long EnsureNodeId(XYZ p)
		{
			// Converts a Revit point to SMX coordinates and returns the id of the node EnsureNode
			// gives for it.
			return RevitExporter.CurrentModelSMX.Data.EnsureNode(RevitExporter.CSTransform.GetPointInCoordSystemSMX(p)).Id;
		}


		#endregion oldAlgorithms
	}
}
