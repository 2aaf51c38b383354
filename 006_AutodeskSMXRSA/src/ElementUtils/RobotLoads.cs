/*
 * Moves structural loads, load cases and load combinations between an SMX model and a Robot
 * structure in both directions. On import, cases and combinations are created first and mapped in
 * SessionData.LoadCasesIdMap, then each SMX point, line or area load becomes one or more Robot
 * load records in the mapped case; the action-based entry points apply a TransferPlan's deletes,
 * updates and inserts instead. On export, Robot cases become SMX cases and combinations in two
 * passes, then each supported record of each simple case is read back into SMX loads. Both
 * directions tag loads, cases and combinations with robot id strings (lca:, lco:, lo:), and the
 * action-based load import finds existing Robot records by rebuilding those strings.
 */
using Autodesk.SMX;
using Autodesk.SMX.Core;
using Autodesk.SMX.Core.Schema;
using Autodesk.SMX.RSA.GeometryRsa;
using RobotOM;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Media.Media3D;
using System.Xml.Linq;

namespace Autodesk.SMX.RSA.ElementUtils
{
	/// <summary>
	/// Needs an SMXStrategy for RobotBaseUtil, which supplies Import, Export, the progress message
	/// helpers and OffsetWithVector. Import code expects load cases and combinations to be handled
	/// before loads, because every load finds its Robot case through LoadCasesIdMap.
	/// </summary>
	internal class RobotLoads : RobotBaseUtil
	{
		/// <summary>
		/// Appended after a space to the names of combinations exported from Robot code
		/// combinations; ImportLoadCasesCombFromSmxActions skips inserts whose name ends with it,
		/// so those combinations are not recreated as plain ones.
		/// </summary>
		private const string RSA_CODE_COMBINATION_SUFFIX = "RobotCodeCombination";
		/// <summary>
		/// Thickness given to the geometric layer that bounds an in-contour area load in
		/// UpdateRsaAreaLoadInCont.
		/// </summary>
		private const double AreaLoad3DThickness = 0.03;
		/// <summary>
		/// Converts radians to degrees because AxisAngleRotation3D takes degrees; for example π/2
		/// gives 90.
		/// </summary>
		public static double ToDeg(double radians)
		{
			return radians * 180 / Math.PI;
		}
		public RobotLoads(SMXStrategy strategy) : base(strategy)
		{
		}

		/// <summary>
		/// Bulk import of every SMX load. Cases and combinations are created first so
		/// LoadCasesIdMap can resolve each load's case; loads are then grouped by LoadCaseId so
		/// each Robot case is fetched once per group.
		/// </summary>
		internal void ImportLoadsFromSmx()
		{

			var sessionData = Import.SessionData;
			var smx = Import.SmxInput.Data;
			var robotStructure = Import.Structure;

			// Must run before the loop below, which reads the case numbers this call stores in
			// LoadCasesIdMap.
			CreateRsaLoadCases(sessionData, smx);

			MessageStartElementsProcess(typeof(Load), smx.Loads.Count);

			foreach (var loadGroup in smx.Loads.GroupBy(l => l.LoadCaseId))
			{
				var smxLoadCase = smx.LoadCasesById[loadGroup.Key];
				// The SMX case id is turned into the Robot number stored by CreateRsaLoadCase; the
				// cast on the next line expects that number to hold a simple case, not a
				// combination.
				var rsaLoadCaseId = Convert.ToInt32(sessionData.LoadCasesIdMap.BySmxId[smxLoadCase.Id].NativeId);

				var rsaLoadCase = (RobotOM.RobotSimpleCase)robotStructure.Cases.Get(rsaLoadCaseId);

				foreach (var smxLoad in loadGroup)
				{
					MessageProcessElement(typeof(Load), smxLoad.Id);

					// Loads of any other type fall through this chain and create nothing.
					if (smxLoad is PointLoad)
					{
						CreateRsaPointLoad(sessionData, smx, rsaLoadCase, (PointLoad)smxLoad);
					}
					else if (smxLoad is LineLoad)
					{
						CreateRsaLineLoad(sessionData, smx, rsaLoadCase, (LineLoad)smxLoad);
					}
					else if (smxLoad is AreaLoad)
					{
						CreateRsaAreaLoad(sessionData, smx, rsaLoadCase, (AreaLoad)smxLoad);
					}
					
				}
			}
			MessageEndElementsProcess(typeof(Load));
        }

		#region Loads Import

		/// <summary>
		/// Builds a TransformDbl from a bar's local coordinate system: GetLCS fills three points
		/// created through the component factory, and their coordinates are passed in the same
		/// order, origin first. ReadPointBarLoad uses the result to turn local point-load values
		/// into global ones.
		/// </summary>
		private TransformDbl CreateBarLcs(RobotOM.IRobotBar robotBar)
		{
			var originPt = Export.CmpntFactory.Create(RobotOM.IRobotComponentType.I_CT_GEO_POINT_3D) as RobotOM.RobotGeoPoint3D;
			var p_x1y0z0 = Export.CmpntFactory.Create(RobotOM.IRobotComponentType.I_CT_GEO_POINT_3D) as RobotOM.RobotGeoPoint3D;
			var p_x0y1z0 = Export.CmpntFactory.Create(RobotOM.IRobotComponentType.I_CT_GEO_POINT_3D) as RobotOM.RobotGeoPoint3D;

			robotBar.GetLCS(originPt, p_x1y0z0, p_x0y1z0);

			return new TransformDbl(
				new double[] { originPt.X, originPt.Y, originPt.Z },
				new double[] { p_x1y0z0.X, p_x1y0z0.Y, p_x1y0z0.Z },
				new double[] { p_x0y1z0.X, p_x0y1z0.Y, p_x0y1z0.Z }
			);
		}

		/// <summary>
		/// Creates every Robot case for the SMX model inside one multi-operation, in three ordered
		/// passes: simple cases, then every combination empty, then every combination filled.
		/// Filling last lets a combination name as a component any case or combination, wherever it
		/// sits in the list, because all of them already have a number in LoadCasesIdMap.
		/// </summary>
		private void CreateRsaLoadCases(SessionData sessionData, Autodesk.SMX.Core.Schema.SMXModel smx)
		{
			Import.Structure.Cases.BeginMultiOperation();

			// Create Load Cases
			MessageStartElementsProcess(typeof(LoadCase), smx.LoadCases.Count);
			foreach (var element in smx.LoadCases)
			{
				MessageProcessElement(typeof(LoadCase), element.Name);
				CreateRsaLoadCase(sessionData, element);
			}
			MessageEndElementsProcess(typeof(LoadCase));

			// Create empty Load Combinations
			MessageStartElementsProcess(typeof(LoadCombination), smx.LoadCombinations.Count);
			foreach (var lc in smx.LoadCombinations)
			{
				MessageProcessElement(typeof(LoadCombination), lc.Name);
				CreateEmptyRsaLoadCombination(sessionData, lc);
			}
			MessageEndElementsProcess(typeof(LoadCombination));

			// Fill Load Combinations
			MessageStartElementsProcess(typeof(LoadCombination), smx.LoadCombinations.Count);
			foreach (var lc in smx.LoadCombinations)
			{
				MessageProcessElement(typeof(LoadCombination), lc.Name);
				FillRsaLoadCombination(sessionData, lc);
			}

			// Closes the batch opened at the start, after all three passes have written to it.
			Import.Structure.Cases.EndMultiOperation();
			MessageEndElementsProcess(typeof(LoadCombination));
		}
		/// <summary>
		/// Finds the Robot combination that CreateEmptyRsaLoadCombination made for this SMX id
		/// through LoadCasesIdMap, then adds its factors.
		/// </summary>
		private void FillRsaLoadCombination(SessionData sessionData, LoadCombination smxLoadCombination)
		{
			var rsaCaseNumber = Convert.ToInt32(sessionData.LoadCasesIdMap.BySmxId[smxLoadCombination.Id].NativeId);
			RobotCaseCombination rsaCaseCombination = (RobotCaseCombination)Import.Structure.Cases.Get(rsaCaseNumber);

			FillRsaLoadCombination(sessionData, smxLoadCombination, rsaCaseCombination);
		}
		/// <summary>
		/// Adds one Robot case factor per SMX component, translating each component's case id
		/// through LoadCasesIdMap, so every referenced case or combination must already be mapped.
		/// Factors are added, not replaced: callers start from an empty combination, and
		/// UpdateRsaLoadComb deletes the old factors first.
		/// </summary>
		private static void FillRsaLoadCombination(
			SessionData sessionData, 
			LoadCombination smxLoadCombination,
			RobotOM.RobotCaseCombination rsaCaseCombination)
		{
			foreach (var c in smxLoadCombination.Components)
			{
				var rsaCaseId = Convert.ToInt32(sessionData.LoadCasesIdMap.BySmxId[c.LoadCaseId].NativeId);
				rsaCaseCombination.CaseFactors.New(rsaCaseId, c.Coefficient);
			}
		}
		/// <summary>
		/// Creates a Robot combination without factors at the next free case number, whatever the
		/// SMX data, with exploitation nature and combination analysis type. Example: if number 7
		/// is free, the SMX combination is tagged lco:7.
		/// </summary>
		private void CreateEmptyRsaLoadCombination(
			SessionData sessionData,
			LoadCombination smxLoadCombination)
		{
			int rsaCaseNumber = Import.Structure.Cases.FreeNumber;
			var rsaCaseCombination = Import.Structure.Cases.CreateCombination(
				rsaCaseNumber,
				smxLoadCombination.Name, 
				GetLoadCombType(smxLoadCombination.State), 
				RobotOM.IRobotCaseNature.I_CN_EXPLOATATION, 
				IRobotCaseAnalizeType.I_CAT_COMB);
			// Stored before any filling, because FillRsaLoadCombination finds this combination
			// only through this mapping.
			sessionData.LoadCasesIdMap.AddMap(smxLoadCombination.Id, rsaCaseNumber);

			ExternalSmxParams.SetSmxRobotId(smxLoadCombination, CreateLoadCombinationRobotId(rsaCaseCombination.Number));
		}
		/// <summary>
		/// Maps an SMX combination state to a Robot combination type. It is the inverse of
		/// LoadCombinationStateRsa2Smx, so each of the seven listed states survives a round trip;
		/// any other state keeps the initial ULS and comes back from export as STATE_ALS.
		/// </summary>
		private static IRobotCombinationType GetLoadCombType(CombinationState smxLoadCombinationState)
		{
            var robotCombType = IRobotCombinationType.I_CBT_ULS;

            switch (smxLoadCombinationState)
			{
				case CombinationState.STATE_DESIGN_ALS_ENVELOPE:
					robotCombType = IRobotCombinationType.I_CBT_SLS;
					break;
				case CombinationState.STATE_ALS:
					robotCombType = IRobotCombinationType.I_CBT_ULS;
					break;
				case CombinationState.STATE_DESIGN_SLS_CHARACT_COMB:
					robotCombType = IRobotCombinationType.I_CBT_SLS_PLUS;
					break;
				case CombinationState.STATE_SLS_CHARACTERISTIC:
					robotCombType = IRobotCombinationType.I_CBT_ACC_PLUS;
					break;
				case CombinationState.STATE_SLS_FREQUENT:
					robotCombType = IRobotCombinationType.I_CBT_SEI;
					break;
				case CombinationState.STATE_DESIGN_SLS_FREQ_COMB:
					robotCombType = IRobotCombinationType.I_CBT_ACC;
					break;
				case CombinationState.STATE_SLS_QUASI_PERMANENT:
					robotCombType = IRobotCombinationType.I_CBT_ULS_PLUS;
					break;
			}

			return robotCombType;
		}

		/// <summary>
		/// Updates an existing Robot combination in place, so its number and its lco: id stay the
		/// same. A number that holds something other than a combination makes the as-cast null and
		/// the first property write throws, which the caller hands to HandleImportException.
		/// </summary>
		private void UpdateRsaLoadComb(SessionData sessionData, int rsaCaseNumber, LoadCombination smxLoadCombination) {
            var rsaLc = Import.Structure.Cases.Get(rsaCaseNumber) as RobotOM.RobotCaseCombination;

            rsaLc.Name = smxLoadCombination.Name;
            rsaLc.CombinationType = GetLoadCombType(smxLoadCombination.State);

            // Delete all factors
            for (var i = rsaLc.CaseFactors.Count; i >= 1; i--) {
                rsaLc.CaseFactors.Delete(i);
            }
			// Refill
            FillRsaLoadCombination(sessionData, smxLoadCombination, rsaLc);

            // Maps the incoming SMX id to the existing number, so later component and load lookups
            // resolve to this combination.
            sessionData.LoadCasesIdMap.AddMap(smxLoadCombination.Id, rsaCaseNumber);

            ExternalSmxParams.SetSmxRobotId(smxLoadCombination, CreateLoadCombinationRobotId(rsaLc.Number));
        }

		/// <summary>
		/// Creates a Robot simple case at the next free number, analysed as static linear, with the
		/// nature from LoadCaseNatureSmx2Rsa. The number is mapped for the SMX id and stored on the
		/// SMX case as lca:&lt;number&gt;, for example lca:3.
		/// </summary>
		private void CreateRsaLoadCase(SessionData sessionData, LoadCase smxLoadCase)
		{
			var rsaCaseNumber = Import.Structure.Cases.FreeNumber;
			var rsaCase = Import.Structure.Cases.CreateSimple(
				rsaCaseNumber,
				smxLoadCase.Name, 
				LoadCaseNatureSmx2Rsa(smxLoadCase.Nature), 
				IRobotCaseAnalizeType.I_CAT_STATIC_LINEAR);
			sessionData.LoadCasesIdMap.AddMap(smxLoadCase.Id, rsaCaseNumber);

			ExternalSmxParams.SetSmxRobotId(smxLoadCase, CreateLoadCaseRobotId(rsaCase.Number));
		}
		/// <summary>
		/// Renames an existing case and resets its nature while keeping its number and analysis
		/// type; the number comes from the base entity's lca: id.
		/// </summary>
		private void UpdateRsaLoadCase(SessionData sessionData, int rsaCaseNumber, LoadCase smxLoadCase)
		{
            var rsaCase = Import.Structure.Cases.Get(rsaCaseNumber);

            rsaCase.Name = smxLoadCase.Name;
			rsaCase.Nature = LoadCaseNatureSmx2Rsa(smxLoadCase.Nature);

            sessionData.LoadCasesIdMap.AddMap(smxLoadCase.Id, rsaCaseNumber);

            ExternalSmxParams.SetSmxRobotId(smxLoadCase, CreateLoadCaseRobotId(rsaCaseNumber));
        }

        /// <summary>
        /// Maps SMX load case natures to Robot natures. Live without storey and mass contribution
        /// both become exploitation, and LoadCaseNatureRsa2Smx turns exploitation back into live
        /// without storey, so mass contribution does not survive a round trip. Unlisted natures
        /// become permanent.
        /// </summary>
        private static IRobotCaseNature LoadCaseNatureSmx2Rsa(LoadCaseNature loadCaseNature)
		{
			switch (loadCaseNature)
			{
				case LoadCaseNature.N_DEAD_ADD_MASS: return IRobotCaseNature.I_CN_ACCIDENTAL;
				case LoadCaseNature.N_DEAD_ADD_NONMASS: return IRobotCaseNature.I_CN_PERMANENT;
				case LoadCaseNature.N_LIVE_NO_STOREY: return IRobotCaseNature.I_CN_EXPLOATATION;
				case LoadCaseNature.N_MASS_CONTRIBUTION: return IRobotCaseNature.I_CN_EXPLOATATION;
				case LoadCaseNature.N_SLOPE: return IRobotCaseNature.I_CN_SEISMIC;
				case LoadCaseNature.N_SNOW: return IRobotCaseNature.I_CN_SNOW;
				case LoadCaseNature.N_USER_DEF: return IRobotCaseNature.I_CN_TEMPERATURE;
				case LoadCaseNature.N_WIND: return IRobotCaseNature.I_CN_WIND;
				default: return IRobotCaseNature.I_CN_PERMANENT;
			}
		}
		/// <summary>
		/// Reverse of LoadCaseNatureSmx2Rsa, used on export; a Robot nature not listed here becomes
		/// the non-mass dead-add nature, the same result as permanent.
		/// </summary>
		private static LoadCaseNature LoadCaseNatureRsa2Smx(IRobotCaseNature loadCaseNature)
		{
            switch (loadCaseNature)
			{
				case IRobotCaseNature.I_CN_ACCIDENTAL: return LoadCaseNature.N_DEAD_ADD_MASS;
				case IRobotCaseNature.I_CN_PERMANENT: return LoadCaseNature.N_DEAD_ADD_NONMASS;
				case IRobotCaseNature.I_CN_EXPLOATATION: return LoadCaseNature.N_LIVE_NO_STOREY;
				case IRobotCaseNature.I_CN_SEISMIC: return LoadCaseNature.N_SLOPE;
				case IRobotCaseNature.I_CN_SNOW: return LoadCaseNature.N_SNOW;
				case IRobotCaseNature.I_CN_TEMPERATURE: return LoadCaseNature.N_USER_DEF;
				case IRobotCaseNature.I_CN_WIND: return LoadCaseNature.N_WIND;
				default: return LoadCaseNature.N_DEAD_ADD_NONMASS;
			}
		}
		/// <summary>
		/// Reverse of GetLoadCombType, used on export; a Robot combination type outside the seven
		/// listed returns STATE_ALS, which GetLoadCombType maps to ULS on the way back.
		/// </summary>
		private static CombinationState LoadCombinationStateRsa2Smx(IRobotCombinationType ct)
		{
			switch (ct)
			{
				case IRobotCombinationType.I_CBT_SLS: return CombinationState.STATE_DESIGN_ALS_ENVELOPE;
				case IRobotCombinationType.I_CBT_ULS: return CombinationState.STATE_ALS;
				case IRobotCombinationType.I_CBT_SLS_PLUS: return CombinationState.STATE_DESIGN_SLS_CHARACT_COMB;
				case IRobotCombinationType.I_CBT_ACC_PLUS: return CombinationState.STATE_SLS_CHARACTERISTIC;
				case IRobotCombinationType.I_CBT_SEI: return CombinationState.STATE_SLS_FREQUENT;
				case IRobotCombinationType.I_CBT_ACC: return CombinationState.STATE_DESIGN_SLS_FREQ_COMB;
				case IRobotCombinationType.I_CBT_ULS_PLUS: return CombinationState.STATE_SLS_QUASI_PERMANENT;
			}

			return CombinationState.STATE_ALS;
		}
		/// <summary>
		/// Creates Robot records for one SMX area load. When the host is a panel with a mapping,
		/// one record is made per mapped Robot object that is a panel: a uniform record on the
		/// panel when the load contour has the same nodes as the panel's first face, otherwise an
		/// in-contour record. A load with no mapped panel host gets a single in-contour record with
		/// host 0 in its robot id.
		/// </summary>
		private void CreateRsaAreaLoad(
			SessionData sessionData,
			Autodesk.SMX.Core.Schema.SMXModel smx,
			RobotSimpleCase rsaLoadCase, AreaLoad smxAreaLoad)
		{
			// If areaload is on a panel
			if (smx.PanelsById.TryGetValue(smxAreaLoad.HostId, out Panel p) && sessionData.ObjectsIdMap.BySmxId.ContainsKey(p.Id))
			{
				// Only mapping entries whose native id is a panel object are kept; the SMX ids on
				// the next line come from the same mapping but without that filter.
				var rsaCorrespondingObjects = sessionData.ObjectsIdMap.BySmxId[p.Id].Select(m => m.NativeId).Where(objNum => Import.Panels.IsObjectAPanel(objNum)).ToList();
				var rsaCorrespondingObjOriginalIds = sessionData.ObjectsIdMap.BySmxId[p.Id].Select(m => m.SmxId).ToList();

				// k advances once per panel object and picks the SMX id at the same position in
				// the unfiltered list; that panel's first face is the contour compared with the
				// load.
				int k = 0;
				foreach (var objNum in rsaCorrespondingObjects)
				{
					var origPanelId = rsaCorrespondingObjOriginalIds[k];
					p = smx.PanelsById[origPanelId];

					// if the smx contour is equal to the rsa panel contour then we apply the uniform load as a direct behavior of the panel
					if ((p.Faces[0].Clone() as Contour).EqualNodes(smxAreaLoad.Contour))
					{
						// Records.New returns the new record's number, and Get turns it into the
						// record that UpdateRsaAreaLoadHosted attaches to the panel and fills.
						var uRsaLoad = rsaLoadCase.Records.New(IRobotLoadRecordType.I_LRT_UNIFORM);
						var rsaLoadRecord = (RobotOM.RobotLoadRecord)rsaLoadCase.Records.Get(uRsaLoad);

						UpdateRsaAreaLoadHosted(sessionData, rsaLoadCase, smxAreaLoad, objNum, rsaLoadRecord, uRsaLoad);
						// Each pass overwrites the SMX load's robot id, so when the panel has
						// several objects the id from the last one remains.
						ExternalSmxParams.SetSmxRobotId(smxAreaLoad, GenerateRobotIdForLoad(objNum, rsaLoadRecord));
					}
					else // if the smx contour is not equal then we apply the uniform load as an arbitrary area load
					{
						// The in-contour record gets contour, values and bounding layer from
						// UpdateRsaAreaLoadInCont, which deletes it from the case when the contour
						// gives no plane; the robot id below is written in both outcomes.
						var uRsaAreaLoadRecord = rsaLoadCase.Records.New(IRobotLoadRecordType.I_LRT_IN_CONTOUR);
						var rsaAreaLoadRecord = (RobotLoadRecordInContour)rsaLoadCase.Records.Get(uRsaAreaLoadRecord);

						UpdateRsaAreaLoadInCont(sessionData, smx, rsaLoadCase, smxAreaLoad, rsaAreaLoadRecord, uRsaAreaLoadRecord);
						ExternalSmxParams.SetSmxRobotId(smxAreaLoad, GenerateRobotIdForLoad(objNum, rsaAreaLoadRecord));
					}
					k++;
				}
			}
			else // if the area load is not hosted
			{
				// A free load, or one whose host has no panel mapping, becomes an in-contour
				// record; host 0 in its robot id is the host part ImportLoadsFromSmxActions uses
				// for records without objects when no generated twin is found.
				var uRsaAreaLoadRecord = rsaLoadCase.Records.New(IRobotLoadRecordType.I_LRT_IN_CONTOUR);
				var rsaAreaLoadRecord = (RobotLoadRecordInContour)rsaLoadCase.Records.Get(uRsaAreaLoadRecord);

				UpdateRsaAreaLoadInCont(sessionData, smx, rsaLoadCase, smxAreaLoad, rsaAreaLoadRecord, uRsaAreaLoadRecord);
				ExternalSmxParams.SetSmxRobotId(smxAreaLoad, GenerateRobotIdForLoad(0, rsaAreaLoadRecord));
			}
		}
		/// <summary>
		/// Refills an existing record for an updated SMX area load, picking the filler with the
		/// same contour test as CreateRsaAreaLoad. The record is as-cast to the type that filler
		/// needs, so the test must come out as it did when the record was created. A host panel
		/// with several panel objects refills the same record once per object, and a host panel
		/// with no mapping leaves the record untouched.
		/// </summary>
		private void UpdateRsaAreaLoad(SessionData sessionData,
			Autodesk.SMX.Core.Schema.SMXModel smx,
			IRobotLoadRecord rsaLoadRecord,
			RobotOM.RobotSimpleCase rsaLoadCase, 
			AreaLoad smxAreaLoad)
		{
            // If areaload is on a panel
            if (smx.PanelsById.TryGetValue(smxAreaLoad.HostId, out Panel p))
            {
				if (sessionData.ObjectsIdMap.BySmxId.ContainsKey(p.Id))
				{
                    var rsaCorrespondingObjects = sessionData.ObjectsIdMap.BySmxId[p.Id]
                        .Select(m => m.NativeId).Where(objNum => Import.Panels.IsObjectAPanel(objNum)).ToList();

                    foreach (long objNum in rsaCorrespondingObjects)
					{
						// Unlike the create path, every object is compared against the load's own
						// host panel.
						p = smx.PanelsById[smxAreaLoad.HostId];

						// if the contours are equal then we update the panel itsel as the host
						if ((p.Faces[0].Clone() as Contour).EqualNodes(smxAreaLoad.Contour))
						{
							var rsaLoadRecordHosted = rsaLoadRecord as RobotLoadRecord;

							UpdateRsaAreaLoadHosted(sessionData, rsaLoadCase, smxAreaLoad, objNum, rsaLoadRecordHosted, 0);
						}
						else // if the contours are not equal, we apply the area load as an arbitrary area load
						{
							var rsaLoadRecordInCon = rsaLoadRecord as RobotLoadRecordInContour;

							UpdateRsaAreaLoadInCont(sessionData, smx, rsaLoadCase, smxAreaLoad, rsaLoadRecordInCon, 0);
						}
					}
				}
			}
            else // if the area load is not hosted
            {
				var rsaLoadRecordInCon = rsaLoadRecord as RobotLoadRecordInContour;

				UpdateRsaAreaLoadInCont(sessionData, smx, rsaLoadCase, smxAreaLoad, rsaLoadRecordInCon, 0);
			}
		}

		/// <summary>
		/// Fills an in-contour record from an SMX area load: host panel, contour points, hosted
		/// flag, orientation, force values and load points, then a 3D layer built from the contour
		/// plane. Coordinates go through OffsetWithVector with Import.OffsetVector before being
		/// written. The SMX load is mapped in LoadsIdMap only when a plane is found; otherwise
		/// record rsaLoadNum is deleted from the case.
		/// </summary>
		private void UpdateRsaAreaLoadInCont(SessionData sessionData,
			Autodesk.SMX.Core.Schema.SMXModel smx,
			RobotOM.RobotSimpleCase rsaLoadCase, 
			AreaLoad smxAreaLoad, 
			RobotLoadRecordInContour loadRecordInContour,
			int rsaLoadNum)
		{
			// Update contour points
			if (smxAreaLoad.HostId > 0 && sessionData.ObjectsIdMap.BySmxId.ContainsKey(smxAreaLoad.HostId))
			{
				// Only a positive host id with a mapping attaches the record, to the first panel
				// object of that mapping; any other host id leaves the record's objects as they
				// are.
				loadRecordInContour.Objects.Clear();
				var objNum = Convert.ToInt32(sessionData.ObjectsIdMap.BySmxId[smxAreaLoad.HostId]
					.Select(m => m.NativeId).Where(n => Import.Panels.IsObjectAPanel(n)).FirstOrDefault());
				loadRecordInContour.Objects.AddOne(objNum);
			}

			// Get all the node locations of the area load contour, including its tessellation
            IEnumerable<Point3D> smxContourNodeCoords = smxAreaLoad.Contour.GetNodesWithTessellation().Select(n => Geometry.GetCooridinates(n, smx));

			// The contour is a lazy query over the tessellated contour nodes; it is re-run for
			// this count, for the point loop and for the plane search. Points are then numbered
			// from 1 up to this count.
			loadRecordInContour.SetValue((short)EArealLoad.I_LL_COUNT_POINTS_V, (double)smxContourNodeCoords.Count());

			int j = 1;
			foreach (var v in smxContourNodeCoords)
			{
				double[] origin = new double[] { v.X, v.Y, v.Z };
				OffsetWithVector(v, Import.OffsetVector, ref origin);

                loadRecordInContour.SetContourPoint(j++, origin[0], origin[1], origin[2]);
            }

			// A free (not hosted) area load gets the flag 0, otherwise 1
			if (smxAreaLoad.HostId == -2)
			{
				// Index -1 of the record holds the hosted flag that ReadUnifArea3NContour reads
				// back. It is 0 only for HostId -2, the value that reader gives loads exported
				// with flag 0, so such a load keeps its flag through a round trip.
				loadRecordInContour.SetValue((short)(-1), 0);
			} else
			{
				loadRecordInContour.SetValue((short)(-1), 1);
			}

			// Check if orientation is local
			bool isOrientationLocal = smxAreaLoad.Orientation == LoadOrientation.LO_LOCAL;
            // The flag is written as 1 or 0 in every case, so an update also clears a local flag
            // set earlier.
            loadRecordInContour.SetValue((short)EArealLoad.I_LL_LOCAL_LOAD, isOrientationLocal ? 1 : 0);

			// A uniform load writes only the first force triple and sets no load points.
			if (smxAreaLoad.IsUniform)
			{
				loadRecordInContour.SetValue((short)EArealLoad.I_LL_GLOBAL_FORCE_X_V, smxAreaLoad.Fx1);
				loadRecordInContour.SetValue((short)EArealLoad.I_LL_GLOBAL_FORCE_Y_V, smxAreaLoad.Fy1);
				loadRecordInContour.SetValue((short)EArealLoad.I_LL_GLOBAL_FORCE_Z_V, smxAreaLoad.Fz1);
			}
			else
			{
				// c counts the load points written so far; each point's forces go to the base
				// X/Y/Z indices plus 3·c and its position to SetPoint(c + 1), so points are packed
				// without gaps. Example: Node1Id unknown but Node2Id and Node3Id present gives
				// Node2's forces at the base indices with SetPoint(1) and Node3's at base plus 3
				// with SetPoint(2).
				int c = 0;

				// If loadedge1 then we add the force load to RSA
				if (smx.NodesById.ContainsKey(smxAreaLoad.Node1Id))
				{
					var v = Geometry.GetCooridinates(smxAreaLoad.Node1Id, smx);

					loadRecordInContour.SetValue((short)(EArealLoad.I_LL_GLOBAL_FORCE_X_V + c * 3), smxAreaLoad.Fx1);
					loadRecordInContour.SetValue((short)(EArealLoad.I_LL_GLOBAL_FORCE_Y_V + c * 3), smxAreaLoad.Fy1);
					loadRecordInContour.SetValue((short)(EArealLoad.I_LL_GLOBAL_FORCE_Z_V + c * 3), smxAreaLoad.Fz1);

					double[] origin = new double[] { v.X, v.Y, v.Z };
					OffsetWithVector(v, Import.OffsetVector, ref origin);

					loadRecordInContour.SetPoint(c + 1, origin[0], origin[1], origin[2]);
					c++;
				}

				// If loadedge2 then we add the force load to RSA
				if (smx.NodesById.ContainsKey(smxAreaLoad.Node2Id))
				{
					var v = Geometry.GetCooridinates(smxAreaLoad.Node2Id, smx);

					loadRecordInContour.SetValue((short)(EArealLoad.I_LL_GLOBAL_FORCE_X_V + c * 3), smxAreaLoad.Fx2);
					loadRecordInContour.SetValue((short)(EArealLoad.I_LL_GLOBAL_FORCE_Y_V + c * 3), smxAreaLoad.Fy2);
					loadRecordInContour.SetValue((short)(EArealLoad.I_LL_GLOBAL_FORCE_Z_V + c * 3), smxAreaLoad.Fz2);

					double[] origin = new double[] { v.X, v.Y, v.Z };
					OffsetWithVector(v, Import.OffsetVector, ref origin);

					loadRecordInContour.SetPoint(c + 1, origin[0], origin[1], origin[2]);
					c++;
				}

				// If loadedge3 then we add the force load to RSA
				if (smx.NodesById.ContainsKey(smxAreaLoad.Node3Id))
				{
					var v = Geometry.GetCooridinates(smxAreaLoad.Node3Id, smx);

					loadRecordInContour.SetValue((short)(EArealLoad.I_LL_GLOBAL_FORCE_X_V + c * 3), smxAreaLoad.Fx3);
					loadRecordInContour.SetValue((short)(EArealLoad.I_LL_GLOBAL_FORCE_Y_V + c * 3), smxAreaLoad.Fy3);
					loadRecordInContour.SetValue((short)(EArealLoad.I_LL_GLOBAL_FORCE_Z_V + c * 3), smxAreaLoad.Fz3);

					double[] origin = new double[] { v.X, v.Y, v.Z };
					OffsetWithVector(v, Import.OffsetVector, ref origin);

					loadRecordInContour.SetPoint(c + 1, origin[0], origin[1], origin[2]);
					c++;
				}
			}

			// Find a third point to define the plane and its normal
			var rsaContourPoints = new List<Point3D>();
            // The +Z default is only read inside the three-point branch, where a real normal has
            // replaced it.
            var cp = new Vector3D(0.0, 0.0, 1.0);
            // The plane uses the first two contour points and the first later point off their
            // line. Both directions are normalized, so the cross product's length is the sine of
            // the angle between them and Eps bounds that angle. Example: points (0,0,0), (1,0,0),
            // (2,0,0), (1,1,0): (2,0,0) gives a zero cross product and is skipped; (1,1,0) gives
            // (-1,0,0)×(0,1,0) = (0,0,-1), which becomes cp.
            foreach (var point in smxContourNodeCoords)
			{
				if (rsaContourPoints.Count < 2)
				{
					rsaContourPoints.Add(point);
					continue;
				}

				var vecRsa = rsaContourPoints[0] - rsaContourPoints[1];
				var vecSmx = point - rsaContourPoints[1];

				vecRsa.Normalize();
				vecSmx.Normalize();

				var diff = Vector3D.CrossProduct(vecRsa, vecSmx);
				if (diff.Length > Geometry.Eps)
				{
					rsaContourPoints.Add(point);
					cp = Vector3D.CrossProduct(vecRsa, vecSmx);
					cp.Normalize();
					break;
				}
			}

			// Update Load Field 3D
			if (rsaContourPoints.Count == 3)
			{
				// Three points mean a plane was found: the record gets the normal, and the layer
				// is defined by P1, a direction point one unit along the normal from P1, P2, P3
				// and the fixed thickness.
				loadRecordInContour.SetVector(cp.X, cp.Y, cp.Z);
				var layer = (RobotOM.RobotGeoLayer)Import.RobotAccess.CmpntFactory.Create(RobotOM.IRobotComponentType.I_CT_GEO_LAYER);

				// Need to apply the offset on each point

				double[] origin = new double[] { rsaContourPoints[0].X, rsaContourPoints[0].Y, rsaContourPoints[0].Z };
				OffsetWithVector(rsaContourPoints[0], Import.OffsetVector, ref origin);

				layer.P1.Set(origin[0], origin[1], origin[2]);
				layer.PDir.Set(origin[0] + cp.X, origin[1] + cp.Y, origin[2] + cp.Z);

				origin = new double[] { rsaContourPoints[1].X, rsaContourPoints[1].Y, rsaContourPoints[1].Z };
				OffsetWithVector(rsaContourPoints[1], Import.OffsetVector, ref origin);

				layer.P2.Set(origin[0], origin[1], origin[2]);

				origin = new double[] { rsaContourPoints[2].X, rsaContourPoints[2].Y, rsaContourPoints[2].Z };
				OffsetWithVector(rsaContourPoints[2], Import.OffsetVector, ref origin);

				layer.P3.Set(origin[0], origin[1], origin[2]);

				layer.IsThickDefined = true;
				layer.Thickness = AreaLoad3DThickness;

				// The layer limits the load in space; only after this is the SMX load mapped to
				// the record's unique id.
				loadRecordInContour.SetGeoLimits(layer);
				sessionData.LoadsIdMap.AddMap(smxAreaLoad.Id, loadRecordInContour.UniqueId);
			}
			else
			{
				// Fewer than three points, or all contour points on one line, give no plane, so
				// the record is removed rather than kept without limits.
				rsaLoadCase.Records.Delete(rsaLoadNum);
			}
		}
		/// <summary>
		/// Puts a uniform area load directly on one panel object: clears the record's objects, adds
		/// the panel, writes the first force triple and the projection flag, then maps the SMX load
		/// to the record's unique id. Only the first triple is used, so a non-uniform SMX load
		/// keeps just its first values here. Convert.ToInt32 throws OverflowException for a panel
		/// number outside the int range.
		/// </summary>
		private static void UpdateRsaAreaLoadHosted(SessionData sessionData,
			RobotOM.RobotSimpleCase rsaLoadCase,
			AreaLoad smxAreaLoad, long rsaHostPanelId, 
			RobotOM.RobotLoadRecord rsaLoadRecord, 
			int rsaLoadNum)
		{
			// Remove hosting object
			rsaLoadRecord.Objects.Clear();

			// Add the object to which the load is hosted
			var objId = Convert.ToInt32(rsaHostPanelId);
			rsaLoadRecord.Objects.AddOne(objId);

			rsaLoadRecord.SetValue((short)EArealLoad.I_LL_GLOBAL_FORCE_X_V, smxAreaLoad.Fx1);
			rsaLoadRecord.SetValue((short)EArealLoad.I_LL_GLOBAL_FORCE_Y_V, smxAreaLoad.Fy1);
			rsaLoadRecord.SetValue((short)EArealLoad.I_LL_GLOBAL_FORCE_Z_V, smxAreaLoad.Fz1);
            rsaLoadRecord.SetValue((short)EArealLoad.I_LL_PROJECTION_V, smxAreaLoad.IsProjected ? 1.0 : 0.0);
			// If the load is local then we set the local load flag to 1 otherwise by default the flag is 0
            if(smxAreaLoad.Orientation == LoadOrientation.LO_LOCAL)
			{
				// The local flag index depends on the record type: uniform records and any other
				// type use the linear-load index, in-contour records the areal one. A global load
				// writes nothing, so the record keeps whatever flag it already holds.
				switch (rsaLoadRecord.Type) {
					case RobotOM.IRobotLoadRecordType.I_LRT_UNIFORM:
					default:
						rsaLoadRecord.SetValue((short)ELinearLoad.I_LL_LOCAL_LOAD, 1.0);
						break;
					case RobotOM.IRobotLoadRecordType.I_LRT_IN_CONTOUR:
						rsaLoadRecord.SetValue((short)EArealLoad.I_LL_LOCAL_LOAD, 1.0);
						break;
				}
			}

			sessionData.LoadsIdMap.AddMap(smxAreaLoad.Id, rsaLoadRecord.UniqueId);
		}

		/// <summary>
		/// Splits an SMX polyline line load into straight segments and passes each on with the
		/// share of the load parameter it covers. t runs from 0 at the first node to 1 at the last
		/// by length, so a non-uniform load is interpolated over the whole polyline. Example: nodes
		/// 3 and then 1 apart give t 0 to 0.75 for the first segment and 0.75 to 1 for the second.
		/// A hosted load gives every segment the full 0 to 1 range instead.
		/// </summary>
		private void CreateModifyRsaLineLoad(
			SessionData sessionData,
			Autodesk.SMX.Core.Schema.SMXModel smx,
			RobotOM.RobotSimpleCase rsaLoadCase, LineLoad smxLineLoad, RobotOM.IRobotLoadRecord rsaExistingLoadRecord)
		{
			double totLength = 0;
			bool isHosted = smxLineLoad.HostId > 0;
			for (int i = 1; i < smxLineLoad.Nodes.Count; i++)
			{
				var n0 = smx.NodesById[smxLineLoad.Nodes[i - 1]];
				var n1 = smx.NodesById[smxLineLoad.Nodes[i]];
				totLength += (Geometry.GetCooridinates(n0) - Geometry.GetCooridinates(n1)).Length;
			}

			// A free load of zero total length creates nothing, since t would divide by zero; a
			// hosted load goes on even then. Both operands of the non-short-circuit | are plain
			// booleans.
			if (totLength > 0 | isHosted)
			{
				double prevLength = 0.0;
				for (int i = 1; i < smxLineLoad.Nodes.Count; i++)
				{
					var segStart = smx.NodesById[smxLineLoad.Nodes[i - 1]];
					var segEnd = smx.NodesById[smxLineLoad.Nodes[i]];

					double tLoadSegStart = 0.0;
					double tLoadSegEnd = 1.0;

					if (!isHosted)
					{
						tLoadSegStart = prevLength / totLength;
						prevLength += (Geometry.GetCooridinates(segStart) - Geometry.GetCooridinates(segEnd)).Length;
						tLoadSegEnd = prevLength / totLength;
					}

					CreateModifyRsaLineLoad(sessionData, smx, rsaLoadCase, smxLineLoad, 
						segStart, segEnd, tLoadSegStart, tLoadSegEnd, rsaExistingLoadRecord);
				}
			}
            
		}
		/// <summary>
		/// Creation is the shared path with no existing record, so new Robot records are made.
		/// </summary>
		private void CreateRsaLineLoad(
			SessionData sessionData,
			Autodesk.SMX.Core.Schema.SMXModel smx,
			RobotOM.RobotSimpleCase rsaLoadCase, LineLoad smxLineLoad)
		{
            CreateModifyRsaLineLoad(sessionData, smx, rsaLoadCase, smxLineLoad, null);
        }
        /// <summary>
        /// An update runs the shared path with the existing record, which is cleared and refilled
        /// rather than replaced.
        /// </summary>
        private void UpdateRsaLineLoad(
			SessionData sessionData,
			Autodesk.SMX.Core.Schema.SMXModel smx,
			IRobotLoadRecord rsaLoadRecord,
			RobotOM.RobotSimpleCase rsaLoadCase,
			LineLoad smxLineLoad)
		{
			CreateModifyRsaLineLoad(sessionData, smx, rsaLoadCase, smxLineLoad, rsaLoadRecord);
        }
		/// <summary>
		/// Turns one straight segment of an SMX line load into Robot records. Each host bar gets,
		/// for the part of the segment it covers, a trapezoidal force record and, when moments are
		/// non-zero, a distributed moment record. Parts covered by no bar become linear 3D records,
		/// on the host panel if any. tLoadSegmentStart and tLoadSegmentEnd place the segment inside
		/// the load's 0 to 1 parameter, and forces and moments are interpolated linearly; an
		/// existing record is cleared and refilled instead of creating new ones.
		/// </summary>
		private void CreateModifyRsaLineLoad(SessionData sessionData,
			SMXModel smx, RobotSimpleCase rsaLoadCase, 
			LineLoad smxLineLoad, Node nLoadSegmentStart, Node nLoadSegmentEnd,
			double tLoadSegmentStart, double tLoadSegmentEnd, IRobotLoadRecord rsaExistingLoadRecord
			)
		{
			// A positive host id means the load names its host; otherwise bars are found by
			// geometry along the segment.
			bool isLinLoadOnBar = smxLineLoad.HostId > 0;
			bool isUpdate = rsaExistingLoadRecord != null;
			var loadSegStartPt = Geometry.GetCooridinates(nLoadSegmentStart);
			var loadSegEndPt = Geometry.GetCooridinates(nLoadSegmentEnd);
			var loadSegLength = (loadSegStartPt - loadSegEndPt).Length;

			var forceFirstEnd = new Vector3D(smxLineLoad.Fx1, smxLineLoad.Fy1, smxLineLoad.Fz1);
			// A uniform load uses the first-end values at both ends, so interpolation yields the
			// same value everywhere.
			var forceSecondEnd = smxLineLoad.IsUniform ? forceFirstEnd
						: new Vector3D(smxLineLoad.Fx2, smxLineLoad.Fy2, smxLineLoad.Fz2);
			var momentFirstEnd = new Vector3D(smxLineLoad.Mx1, smxLineLoad.My1, smxLineLoad.Mz1);
			var momentSecondEnd = smxLineLoad.IsUniform ? momentFirstEnd : new Vector3D(smxLineLoad.Mx2, smxLineLoad.My2, smxLineLoad.Mz2);

			// Holds the parts of the segment, measured from its start, not yet placed on a bar;
			// each bar's covered interval is removed from it further down.
			Autodesk.SMX.Core.Range lineLoadRange = new Autodesk.SMX.Core.Range(0.0, loadSegLength);
			List<Bar> hostBars = null;
			List<Panel> hostPanels = null;
			if (isLinLoadOnBar)
			{
				// The host id is looked up among bars and among panels, so a load hosted on a
				// panel gets no bar records, only leftover records.
				if (smx.BarsById.ContainsKey(smxLineLoad.HostId))
				{
					hostBars = new List<Bar>();
					Bar barWithLoadDirectlyOnIt = smx.BarsById[smxLineLoad.HostId];
					hostBars.Add(barWithLoadDirectlyOnIt);
				}
				if (smx.PanelsById.ContainsKey(smxLineLoad.HostId))
				{
					hostPanels = new List<Panel>();
					Panel panelWithLoadDirectlyOnIt = smx.PanelsById[smxLineLoad.HostId];
					hostPanels.Add(panelWithLoadDirectlyOnIt);
				}
			}
			else
			{
				// Free loads use every straight bar sharing a stretch with this segment, in order
				// along it.
				hostBars = FindBarsLyingOnSegment(smx, nLoadSegmentStart, nLoadSegmentEnd);
			}

			if (hostBars != null)
			{
                foreach (var hostBar in hostBars)
                {
                    // Each bar's length is its chord between end nodes.
                    var hostBarStartPt = Geometry.GetCooridinates(hostBar.StartNode, smx);
                    var hostBarEndPt = Geometry.GetCooridinates(hostBar.EndNode, smx);
                    var hostBarLength = (hostBarStartPt - hostBarEndPt).Length;

                    double co = 0.0;
                    double offEnd = hostBarLength;
                    // co and offEnd serve as the bar's two end positions along the segment and are
                    // clipped below to the range 0 to loadSegLength.
                    co = Geometry.DirectedDistance(loadSegStartPt, hostBarStartPt, loadSegEndPt - loadSegStartPt);
                    offEnd = Geometry.DirectedDistance(loadSegStartPt, hostBarEndPt, loadSegEndPt - loadSegStartPt);

                    // Geometric offsets, equal to load's tLoadSegmentStart or tLoadSegmentEnd for bars completely inside the segment
                    double geomOffStart = 0.0;
                    double geomOffEnd = Math.Abs(offEnd - co);
                    // The bar may run with or against the segment, so each direction clips its own
                    // end. Example with a segment 10 long: a bar at co -2 to offEnd 4 gives
                    // geomOffStart 2, co 0 and geomOffEnd 6; a bar at 8 to 13 gives geomOffEnd 10
                    // − 8 = 2 and offEnd 10.
                    if (co < offEnd)
                    {
                        if (offEnd > loadSegLength)
                        {
                            geomOffEnd = loadSegLength - co;
                            offEnd = loadSegLength;
                        }
                        if (co < 0.0)
                        {
                            geomOffStart = -co;
                            co = 0.0;
                        }
                    }
                    else
                    {
                        if (offEnd < 0.0)
                        {
                            geomOffEnd = co;
                            offEnd = 0.0;
                        }
                        if (co > loadSegLength)
                        {
                            geomOffStart = co - loadSegLength;
                            co = loadSegLength;
                        }
                    }
                    // Maps the clipped positions into the load parameter. Example: a segment
                    // spanning t 0 to 1, length 10, co 8 and offEnd 10 give t 0.8 to 1.0 on this
                    // bar.
                    double tLoadOnBarStart = tLoadSegmentStart + (tLoadSegmentEnd - tLoadSegmentStart) * (co / loadSegLength);
                    double tLoadOnBarEnd = tLoadSegmentStart + (tLoadSegmentEnd - tLoadSegmentStart) * (offEnd / loadSegLength);

                    double barGeomOffsBeg = 0;
                    double barGeomOffsEnd = 0;
                    bool applyOffsetsToForce = false;
                    // For a load that names its bar, offsets are stored as fractions of the bar's
                    // length; free loads keep absolute distances. A bar no longer than Eps also
                    // keeps absolute distances, which avoids dividing by its length.
                    if (isLinLoadOnBar && hostBarLength > Geometry.Eps)
                    {
                        barGeomOffsBeg = geomOffStart / hostBarLength;
                        barGeomOffsEnd = geomOffEnd / hostBarLength;
                        applyOffsetsToForce = true;
                    }

                    // Linear interpolation between the end values. Example: first force 10, second
                    // 20 and t 0.8 to 1.0 give 18 at the start of the piece and 20 at its end.
                    var frceLoadOnBarBeg = forceFirstEnd + tLoadOnBarStart * (forceSecondEnd - forceFirstEnd);
                    var frceLoadOnBarEnd = forceFirstEnd + tLoadOnBarEnd * (forceSecondEnd - forceFirstEnd);
                    var momLoadOnBarBeg = momentFirstEnd + tLoadOnBarStart * (momentSecondEnd - momentFirstEnd);
                    var momLoadOnBarEnd = momentFirstEnd + tLoadOnBarEnd * (momentSecondEnd - momentFirstEnd);

                    // Create force load on bar
                    if (frceLoadOnBarBeg.Length != 0 || frceLoadOnBarEnd.Length != 0)
                    {
                        RobotOM.RobotLoadRecord rsaLineLoad = null;
                        // A reused record has its objects, local flag and X/Y/Z offsets reset
                        // before refilling; a new one is created as a trapezoidal bar load.
                        if (rsaExistingLoadRecord != null)
						{
							rsaLineLoad = rsaExistingLoadRecord as RobotLoadRecord;
							rsaLineLoad.Objects.Clear();
							rsaLineLoad.SetValue((short)ELinearLoad.I_LL_LOCAL_LOAD, 0.0);
							rsaLineLoad.SetValue((short)ELinearLoad.I_LL_OFFSET_X, 0.0);
							rsaLineLoad.SetValue((short)ELinearLoad.I_LL_OFFSET_Y, 0.0);
							rsaLineLoad.SetValue((short)ELinearLoad.I_LL_OFFSET_Z, 0.0);
						}
                        else
                        {
							var rsaUnifBarLoad = rsaLoadCase.Records.New(IRobotLoadRecordType.I_LRT_BAR_TRAPEZOIDALE);
							rsaLineLoad = rsaLoadCase.Records.Get(rsaUnifBarLoad) as RobotOM.RobotLoadRecord;
						}
                        if (rsaLineLoad != null)
                        {
							// Every Robot id stored on the SMX bar is added as an object of the
							// record.
							var hostBarRobotIds = ExternalSmxParams.GetSmxRobotIds(hostBar);

							foreach(int rsaObjNum in hostBarRobotIds)
							{
								rsaLineLoad.Objects.AddOne(rsaObjNum);
							}
                            // The VALUE triple takes the piece's end force and the END_LOAD triple
                            // its start force.
                            rsaLineLoad.SetValue((short)ELinearLoad.I_LL_VALUE_V, frceLoadOnBarEnd.X);
                            rsaLineLoad.SetValue((short)ELinearLoad.I_LL_VALUE_P, frceLoadOnBarEnd.Y);
                            rsaLineLoad.SetValue((short)ELinearLoad.I_LL_VALUE_S, frceLoadOnBarEnd.Z);
                            rsaLineLoad.SetValue((short)ELinearLoad.I_LL_END_LOAD_V, frceLoadOnBarBeg.X);
                            rsaLineLoad.SetValue((short)ELinearLoad.I_LL_END_LOAD_P, frceLoadOnBarBeg.Y);
                            rsaLineLoad.SetValue((short)ELinearLoad.I_LL_END_LOAD_S, frceLoadOnBarBeg.Z);
                            // Relative mode stores the offsets divided by the bar length, absolute
                            // mode stores them as lengths; in both, slot A receives geomOffEnd and
                            // slot B geomOffStart.
                            if (applyOffsetsToForce)
                            {
                                rsaLineLoad.SetValue((short)ELinearLoad.I_LL_REL_DISTANCE, 1.0);
                                rsaLineLoad.SetValue((short)ELinearLoad.I_LL_REL_DIST_A, barGeomOffsEnd);
                                rsaLineLoad.SetValue((short)ELinearLoad.I_LL_REL_DIST_B, barGeomOffsBeg);
                            }
                            else
                            {
                                rsaLineLoad.SetValue((short)ELinearLoad.I_LL_REL_DISTANCE, 0.0);
                                rsaLineLoad.SetValue((short)ELinearLoad.I_LL_DISTANCE_A, geomOffEnd);
                                rsaLineLoad.SetValue((short)ELinearLoad.I_LL_DISTANCE_B, geomOffStart);
                            }
                            rsaLineLoad.SetValue((short)ELinearLoad.I_LL_PROJECTION, smxLineLoad.IsProjected ? 1.0 : 0.0);
							var isOrientationLocal = smxLineLoad.Orientation == LoadOrientation.LO_LOCAL;
							rsaLineLoad.SetValue((short)ELinearLoad.I_LL_LOCAL_LOAD, isOrientationLocal ? 1.0 : 0.0);

							sessionData.LoadsIdMap.AddMap(smxLineLoad.Id, rsaLineLoad.UniqueId);
							// On update the robot id comes from the action; on creation it uses
							// the bar's robot id and part 1, the form ImportLoadsFromSmxActions
							// gives two-point trapezoidal records.
							if (!isUpdate)
							{
								ExternalSmxParams.SetSmxRobotId(smxLineLoad, GenerateRobotIdForLoad(ExternalSmxParams.GetSmxRobotId(hostBar), rsaLineLoad, 1));
							}
						}
                    }

                    // Create moment load on bar
                    if (momLoadOnBarBeg.Length != 0 || momLoadOnBarEnd.Length != 0)
                    {
                        RobotOM.RobotLoadRecord rsaLineMoment = null;
                        if (rsaExistingLoadRecord != null)
                        {
							rsaLineMoment = rsaExistingLoadRecord as RobotLoadRecord;
                            rsaLineMoment.Objects.Clear();
                        }
                        else
                        {
                            var uRsaBarMoment = rsaLoadCase.Records.New(IRobotLoadRecordType.I_LRT_BAR_MOMENT_DISTRIBUTED);
                            rsaLineMoment = rsaLoadCase.Records.Get(uRsaBarMoment) as RobotOM.RobotLoadRecord;
                        }

                        if (rsaLineMoment != null)
                        {
                            // Only the bar's single robot id, parsed as an int, is added here,
                            // whereas the force record adds every id the bar carries.
                            int rsaObjNum = int.Parse(ExternalSmxParams.GetSmxRobotId(hostBar));
                            rsaLineMoment.Objects.AddOne(rsaObjNum);

                            rsaLineMoment.SetValue((short)ELinearLoad.I_LL_VALUE_V, (momLoadOnBarBeg.X + momLoadOnBarEnd.X) / 2);
                            rsaLineMoment.SetValue((short)ELinearLoad.I_LL_VALUE_P, (momLoadOnBarBeg.Y + momLoadOnBarEnd.Y) / 2);
                            rsaLineMoment.SetValue((short)ELinearLoad.I_LL_VALUE_S, (momLoadOnBarBeg.Z + momLoadOnBarEnd.Z) / 2);
                            // The END_LOAD_V and END_LOAD_P slots of the moment record receive
                            // geomOffEnd and geomOffStart.
                            rsaLineMoment.SetValue((short)ELinearLoad.I_LL_END_LOAD_V, geomOffEnd);
                            rsaLineMoment.SetValue((short)ELinearLoad.I_LL_END_LOAD_P, geomOffStart);
                            rsaLineMoment.SetValue((short)ELinearLoad.I_LL_PROJECTION, smxLineLoad.IsProjected ? 1.0 : 0.0);
							var isOrientationLocal = smxLineLoad.Orientation == LoadOrientation.LO_LOCAL;
							rsaLineMoment.SetValue((short)ELinearLoad.I_LL_LOCAL_LOAD, isOrientationLocal ? 1.0 : 0.0);

							sessionData.LoadsIdMap.AddMap(smxLineLoad.Id, rsaLineMoment.UniqueId);
							if (!isUpdate)
							{
								// The moment record's robot id uses part 0, while the force
								// record's uses part 1.
								ExternalSmxParams.SetSmxRobotId(smxLineLoad, GenerateRobotIdForLoad((long)rsaObjNum, rsaLineMoment));
							}
						}
                    }

                    // Remove processed part of the line-load line
                    lineLoadRange.RemoveRange(Math.Min(co, offEnd), Math.Max(co, offEnd));
                }
            }


            // Generate line-load parts which do not lie on a bar. 
            // The remaining parts may lie on a panel
            if (hostPanels != null || !isLinLoadOnBar)
            {
                // Leftovers are produced only for free loads or loads hosted on a panel; a load
                // hosted on a bar creates nothing outside its bar pieces. Each remaining sub-range
                // becomes its own linear 3D record with endpoints, forces and moments interpolated
                // from the segment.
                foreach (var leftover in lineLoadRange.SimpleRanges)
                {
                    // calculate the corresponding values of the load for the parts which do not lie on a bar
                    var tLoadStartLeftover = tLoadSegmentStart + (tLoadSegmentEnd - tLoadSegmentStart) * (leftover.Start / loadSegLength);
                    var tLoadEndLeftover = tLoadSegmentStart + (tLoadSegmentEnd - tLoadSegmentStart) * (leftover.End / loadSegLength);

                    // Endpoints use the same fraction as the parameter: a leftover from 4 to 10 on
                    // a segment 10 long runs from 40% to 100% of the way from the segment start to
                    // its end.
                    var ptLoadSegStartLeftover = loadSegStartPt + (loadSegEndPt - loadSegStartPt) * (leftover.Start / loadSegLength);
                    var ptLoadSegEndLeftover = loadSegStartPt + (loadSegEndPt - loadSegStartPt) * (leftover.End / loadSegLength);

                    var forceStartLeftover = forceFirstEnd + tLoadStartLeftover * (forceSecondEnd - forceFirstEnd);
                    var forceEndLeftover = forceFirstEnd + tLoadEndLeftover * (forceSecondEnd - forceFirstEnd);
                    var momStartLeftover = momentFirstEnd + tLoadStartLeftover * (momentSecondEnd - momentFirstEnd);
                    var momEndLeftover = momentFirstEnd + tLoadEndLeftover * (momentSecondEnd - momentFirstEnd);

					// An existing record must be linear 3D; any other type gives null from the
					// as-cast and the Objects.Clear call then throws.
					RobotOM.RobotLoadRecordLinear3D rsaLineFieldLoadRec = null;
                    if (rsaExistingLoadRecord != null)
					{
						rsaLineFieldLoadRec = rsaExistingLoadRecord as RobotLoadRecordLinear3D;
						rsaLineFieldLoadRec.Objects.Clear();
                    }
                    else
                    {
						var uLinearFieldLoad = rsaLoadCase.Records.New(IRobotLoadRecordType.I_LRT_LINEAR_3D);
						rsaLineFieldLoadRec = (RobotLoadRecordLinear3D)rsaLoadCase.Records.Get(uLinearFieldLoad);
                    }
                    
					if(rsaLineFieldLoadRec != null)
					{
						// A panel host attaches the record to the panel's robot id and uses that
						// id in the robot id; a free leftover gets no objects and host 0.
						int robotId = hostPanels != null ? int.Parse(ExternalSmxParams.GetSmxRobotId(hostPanels[0])) : 0;
						if (hostPanels != null)
							rsaLineFieldLoadRec.Objects.AddOne(robotId);

						// Both endpoints go through OffsetWithVector with Import.OffsetVector
						// before being written.
						double[] origin = new double[] { ptLoadSegStartLeftover.X, ptLoadSegStartLeftover.Y, ptLoadSegStartLeftover.Z };
						OffsetWithVector(ptLoadSegStartLeftover, Import.OffsetVector, ref origin);
						rsaLineFieldLoadRec.SetPoint(1, origin[0], origin[1], origin[2]);

						origin = new double[] { ptLoadSegEndLeftover.X, ptLoadSegEndLeftover.Y, ptLoadSegEndLeftover.Z };
                        OffsetWithVector(ptLoadSegEndLeftover, Import.OffsetVector, ref origin);
                        rsaLineFieldLoadRec.SetPoint(2, origin[0], origin[1], origin[2]);

						rsaLineFieldLoadRec.SetValue((short)ELinearFieldLoad.I_LL_FORCE_X_FIRST, forceStartLeftover.X);
						rsaLineFieldLoadRec.SetValue((short)ELinearFieldLoad.I_LL_FORCE_Y_FIRST, forceStartLeftover.Y);
						rsaLineFieldLoadRec.SetValue((short)ELinearFieldLoad.I_LL_FORCE_Z_FIRST, forceStartLeftover.Z);
						rsaLineFieldLoadRec.SetValue((short)ELinearFieldLoad.I_LL_MOMENT_X_FIRST, momStartLeftover.X);
						rsaLineFieldLoadRec.SetValue((short)ELinearFieldLoad.I_LL_MOMENT_Y_FIRST, momStartLeftover.Y);
						rsaLineFieldLoadRec.SetValue((short)ELinearFieldLoad.I_LL_MOMENT_Z_FIRST, momStartLeftover.Z);
						rsaLineFieldLoadRec.SetValue((short)ELinearFieldLoad.I_LL_FORCE_X_SECOND, forceEndLeftover.X);
						rsaLineFieldLoadRec.SetValue((short)ELinearFieldLoad.I_LL_FORCE_Y_SECOND, forceEndLeftover.Y);
						rsaLineFieldLoadRec.SetValue((short)ELinearFieldLoad.I_LL_FORCE_Z_SECOND, forceEndLeftover.Z);
						rsaLineFieldLoadRec.SetValue((short)ELinearFieldLoad.I_LL_MOMENT_X_SECOND, momEndLeftover.X);
						rsaLineFieldLoadRec.SetValue((short)ELinearFieldLoad.I_LL_MOMENT_Y_SECOND, momEndLeftover.Y);
						rsaLineFieldLoadRec.SetValue((short)ELinearFieldLoad.I_LL_MOMENT_Z_SECOND, momEndLeftover.Z);

						rsaLineFieldLoadRec.SetValue((short)ELinearFieldLoad.I_LL_PROJECTION, smxLineLoad.IsProjected ? 1.0 : 0.0);
                        rsaLineFieldLoadRec.SetValue((short)ELinearFieldLoad.I_LL_LOCAL_LOAD, 
							smxLineLoad.Orientation == LoadOrientation.LO_LOCAL ? 1 : 0);

						sessionData.LoadsIdMap.AddMap(smxLineLoad.Id, rsaLineFieldLoadRec.UniqueId);
                        // Unlike the bar records, this robot id is written on update too, always
                        // with part 0.
                        ExternalSmxParams.SetSmxRobotId(smxLineLoad, GenerateRobotIdForLoad(robotId, rsaLineFieldLoadRec));
                    }
                }
            }
        }

        /// <summary>
        /// Returns the straight bars that share a stretch with segment n0–n1, ordered along it,
        /// with at most one bar taken at a time where bars overlap. Candidates are bars whose box
        /// meets the segment's box and that share a common subsegment with it; their end nodes are
        /// sorted by rounded distance along the segment and then walked in that order.
        /// </summary>
        private static List<Bar> FindBarsLyingOnSegment(Autodesk.SMX.Core.Schema.SMXModel smx, Node n0, Node n1)
		{
			Point3D p0 = Geometry.GetCooridinates(n0);
			Point3D p1 = Geometry.GetCooridinates(n1);


			Box3D b = new Box3D(p0, p1);

			var barsIntersectSegmBox = smx.GetElementsIntersectBox<Bar>(b);
            var barsContainedInSegment = barsIntersectSegmBox.Where(b => b.IsStraight && Geometry.DoSegmentsContainCommonSubsegment(n0.Id, n1.Id, b.StartNode, b.EndNode, smx));

            // Each end node maps to the bars that start or end there, so every bar is listed under
            // both of its nodes.
            Dictionary<Node, List<Bar>> nodeBarSegment = new Dictionary<Node, List<Bar>>();
            foreach (var bar in barsContainedInSegment) {
                var bNodeStart = smx.NodesById[bar.StartNode];
                if (!nodeBarSegment.ContainsKey(bNodeStart)) {
                    nodeBarSegment.Add(bNodeStart, new List<Bar>());
                }
                nodeBarSegment[bNodeStart].Add(bar);
                var bNodeEnd = smx.NodesById[bar.EndNode];
                if (!nodeBarSegment.ContainsKey(bNodeEnd)) {
                    nodeBarSegment.Add(bNodeEnd, new List<Bar>());
                }
                nodeBarSegment[bNodeEnd].Add(bar);
            }
            List<Node> nodes = new List<Node>(nodeBarSegment.Keys);
            // Rounding to Eps makes distances that differ by less than the tolerance compare as
            // equal.
            nodes.Sort((na, nb) => 
				Geometry.RoundToEps(Geometry.DirectedDistance(p0, Geometry.GetCooridinates(na), p1 - p0)).CompareTo(
					Geometry.RoundToEps(Geometry.DirectedDistance(p0, Geometry.GetCooridinates(nb), p1 - p0))));

            List<Bar> res = new List<Bar>();
            // The walk keeps one open bar: a node where the open bar ends closes it and adds it to
            // the result, then the first not yet visited bar at that node opens. Example: bars A
            // (n1–n2) and B (n2–n3): n1 opens A, n2 closes A and opens B, n3 closes B, giving A
            // then B. A bar whose first node is reached while another is open becomes visited and
            // never opens later.
            long activeBarId = -1;
            List<Bar> barsVisited = new List<Bar>();
            foreach (var n in nodes)
            {
                List<Bar> barsHere = nodeBarSegment[n];
                var currBar = barsHere.FirstOrDefault(b => b.Id == activeBarId);
                if (currBar != null)
                {
                    res.Add(currBar);
                    activeBarId = -1;
                }
				if(activeBarId == -1)
				{
					var nextBar = barsHere.FirstOrDefault(b => !barsVisited.Contains(b));
					if(nextBar != null)
					{
						activeBarId = nextBar.Id;
					}
				}
				barsVisited.AddRange(barsHere);
            }

            return res;
		}

		/// <summary>
		/// A point load lying on a straight bar becomes a concentrated bar force at an absolute
		/// distance from the bar's start node; any other becomes a force at a point whose
		/// coordinates go through OffsetWithVector. Either record is mapped in LoadsIdMap, and the
		/// SMX load's robot id carries the bar's number or host 0.
		/// </summary>
		private void CreateRsaPointLoad(SessionData sessionData,
			Autodesk.SMX.Core.Schema.SMXModel smx, RobotSimpleCase rsaLoadCase, PointLoad smxPointLoad)
		{
			// Check if it is lies on a bar
			Bar hostBar;
			double offset;
			if (FindStraightBarTheNodeIsOn(smxPointLoad.Node, smx, out hostBar, out offset))
			{
				int recordNumber = rsaLoadCase.Records.New(IRobotLoadRecordType.I_LRT_BAR_FORCE_CONCENTRATED);

                if (rsaLoadCase.Records.Get(recordNumber) is RobotOM.RobotLoadRecord rsaLoadRecord)
                {
                    int hostId = int.Parse(ExternalSmxParams.GetSmxRobotId(hostBar));
                    rsaLoadRecord.Objects.AddOne(hostId);

                    SetRsaPointLoadValues(rsaLoadRecord, smxPointLoad);
                    rsaLoadRecord.SetValue((short)ENodalLoad.I_BL_DISTANCE, offset);
                    // Relative flag 0 matches ReadPointBarLoad, which treats a zero flag as an
                    // absolute length from the start node.
                    rsaLoadRecord.SetValue((short)ENodalLoad.I_BL_REL_DISTANCE, 0);

                    sessionData.LoadsIdMap.AddMap(smxPointLoad.Id, rsaLoadRecord.UniqueId);
                    // lo:s<bar>:…:p0 is the key ImportLoadsFromSmxActions builds for a one-object
                    // concentrated record.
                    ExternalSmxParams.SetSmxRobotId(smxPointLoad, GenerateRobotIdForLoad(hostId, rsaLoadRecord));
                }
			}
			else // create an independent point load
			{
				int recordNumber = rsaLoadCase.Records.New(IRobotLoadRecordType.I_LRT_NODE_FORCE_IN_POINT);

                if (rsaLoadCase.Records.Get(recordNumber) is RobotOM.RobotLoadRecord rsaLoadRecord)
                {
                    SetRsaPointLoadValues(rsaLoadRecord, smxPointLoad);

					
					var pt = Autodesk.SMX.Core.Schema.SMXModel.Node2Point3D(smx.NodesById[smxPointLoad.Node]);

                    double[] origin = new double[] { pt.X, pt.Y, pt.Z };
                    OffsetWithVector(pt, Import.OffsetVector, ref origin);


                    rsaLoadRecord.SetValue((short)ENodalLoad.I_IL_COORD_X, origin[0]);
                    rsaLoadRecord.SetValue((short)ENodalLoad.I_IL_COORD_Y, origin[1]);
                    rsaLoadRecord.SetValue((short)ENodalLoad.I_IL_COORD_Z, origin[2]);

                    sessionData.LoadsIdMap.AddMap(smxPointLoad.Id, rsaLoadRecord.UniqueId);
                    ExternalSmxParams.SetSmxRobotId(smxPointLoad, GenerateRobotIdForLoad(0, rsaLoadRecord));
                }
			}
		}
		/// <summary>
		/// Writes into the existing record without changing its type, choosing bar or point values
		/// by where the node lies now.
		/// </summary>
		private void UpdateRsaPointLoad(SessionData sessionData,
			SMXModel smx, RobotLoadRecord rsaLoadRecord, PointLoad incomingPointLoad)
		{
            // Check if it is lies on a bar
            if (FindStraightBarTheNodeIsOn(incomingPointLoad.Node, smx, out Bar hostBar, out var offset))
			{
                var hostId = int.Parse(ExternalSmxParams.GetSmxRobotId(hostBar));

                // Objects are reset only when the record is not attached to exactly the host bar.
                if (rsaLoadRecord.Objects.Count != 1 || rsaLoadRecord.Objects.Get(1) != hostId)
                {
                    rsaLoadRecord.Objects.Clear();
                    rsaLoadRecord.Objects.AddOne(hostId);
                }
				SetRsaPointLoadValues(rsaLoadRecord, incomingPointLoad);
                rsaLoadRecord.SetValue((short)ENodalLoad.I_BL_DISTANCE, offset);
                rsaLoadRecord.SetValue((short)ENodalLoad.I_BL_REL_DISTANCE, 0);
            }
			else // create an independent point load
			{
                // Off a bar, the record is detached from all objects and given coordinates
                // instead.
                rsaLoadRecord.Objects.Clear();

                SetRsaPointLoadValues(rsaLoadRecord, incomingPointLoad);

                var pt = Autodesk.SMX.Core.Schema.SMXModel.Node2Point3D(smx.NodesById[incomingPointLoad.Node]);
                double[] origin = new double[] { pt.X, pt.Y, pt.Z };
                OffsetWithVector(pt, Import.OffsetVector, ref origin);

                rsaLoadRecord.SetValue((short)ENodalLoad.I_IL_COORD_X, origin[0]);
                rsaLoadRecord.SetValue((short)ENodalLoad.I_IL_COORD_Y, origin[1]);
                rsaLoadRecord.SetValue((short)ENodalLoad.I_IL_COORD_Z, origin[2]);
            }
		}

		/// <summary>
		/// All six components are written, so zeros overwrite earlier non-zero values on update.
		/// </summary>
		private static void SetRsaPointLoadValues(RobotLoadRecord rsaLoadRecord, PointLoad smxPointLoad)
		{
			rsaLoadRecord.SetValue((short)ENodalLoad.I_BL_FX_VALUE, smxPointLoad.Fx);
			rsaLoadRecord.SetValue((short)ENodalLoad.I_BL_FY_VALUE, smxPointLoad.Fy);
			rsaLoadRecord.SetValue((short)ENodalLoad.I_BL_FZ_VALUE, smxPointLoad.Fz);
			rsaLoadRecord.SetValue((short)ENodalLoad.I_BL_MX_VALUE, smxPointLoad.Mx);
			rsaLoadRecord.SetValue((short)ENodalLoad.I_BL_MY_VALUE, smxPointLoad.My);
			rsaLoadRecord.SetValue((short)ENodalLoad.I_BL_MZ_VALUE, smxPointLoad.Mz);
		}

		/// <summary>
		/// Returns the first straight bar near the node whose start–end segment contains it, with
		/// the distance from the bar's start node as offset; otherwise false with null and 0.
		/// Example: a node at (1,0,0) on a bar from (0,0,0) to (4,0,0) gives offset 1.
		/// </summary>
		private static bool FindStraightBarTheNodeIsOn(long nodeId, 
			Autodesk.SMX.Core.Schema.SMXModel smx, 
			out Bar barOut, out double offset)
		{
			var nodeCoords = Geometry.GetCooridinates(nodeId, smx);
			foreach (var bar in GetStraightBarsWithPointInTheirBox(smx, nodeCoords))
			{
				if(Geometry.IsNodeOnControur(new long[] { bar.StartNode, bar.EndNode }, nodeId, false, smx))
				{
					var startCoords = Geometry.GetCooridinates(bar.StartNode, smx);
					offset = (startCoords - nodeCoords).Length;
					barOut = bar;
					return true;
				}
			}

			barOut = null;
			offset = 0.0;
			return false;
		}

		private static IEnumerable<Bar> GetStraightBarsWithPointInTheirBox(Autodesk.SMX.Core.Schema.SMXModel smx, Point3D point)
		{
			// Candidates are bars whose box meets a box of ±VectorEps around the point; curved
			// bars are dropped.
			return smx.GetElementsIntersectBox<Bar>(new Box3D(point - Geometry.VectorEps, point + Geometry.VectorEps))
				.Where(b => b.IsStraight);
		}
		#endregion

		#region Loads Export

		/// <summary>
		/// Rebuilds SMX load cases and combinations from every Robot case in two passes. The first
		/// creates an SMX case per simple or generated case and an SMX combination per plain
		/// combination, tags them lca:/lco:, and maps them in LoadCasesIdMap and a local
		/// number-to-id map. The second adds combination components and expands code combinations,
		/// which needs every referenced number from the first pass; a factor naming a number the
		/// first pass skipped, such as a code combination, makes the dictionary lookup throw.
		/// </summary>
		private void CreateSMXLoadCases(SessionData sessionData, Autodesk.SMX.Core.Model smx)
		{
			// Only LoadCases is cleared; new combinations are appended to whatever
			// LoadCombinations already holds.
			if (smx.Data.LoadCases.Count > 0)
				smx.Data.LoadCases.Clear();

			var rsaSimpleLoads = Export.Structure.Cases.GetAll();

			// This dictionary is to keep the equivalence between the robotOM load case number
			// and the SMX load case id
			Dictionary<long, long> robCaseNumberToSmxCaseIdMap = new Dictionary<long, long>();

			MessageStartElementsProcess(typeof(LoadCase), rsaSimpleLoads.Count);

            // Robot case collections are 1-based, so indices run from 1 to Count.
            for (int i = 1; i <= rsaSimpleLoads.Count; i++)
			{
				var commonRsaCase = rsaSimpleLoads.Get(i);
                if (commonRsaCase == null)
                    continue;
				if(commonRsaCase is RobotOM.IRobotCase rsaCaseComm) { 

					
					MessageProcessElement(typeof(LoadCase), rsaCaseComm.Name);

					switch (rsaCaseComm.Type)
					{
						case IRobotCaseType.I_CT_SIMPLE:
						// Generated cases are exported the same way as simple ones.
						case IRobotCaseType.I_CT_GENERATED:
							var smxLoadCase = new LoadCase();
							smxLoadCase.Name = rsaCaseComm.Name;
							smxLoadCase.Nature = LoadCaseNatureRsa2Smx(rsaCaseComm.Nature);

							smx.Data.LoadCases.Add(smxLoadCase);
							ExternalSmxParams.SetSmxRobotId(smxLoadCase, CreateLoadCaseRobotId(rsaCaseComm.Number));

							// Mapping the Robot number lets ExportLoadsToSmx find this case's SMX
							// id for its records.
							sessionData.LoadCasesIdMap.AddMap(smxLoadCase.Id, (long)rsaCaseComm.Number);
							robCaseNumberToSmxCaseIdMap.Add(rsaCaseComm.Number, smxLoadCase.Id);
							break;
						case IRobotCaseType.I_CT_COMBINATION:
							var rsaCombCase = commonRsaCase as RobotOM.RobotCaseCombination;
							if (rsaCombCase != null)
							{
								var smxLoadCombination = new LoadCombination();
								smxLoadCombination.Name = rsaCombCase.Name;
								var rsaType = rsaCombCase.CombinationType;
                                smxLoadCombination.State = LoadCombinationStateRsa2Smx(rsaType);

                                smx.Data.LoadCombinations.Add(smxLoadCombination);

								ExternalSmxParams.SetSmxRobotId(smxLoadCombination, CreateLoadCombinationRobotId(rsaCombCase.Number));

								sessionData.LoadCasesIdMap.AddMap(smxLoadCombination.Id, (long)rsaCombCase.Number);
								// Combinations share the number map with cases, so a combination
								// can appear as a component of another.
								robCaseNumberToSmxCaseIdMap.Add(rsaCaseComm.Number, smxLoadCombination.Id);
							}
							break;
						default:
							break;
					}
				} 

			}


			MessageEndElementsProcess(typeof(LoadCase));

			// Add load combination components
			var loadCaseCodeCombIds = new List<long>();
			MessageStartElementsProcess(typeof(LoadCase), rsaSimpleLoads.Count);
			// Second pass: the number map is complete, so components can refer to cases that come
			// later in the Robot list.
			for (int i = 1; i <= rsaSimpleLoads.Count; i++)
			{
				var commonRsaCase = rsaSimpleLoads.Get(i);
                if (commonRsaCase == null)
                    continue;
				if(commonRsaCase is RobotOM.IRobotCase rsaCaseComm) { 

					MessageProcessElement(typeof(LoadCase), rsaCaseComm.Name);

					switch (rsaCaseComm.Type)
					{
						case IRobotCaseType.I_CT_COMBINATION:
							var rsaCombCase = commonRsaCase as RobotOM.RobotCaseCombination;
							if (rsaCombCase != null)
							{
								// The SMX combination is found again through the number stored in
								// the first pass.
								var smxLoadCombination = smx.Data.LoadCombinationsById[robCaseNumberToSmxCaseIdMap[rsaCombCase.Number]];
								for (int j = 1; j <= rsaCombCase.CaseFactors.Count; j++)
								{
									var rsaCaseFactor = rsaCombCase.CaseFactors.Get(j);
									smxLoadCombination.Components.Add(new LoadCombinationComponent()
									{ Coefficient = rsaCaseFactor.Factor, LoadCaseId = robCaseNumberToSmxCaseIdMap[rsaCaseFactor.CaseNumber] });
								}
							}
							break;
						// Code combinations are expanded only when built according to the code;
						// each component becomes its own SMX combination with the code
						// combination's state. Example: ULS with three components gives ULS/1,
						// ULS/2 and ULS/3, each followed by a space and the suffix; with one
						// component the name is ULS plus the suffix.
						case IRobotCaseType.I_CT_CODE_COMBINATION:
							var rsaCodeCombCase = commonRsaCase as RobotOM.RobotCodeCombination;
							if (rsaCodeCombCase.Flag == IRobotCodeCmbFlag.I_CCR_ACCORDING_TO_CODE)
							{
								loadCaseCodeCombIds.Clear();

								for (int j = 1; j <= rsaCodeCombCase.Components.Count; j++)
								{
									// An exception in one component is swallowed, so that
									// component is left out and the rest still export.
									try
									{
										var rsaCCmbComp = rsaCodeCombCase.Components.Get(j);

										string nameCombComp;
										if (rsaCodeCombCase.Components.Count == 1)
										{
											nameCombComp = rsaCodeCombCase.Name;
										}
										else
										{
											nameCombComp = rsaCodeCombCase.Name + "/" + j.ToString();
										}
										// the suffix marks code combinations, so they are skipped when importing back
										nameCombComp += " " + RSA_CODE_COMBINATION_SUFFIX;
										var smxLoadCombination = new LoadCombination();

										for (int k = 1; k <= rsaCCmbComp.Count; k++)
										{
											var rsaFactor = rsaCCmbComp.Get(k);

											var robLoadCaseSmxId = robCaseNumberToSmxCaseIdMap[rsaFactor.CaseNumber];

											var loadCaseCombinationComponent = new LoadCombinationComponent()
											{ Coefficient = rsaFactor.Factor, LoadCaseId = robLoadCaseSmxId };

											smxLoadCombination.Components.Add(loadCaseCombinationComponent);
										}

										smxLoadCombination.Name = nameCombComp;
										var rsaType = rsaCodeCombCase.CombinationType;
										smxLoadCombination.State = LoadCombinationStateRsa2Smx(rsaType);

										// These combinations get no robot id and no LoadCasesIdMap
										// entry, unlike the plain ones from the first pass.
										smx.Data.LoadCombinations.Add(smxLoadCombination);
										loadCaseCodeCombIds.Add(smxLoadCombination.Id);
									}
									catch (Exception) {

									}
								}
							}
							break;
						default:
							break;
					}
				} 
			}
			MessageEndElementsProcess(typeof(LoadCase));
		}
		/// <summary>
		/// Robot id of a combination: lco: followed by its case number, for example lco:12.
		/// </summary>
		private string CreateLoadCombinationRobotId(int rsaCaseCombNumber)
		{
			return "lco:" + rsaCaseCombNumber.ToString();
		}
		/// <summary>
		/// Robot id of a simple case: lca: followed by its number, for example lca:5.
		/// </summary>
		private string CreateLoadCaseRobotId(int rsaCaseNumber)
		{
			return "lca:" + rsaCaseNumber.ToString();
		}

		/// <summary>
		/// Returns the number after the colon; the prefix is not checked, so an lco: id decodes the
		/// same way.
		/// </summary>
		public static int? DecodeCaseNumberFromRobotId(string robotId) {
			return DecodeSecondPartOfRobotId(robotId);
        }

		/// <summary>
		/// Splits at every colon and accepts exactly two parts with an integer second part.
		/// Examples: lca:5 gives 5, lco:abc gives null, and a load id such as lo:s3:t…:n…:p0 has
		/// five parts and gives null. A null string throws.
		/// </summary>
		private static int? DecodeSecondPartOfRobotId(string robotId)
		{
			var splitIds = robotId.Split(':');
			if (splitIds.Count() != 2)
				return null;
			if (int.TryParse(splitIds[1], out int objectId))
				return objectId;
			return null;
		}
		/// <summary>
		/// Same decoding as for cases; lco: and lca: ids are read alike.
		/// </summary>
		public static int? DecodeCaseCombNumberFromRobotId(string robotId)
		{
			return DecodeSecondPartOfRobotId(robotId);
		}

        /// <summary>
        /// Converts one Robot load record of a simple case into SMX loads by dispatching on its
        /// type to a local reader. The readers append to smx.Data.Loads, create nodes through
        /// EnsureNode and write robot ids in the forms that ImportLoadsFromSmxActions rebuilds for
        /// existing records. Types outside the switch, dead loads among them, produce nothing.
        /// </summary>
        private void CreateSMXLoad(SessionData sessionData, Autodesk.SMX.Core.Model smx, long LoadCaseSmxId,
            long robotCaseNumber, RobotOM.IRobotLoadRecord rec, RobotOM.RobotLoadRecordMngr recMngr)
        {
			// By default we dont import AutoGenerated loads, because this loads (like dead load) are not stored in the model 
			if(rec as RobotOM.IRobotLoadRecordCommon is { IsAutoGenerated: true })
				return;


			var rsaLoadTypeFull = rec.Type;
            switch (rsaLoadTypeFull)
            {
                case RobotOM.IRobotLoadRecordType.I_LRT_BAR_FORCE_CONCENTRATED:
                    ReadPointBarLoad();
                    break;
                case RobotOM.IRobotLoadRecordType.I_LRT_NODE_FORCE_IN_POINT:
                    ReadNodalPointLoad();
                    break;
                case RobotOM.IRobotLoadRecordType.I_LRT_NODE_FORCE:
                    ReadNodalFreeLoad();
                    break;
                case RobotOM.IRobotLoadRecordType.I_LRT_BAR_TRAPEZOIDALE:
                    ReadUnifBarGlobLoad();
                    break;
                case RobotOM.IRobotLoadRecordType.I_LRT_BAR_MOMENT_DISTRIBUTED:
                    ReadMomentLoad();
                    break;
                case RobotOM.IRobotLoadRecordType.I_LRT_LINEAR_3D:
                    ReadLoadField3DLoad();
                    break;
                case RobotOM.IRobotLoadRecordType.I_LRT_BAR_UNIFORM:
                    ReadUnifBarLocalLoad();
                    break;
                case RobotOM.IRobotLoadRecordType.I_LRT_UNIFORM:
                    ReadUnifAreaLoadContour();
                    break;
                case RobotOM.IRobotLoadRecordType.I_LRT_IN_CONTOUR:
                    ReadUnifArea3NContour();
                    break;
                default:
                    break;
            }

            // Point load on bar
            void ReadPointBarLoad()
            {
                // One SMX point load is made per bar in the record; loads with all six values zero
                // are dropped by IsPointLoadOK.
                var curvesInRec = rec.Objects;
                for (int k = 1; k <= curvesInRec.Count; k++)
                {
					var smxPointLoadBar = new PointLoad();
					smxPointLoadBar.Fx = rec.GetValue((short)EPointLoad.I_BL_FX_VALUE);
					smxPointLoadBar.Fy = rec.GetValue((short)EPointLoad.I_BL_FY_VALUE);
					smxPointLoadBar.Fz = rec.GetValue((short)EPointLoad.I_BL_FZ_VALUE);
					smxPointLoadBar.Mx = rec.GetValue((short)EPointLoad.I_BL_MX_VALUE);
					smxPointLoadBar.My = rec.GetValue((short)EPointLoad.I_BL_MY_VALUE);
					smxPointLoadBar.Mz = rec.GetValue((short)EPointLoad.I_BL_MZ_VALUE);
					var isRelDist = rec.GetValue((short)EPointLoad.I_BL_REL_DISTANCE) > 0;
					// The local flag is read from the linear-load index even for this point
					// record; the SMX load is stored as global, and its values are transformed
					// below when the flag is set.
					var isOrientationLocal = rec.GetValue((short)ELinearLoad.I_LL_LOCAL_LOAD) != 0;
                    smxPointLoadBar.Orientation = LoadOrientation.LO_GLOBAL;

					if (IsPointLoadOK(smxPointLoadBar))
					{
						var el = Export.Structure.Bars.Get(curvesInRec.Get(k)) as RobotOM.RobotBar;

						if (isOrientationLocal)
						{
							// transform the local values to the global system
							TransformDbl trans = CreateBarLcs(el);
							var forceLocal = new double[] { smxPointLoadBar.Fx, smxPointLoadBar.Fy, smxPointLoadBar.Fz };
							var momentLocal = new double[] { smxPointLoadBar.Mx, smxPointLoadBar.My, smxPointLoadBar.Mz };
							var forceGlobal = trans.Vector2Global(forceLocal);
							var momentGlobal = trans.Vector2Global(momentLocal);
							smxPointLoadBar.Fx = forceGlobal[0];
							smxPointLoadBar.Fy = forceGlobal[1];
							smxPointLoadBar.Fz = forceGlobal[2];
							smxPointLoadBar.Mx = momentGlobal[0];
							smxPointLoadBar.My = momentGlobal[1];
							smxPointLoadBar.Mz = momentGlobal[2];
						}
						// Use host object as the node number
						var nodeServer = Export.Structure.Nodes;

						RobotOM.RobotNode startNode = nodeServer.Get(el.StartNode) as RobotOM.RobotNode;
						RobotOM.RobotNode endNode = nodeServer.Get(el.EndNode) as RobotOM.RobotNode;

						var p0 = new Point3D(startNode.X, startNode.Y, startNode.Z);
						var p1 = new Point3D(endNode.X, endNode.Y, endNode.Z);

						// distance on curve is between 0 and 1
						var distOnCurve = rec.GetValue((short)EPointLoad.I_BL_DISTANCE);
						double length;
						// An absolute distance becomes a fraction of the bar's chord. Example: bar
						// from (0,0,0) to (4,0,0) and distance 1 give 0.25, so the point is
						// (1,0,0).
						if (!isRelDist)
						{
							var vec = p1 - p0;
							length = vec.Length;
							distOnCurve = rec.GetValue((short)EPointLoad.I_BL_DISTANCE) / length;
						}



						// Project on centerline
						var xCoord = p0.X + distOnCurve * (p1.X - p0.X);
						var yCoord = p0.Y + distOnCurve * (p1.Y - p0.Y);
						var zCoord = p0.Z + distOnCurve * (p1.Z - p0.Z);

						var pointOnBar = new Point3D(xCoord, yCoord, zCoord);
						smxPointLoadBar.Node = smx.Data.EnsureNode(pointOnBar).Id;
						smxPointLoadBar.LoadCaseId = LoadCaseSmxId;

						// The internal link between the structural model and the loads
						// is to be directed to the framing element
						var hostElementSmx = smx.Data.Bars.Where(
							p => int.Parse(ExternalSmxParams.GetSmxRobotId(p)) == el.Number).First();
						// First throws when no SMX bar carries this Robot bar number; the
						// exception reaches the catch in ExportLoadsToSmx and this record is not
						// exported.
						smxPointLoadBar.HostId = hostElementSmx != null && hostElementSmx.Id > 0
								? hostElementSmx.Id : 0;
						// Host part is the bar number with part 0, the key
						// ImportLoadsFromSmxActions builds for a one-object concentrated record.
						ExternalSmxParams.SetSmxRobotId(smxPointLoadBar, GenerateRobotIdForLoad(el.Number, rec));

						smx.Data.Loads.Add(smxPointLoadBar);
					}
				}
            }
            // nodal load on the model
            void ReadNodalPointLoad()
            {
                
				// A single load at the record's own coordinates; it has no SMX host and gets host
				// 0 in its robot id.
				var smxPointLoadNode = new PointLoad();
				smxPointLoadNode.Fx = rec.GetValue((short)EPointLoad.I_BL_FX_VALUE);
				smxPointLoadNode.Fy = rec.GetValue((short)EPointLoad.I_BL_FY_VALUE);
				smxPointLoadNode.Fz = rec.GetValue((short)EPointLoad.I_BL_FZ_VALUE);
				smxPointLoadNode.Mx = rec.GetValue((short)EPointLoad.I_BL_MX_VALUE);
				smxPointLoadNode.My = rec.GetValue((short)EPointLoad.I_BL_MY_VALUE);
				smxPointLoadNode.Mz = rec.GetValue((short)EPointLoad.I_BL_MZ_VALUE);
				smxPointLoadNode.Orientation = LoadOrientation.LO_GLOBAL;

				if (IsPointLoadOK(smxPointLoadNode))
				{
                    var pointX = rec.GetValue((short)EPointLoad.I_IL_COORD_X);
                    var pointY = rec.GetValue((short)EPointLoad.I_IL_COORD_Y);
                    var pointZ = rec.GetValue((short)EPointLoad.I_IL_COORD_Z);
                    var ptLocation = new Point3D(pointX, pointY, pointZ);
                    smxPointLoadNode.Node = smx.Data.EnsureNode(ptLocation).Id;
                    smxPointLoadNode.LoadCaseId = LoadCaseSmxId;

					ExternalSmxParams.SetSmxRobotId(smxPointLoadNode, GenerateRobotIdForLoad(0, rec));

					smx.Data.Loads.Add(smxPointLoadNode);
				}
            }
            // loads applied on RSA nodes
            void ReadNodalFreeLoad()
            {
                // One SMX point load per Robot node in the record, located at that node.
                var curvesInRec = rec.Objects;
                for (int k = 1; k <= curvesInRec.Count; k++)
                {
					var smxPointLoadNodal = new PointLoad();
					smxPointLoadNodal.Fx = rec.GetValue((short)EPointLoad.I_BL_FX_VALUE);
					smxPointLoadNodal.Fy = rec.GetValue((short)EPointLoad.I_BL_FY_VALUE);
					smxPointLoadNodal.Fz = rec.GetValue((short)EPointLoad.I_BL_FZ_VALUE);
					smxPointLoadNodal.Mx = rec.GetValue((short)EPointLoad.I_BL_MX_VALUE);
					smxPointLoadNodal.My = rec.GetValue((short)EPointLoad.I_BL_MY_VALUE);
					smxPointLoadNodal.Mz = rec.GetValue((short)EPointLoad.I_BL_MZ_VALUE);
					smxPointLoadNodal.Orientation = LoadOrientation.LO_GLOBAL;

					if (IsPointLoadOK(smxPointLoadNodal))
					{
                        var node = Export.Structure.Nodes.Get(curvesInRec.Get(k)) as RobotOM.RobotNode;
                        var nodeLocation = new Point3D(node.X, node.Y, node.Z);
                        smxPointLoadNodal.Node = smx.Data.EnsureNode(nodeLocation).Id;
                        smxPointLoadNodal.LoadCaseId = LoadCaseSmxId;

						ExternalSmxParams.SetSmxRobotId(smxPointLoadNodal, GenerateRobotIdForLoad(node.Number, rec));

						smx.Data.Loads.Add(smxPointLoadNodal);
					}
				}
            }
            // loads on the bars
            void ReadUnifBarGlobLoad()
            {
                // Trapezoidal bar loads: each bar of the record, and each consecutive pair of its
                // load points, becomes one non-uniform SMX line load between the two points.
                var curvesInRec = rec.Objects;

                var unifBarLoadRec = rec as
                    RobotOM.IRobotLoadRecordBarTrapezoidal;

                for (int i = 1; i <= curvesInRec.Count; i++)
                {
                    var el = Export.Structure.Bars.Get(curvesInRec.Get(i)) as RobotOM.RobotBar;

                    // Use host object as the node number
                    var nodeServer = Export.Structure.Nodes;

                    RobotOM.RobotNode startNode = nodeServer.Get(el.StartNode) as RobotOM.RobotNode;
                    RobotOM.RobotNode endNode = nodeServer.Get(el.EndNode) as RobotOM.RobotNode;

                    var p0 = new Point3D(startNode.X, startNode.Y, startNode.Z);
                    var p1 = new Point3D(endNode.X, endNode.Y, endNode.Z);

                    // j starts at 2 so each pass reads points j−1 and j. Example: three points
                    // give two line loads with robot id parts 1 and 2.
                    for (int j = 2; j <= unifBarLoadRec.PointCount; j++)
                    {
                        var smxLineLoad = new LineLoad();

						var isOrientationLocal = rec.GetValue((short)ELinearLoad.I_LL_LOCAL_LOAD) != 0;

                        // GetPoint yields four numbers; the first three serve as the force vector
                        // and the fourth as the position along the bar.
                        unifBarLoadRec.GetPoint(j - 1, out double xsi0, out double fy0, out double fz0, out double co0);
                        unifBarLoadRec.GetPoint(j, out double xsi1, out double fy1, out double fz1, out double co1);
						var negValuesArr = new Vector3D(xsi0, fy0, fz0);
                        var negValuesEnd = new Vector3D(xsi1, fy1, fz1);

                        bool isRelDist = rec.GetValue((short)ELinearLoad.I_LL_REL_DISTANCE) > 0.5;

                        // The three offset values are taken as angles in radians; if any is
                        // non-zero the end forces are rotated by them.
                        double mx = rec.GetValue((short)ELinearLoad.I_LL_OFFSET_X);
                        double my = rec.GetValue((short)ELinearLoad.I_LL_OFFSET_Y);
                        double mz = rec.GetValue((short)ELinearLoad.I_LL_OFFSET_Z);

                        if (mx != 0 || my != 0 || mz != 0)
                        {

                            RotateTransform3D trMx, trMy, trMz;
                            // Local rotations use the points filled by GetLCS directly as axes:
                            // the first value turns about oZ, the second about oX, the third about
                            // oY. Global rotations use Z, X and Y in the same order.
                            if (isOrientationLocal)
                            {
                                // define the rotation on each axis to be imported
                                var oX = Export.CmpntFactory.Create(RobotOM.IRobotComponentType.I_CT_GEO_POINT_3D) as RobotOM.RobotGeoPoint3D;
                                var oY = Export.CmpntFactory.Create(RobotOM.IRobotComponentType.I_CT_GEO_POINT_3D) as RobotOM.RobotGeoPoint3D;
                                var oZ = Export.CmpntFactory.Create(RobotOM.IRobotComponentType.I_CT_GEO_POINT_3D) as RobotOM.RobotGeoPoint3D;

                                el.GetLCS(oX, oY, oZ);

                                trMx = new RotateTransform3D(
                                    new AxisAngleRotation3D(new Vector3D(oZ.X, oZ.Y, oZ.Z), ToDeg(mx)));
                                trMy = new RotateTransform3D(
                                    new AxisAngleRotation3D(new Vector3D(oX.X, oX.Y, oX.Z), ToDeg(my)));
                                trMz = new RotateTransform3D(
                                    new AxisAngleRotation3D(new Vector3D(oY.X, oY.Y, oY.Z), ToDeg(mz)));
                            }
                            else
                            {
                                // define the rotation on each axis to be imported
                                trMx = new RotateTransform3D(
                                                new AxisAngleRotation3D(new Vector3D(0, 0, 1), ToDeg(mx)));
                                trMy = new RotateTransform3D(
                                    new AxisAngleRotation3D(new Vector3D(1, 0, 0), ToDeg(my)));
                                trMz = new RotateTransform3D(
                                    new AxisAngleRotation3D(new Vector3D(0, 1, 0), ToDeg(mz)));
                            }
                            // The three rotations are applied in fixed order, first, second, third
                            // value, to both ends' forces.
                            negValuesArr = trMx.Transform(negValuesArr);
                            negValuesEnd = trMx.Transform(negValuesEnd);
                            negValuesArr = trMy.Transform(negValuesArr);
                            negValuesEnd = trMy.Transform(negValuesEnd);
                            negValuesArr = trMz.Transform(negValuesArr);
                            negValuesEnd = trMz.Transform(negValuesEnd);
                        }

                        var distOnCurveBeg = co0;
                        var distOnCurveEnd = co1;
                        // Absolute positions become fractions of the chord length, as for
                        // concentrated bar loads.
                        if (!isRelDist)
                        {
                            var distOnBar = p1-p0;
                            var length=distOnBar.Length;
                            distOnCurveBeg = co0 / length;
                            distOnCurveEnd = co1 / length;
                        }

                        var xCoordBeg = p0.X + distOnCurveBeg * (p1.X - p0.X);
                        var yCoordBeg = p0.Y + distOnCurveBeg * (p1.Y - p0.Y);
                        var zCoordBeg = p0.Z + distOnCurveBeg * (p1.Z - p0.Z);

                        var xCoordEnd = p0.X + distOnCurveEnd * (p1.X - p0.X);
                        var yCoordEnd = p0.Y + distOnCurveEnd * (p1.Y - p0.Y);
                        var zCoordEnd = p0.Z + distOnCurveEnd * (p1.Z - p0.Z);




                        var pBeg = new Point3D(xCoordBeg, yCoordBeg, zCoordBeg);
                        smxLineLoad.Nodes.Add(smx.Data.EnsureNode(pBeg).Id);

                        var pEnd = new Point3D(xCoordEnd, yCoordEnd, zCoordEnd);
                        smxLineLoad.Nodes.Add(smx.Data.EnsureNode(pEnd).Id);

                        // The internal link between the structural model and the loads
                        // is to be directed to the framing element
                        var hostElementSmx = smx.Data.Bars.Where(
                            p => int.Parse(ExternalSmxParams.GetSmxRobotId(p)) == el.Number).First();
                        smxLineLoad.HostId = hostElementSmx != null && hostElementSmx.Id > 0
                                ? hostElementSmx.Id : 0;
                        smxLineLoad.IsUniform = false;
                        smxLineLoad.IsProjected = rec.GetValue((short)ELinearLoad.I_LL_PROJECTION) > 0.5;
						smxLineLoad.Orientation = isOrientationLocal ? LoadOrientation.LO_LOCAL:
							LoadOrientation.LO_GLOBAL;
						// Global Equivalent Point
						smxLineLoad.Fx1 = negValuesArr.X;
                        smxLineLoad.Fy1 = negValuesArr.Y;
                        smxLineLoad.Fz1 = negValuesArr.Z;

                        smxLineLoad.Fx2 = negValuesEnd.X;
                        smxLineLoad.Fy2 = negValuesEnd.Y;
                        smxLineLoad.Fz2 = negValuesEnd.Z;

                        smxLineLoad.LoadCaseId = LoadCaseSmxId;
						// Part j−1 numbers the pieces from 1; a two-point record gives part 1, the
						// key ImportLoadsFromSmxActions uses for two-point trapezoidal records.
						ExternalSmxParams.SetSmxRobotId(smxLineLoad, GenerateRobotIdForLoad(el.Number, rec, j-1));

                        smx.Data.Loads.Add(smxLineLoad);
                    }
                }
            }
            void ReadMomentLoad()
            {
                // Distributed moments: one uniform SMX line load per bar with only the first
                // moment triple set and no nodes added, so the host bar alone places it.
                var curvesInRec = rec.Objects;

                for (int i = 1; i <= curvesInRec.Count; i++)
                {
                    var smxLineLoad = new LineLoad();
                    smxLineLoad.Mx1 = rec.GetValue((short)ELinearLoad.I_LL_VALUE_V);
                    smxLineLoad.My1 = rec.GetValue((short)ELinearLoad.I_LL_VALUE_P);
                    smxLineLoad.Mz1 = rec.GetValue((short)ELinearLoad.I_LL_VALUE_S);

                    var isOrientationLocal = rec.GetValue((short)ELinearLoad.I_LL_LOCAL_LOAD) != 0;
					smxLineLoad.Orientation = isOrientationLocal? LoadOrientation.LO_LOCAL:
						LoadOrientation.LO_GLOBAL;
                    smxLineLoad.IsUniform = true;

                    var el = Export.Structure.Bars.Get(curvesInRec.Get(i)) as RobotOM.RobotBar;

                    var barHostRef = smx.Data.Bars.Where(w => int.Parse(ExternalSmxParams.GetSmxRobotId(w)) == el.Number).First();
                    smxLineLoad.HostId = barHostRef.Id;

                    smxLineLoad.LoadCaseId = LoadCaseSmxId;
					ExternalSmxParams.SetSmxRobotId(smxLineLoad, GenerateRobotIdForLoad(el.Number, rec));

                    smx.Data.Loads.Add(smxLineLoad);
                }
            }
            void ReadLoadField3DLoad()
            {
                // Linear 3D records: with objects, one SMX line load per object, hosted on a panel
                // with that robot id if there is one; without objects, a single load whose host is
                // found through a generated twin record.
                var rec3D = rec as RobotLoadRecordLinear3D;
                var tempLoadObjs = rec3D.Objects;

                if(tempLoadObjs.Count > 0)
                {
                    for (int i = 1; i <= tempLoadObjs.Count; i++)
					{
						var smxLineLoad = new LineLoad();
						var robotId = tempLoadObjs.Get(i);

						// load 3d can be arbitrary, then host object = 0, the load is linelod transversal to its host
						var panelsWithSameRobotId = smx.Data.Panels.Where(p => int.Parse(ExternalSmxParams.GetSmxRobotId(p)) == robotId).ToList();
						if (panelsWithSameRobotId.Count > 0)
						{
							var repPanel = panelsWithSameRobotId.First();
							smxLineLoad.HostId = repPanel.Id;
						}

						// Endpoints come from the record, not the object, so every object gives a
						// load along the same line.
						rec3D.GetPoint(1, out double xSt, out double ySt, out double zSt);
                        var ptStart = new Point3D(xSt, ySt, zSt);

                        rec3D.GetPoint(2, out xSt, out ySt, out zSt);
                        var ptEnd = new Point3D(xSt, ySt, zSt);

                        smxLineLoad.Nodes.Add(smx.Data.EnsureNode(ptStart).Id);
                        smxLineLoad.Nodes.Add(smx.Data.EnsureNode(ptEnd).Id);

                        smxLineLoad.Fx1 = rec3D.GetValue((short)ELinearFieldLoad.I_LL_FORCE_X_FIRST);
                        smxLineLoad.Fy1 = rec3D.GetValue((short)ELinearFieldLoad.I_LL_FORCE_Y_FIRST);
                        smxLineLoad.Fz1 = rec3D.GetValue((short)ELinearFieldLoad.I_LL_FORCE_Z_FIRST);

                        smxLineLoad.Fx2 = rec3D.GetValue((short)ELinearFieldLoad.I_LL_FORCE_X_SECOND);
                        smxLineLoad.Fy2 = rec3D.GetValue((short)ELinearFieldLoad.I_LL_FORCE_Y_SECOND);
                        smxLineLoad.Fz2 = rec3D.GetValue((short)ELinearFieldLoad.I_LL_FORCE_Z_SECOND);

                        smxLineLoad.Mx1 = rec3D.GetValue((short)ELinearFieldLoad.I_LL_MOMENT_X_FIRST);
                        smxLineLoad.My1 = rec3D.GetValue((short)ELinearFieldLoad.I_LL_MOMENT_Y_FIRST);
                        smxLineLoad.Mz1 = rec3D.GetValue((short)ELinearFieldLoad.I_LL_MOMENT_Z_FIRST);

                        smxLineLoad.Mx2 = rec3D.GetValue((short)ELinearFieldLoad.I_LL_MOMENT_X_SECOND);
                        smxLineLoad.My2 = rec3D.GetValue((short)ELinearFieldLoad.I_LL_MOMENT_Y_SECOND);
                        smxLineLoad.Mz2 = rec3D.GetValue((short)ELinearFieldLoad.I_LL_MOMENT_Z_SECOND);

                        smxLineLoad.LoadCaseId = LoadCaseSmxId;
                        smxLineLoad.Orientation = LoadOrientation.LO_GLOBAL;
                        smx.Data.Loads.Add(smxLineLoad);
						ExternalSmxParams.SetSmxRobotId(smxLineLoad, GenerateRobotIdForLoad(robotId, rec));
                    }
                }
                else
                {

                    // No objects: the host is taken from a generated linear 3D record in the same
                    // case with exactly the same endpoints.
                    double x3dSt = 0, y3dSt =0, z3dSt = 0;
                    rec3D.GetPoint(1, out x3dSt, out y3dSt, out z3dSt);
                    var ptStart = new Point3D(x3dSt, y3dSt, z3dSt);

                    rec3D.GetPoint(2, out x3dSt, out y3dSt, out z3dSt);
                    var ptEnd = new Point3D(x3dSt, y3dSt, z3dSt);
                    var smxLineLoad = new LineLoad();
                    smxLineLoad.Nodes.Add(smx.Data.EnsureNode(ptStart).Id);
                    smxLineLoad.Nodes.Add(smx.Data.EnsureNode(ptEnd).Id);

                    smxLineLoad.Fx1 = rec3D.GetValue((short)ELinearFieldLoad.I_LL_FORCE_X_FIRST);
                    smxLineLoad.Fy1 = rec3D.GetValue((short)ELinearFieldLoad.I_LL_FORCE_Y_FIRST);
                    smxLineLoad.Fz1 = rec3D.GetValue((short)ELinearFieldLoad.I_LL_FORCE_Z_FIRST);

                    smxLineLoad.Fx2 = rec3D.GetValue((short)ELinearFieldLoad.I_LL_FORCE_X_SECOND);
                    smxLineLoad.Fy2 = rec3D.GetValue((short)ELinearFieldLoad.I_LL_FORCE_Y_SECOND);
                    smxLineLoad.Fz2 = rec3D.GetValue((short)ELinearFieldLoad.I_LL_FORCE_Z_SECOND);

                    smxLineLoad.Mx1 = rec3D.GetValue((short)ELinearFieldLoad.I_LL_MOMENT_X_FIRST);
                    smxLineLoad.My1 = rec3D.GetValue((short)ELinearFieldLoad.I_LL_MOMENT_Y_FIRST);
                    smxLineLoad.Mz1 = rec3D.GetValue((short)ELinearFieldLoad.I_LL_MOMENT_Z_FIRST);

                    smxLineLoad.Mx2 = rec3D.GetValue((short)ELinearFieldLoad.I_LL_MOMENT_X_SECOND);
                    smxLineLoad.My2 = rec3D.GetValue((short)ELinearFieldLoad.I_LL_MOMENT_Y_SECOND);
                    smxLineLoad.Mz2 = rec3D.GetValue((short)ELinearFieldLoad.I_LL_MOMENT_Z_SECOND);

                    smxLineLoad.LoadCaseId = LoadCaseSmxId;

                    int hostObj = 0;
                    // Records are searched from last to first and the first twin ends the search;
                    // Point3D.Equals compares exactly, so endpoints must match without tolerance.
                    for (int i=recMngr.Count; i>=1; i--)
                    {
                        var refInstance = recMngr.Get(i);
                        if (
                            (refInstance as RobotOM.IRobotLoadRecordCommon).IsAutoGenerated == true &&
                            refInstance.Type == IRobotLoadRecordType.I_LRT_LINEAR_3D
                            )
                        {
                            // compare to see if points match
                            var refObj = refInstance as RobotOM.RobotLoadRecordLinear3D;
                            refObj.GetPoint(1, out x3dSt, out  y3dSt, out  z3dSt);
                            var ptStart2 = new Point3D(x3dSt, y3dSt, z3dSt);

                            refObj.GetPoint(2, out x3dSt, out y3dSt, out z3dSt);
                            var ptEnd2 = new Point3D(x3dSt, y3dSt, z3dSt);

                            if(ptStart.Equals(ptStart2) && ptEnd.Equals(ptEnd2))
                            {
                                var tempRecLinObjs = refObj.Objects;
                                if (tempRecLinObjs.Count>0)
                                {
                                    // hostObj keeps the twin's first object even when no SMX panel
                                    // has that number, so the robot id uses it in either case.
                                    hostObj = tempRecLinObjs.Get(1);
                                }
                                var parentPanels = smx.Data.Panels.Where(p => int.Parse(ExternalSmxParams.GetSmxRobotId(p)) == hostObj).ToList();
                                if(parentPanels.Count <= 0)
                                {
                                    break;
                                }
                                Panel repPanel = parentPanels.First();
                                smxLineLoad.HostId = repPanel.Id;
                                break;
                            }
                        }
                    }
                                               
					smxLineLoad.Orientation = LoadOrientation.LO_GLOBAL;
                    // Mirrors the key ImportLoadsFromSmxActions builds for object-less linear 3D
                    // records, which finds the twin the same way.
                    ExternalSmxParams.SetSmxRobotId(smxLineLoad, GenerateRobotIdForLoad(hostObj, rec));

                    smx.Data.Loads.Add(smxLineLoad);
                }

            }

            void ReadUnifBarLocalLoad()
            {
                // Uniform bar loads: one uniform SMX line load per bar, from the bar's start node
                // to its end node, with the same force at both ends.
                var curvesInRec = rec.Objects;

                for (int i = 1; i <= curvesInRec.Count; i++)
                {
                    var smxLineLoad = new LineLoad();
					smxLineLoad.Fx1 = smxLineLoad.Fx2 = rec.GetValue((short)ELinearLoad.I_LL_VALUE_V);
                    smxLineLoad.Fy1 = smxLineLoad.Fy2 = rec.GetValue((short)ELinearLoad.I_LL_VALUE_P);
                    smxLineLoad.Fz1 = smxLineLoad.Fz2 = rec.GetValue((short)ELinearLoad.I_LL_VALUE_S);

                    var isOrientationLocal = rec.GetValue((short)ELinearLoad.I_LL_LOCAL_LOAD) != 0;
					smxLineLoad.Orientation = isOrientationLocal? LoadOrientation.LO_LOCAL:
						LoadOrientation.LO_GLOBAL;
                    smxLineLoad.IsUniform = true;

                    var el = Export.Structure.Bars.Get(curvesInRec.Get(i)) as RobotOM.RobotBar;

                    var barHostRef = smx.Data.Bars.Where(w => int.Parse(ExternalSmxParams.GetSmxRobotId(w)) == el.Number).First();
                    smxLineLoad.HostId = barHostRef.Id;
                    smxLineLoad.Nodes.Add(barHostRef.StartNode);
                    smxLineLoad.Nodes.Add(barHostRef.EndNode);
                    smxLineLoad.IsProjected = rec.GetValue((short)ELinearLoad.I_LL_PROJECTION) != 0;
                    smxLineLoad.LoadCaseId = LoadCaseSmxId;
					ExternalSmxParams.SetSmxRobotId(smxLineLoad, GenerateRobotIdForLoad(el.Number, rec));

                    smx.Data.Loads.Add(smxLineLoad);
                }
            }

            void ReadUnifAreaLoadContour()
            {
                var tempLoadObjs = rec.Objects;
               
                // Uniform loads on panels: one uniform SMX area load per object matching an SMX
                // panel, with the panel's first face, tessellation included, as contour. Objects
                // without a matching panel are skipped, and a record without objects gives
                // nothing.
                if (tempLoadObjs.Count > 0)
                {
                    for (int i = 1; i <= tempLoadObjs.Count; i++)
					{
						var smxAreaLoad = new AreaLoad();
						int robotId = tempLoadObjs.Get(i);
						var panelsWithSameRobotId = smx.Data.Panels.Where(p => int.Parse(ExternalSmxParams.GetSmxRobotId(p)) == robotId).ToList();
						if (panelsWithSameRobotId.Count > 0)
						{
							// It is expected to be 1, but just in case we pick the first
							var repPanel = panelsWithSameRobotId.First();

							// The internal link between the structural model and the loads
							// is to be directed to the framing element
							smxAreaLoad.HostId = repPanel.Id;

							smxAreaLoad.Fx1 = rec.GetValue((short)EArealLoad.I_LL_GLOBAL_FORCE_X_V);
							smxAreaLoad.Fy1 = rec.GetValue((short)EArealLoad.I_LL_GLOBAL_FORCE_Y_V);
							smxAreaLoad.Fz1 = rec.GetValue((short)EArealLoad.I_LL_GLOBAL_FORCE_Z_V);
							smxAreaLoad.IsUniform = true;

							// Read from the linear-load index, the one UpdateRsaAreaLoadHosted
							// writes for uniform records.
							var isOrientationLocal = rec.GetValue((short)ELinearLoad.I_LL_LOCAL_LOAD) != 0;
							smxAreaLoad.Orientation = isOrientationLocal ? LoadOrientation.LO_LOCAL:
								LoadOrientation.LO_GLOBAL;
							// Generate contour
							foreach (int contPnts in
								repPanel.Faces.First().GetNodesWithTessellation())
							{
								smxAreaLoad.Contour.Nodes.Add(contPnts);
							}

							smxAreaLoad.LoadCaseId = LoadCaseSmxId;
							ExternalSmxParams.SetSmxRobotId(smxAreaLoad, GenerateRobotIdForLoad(robotId, rec));

							smx.Data.Loads.Add(smxAreaLoad);
						}
                    }
                }

            }

            void ReadUnifArea3NContour()
            { 
                // In-contour loads: one SMX area load per object, or a single one when the record
                // has no objects. A contour needs more than two points, otherwise no load is made.
                // The number of load points, one to three, decides which force triples are read
                // and whether the load is uniform.
                var tempLoadObjs = rec.Objects;
                var rsaLoadRec = rec as RobotLoadRecordInContour;

                if (tempLoadObjs.Count > 0)
                {
                    for (int i = 1; i <= tempLoadObjs.Count; i++)
                    {						
						var smxAreaLoad = new AreaLoad();
						var robotId = tempLoadObjs.Get(i);
						var panelsWithSameRobotId = smx.Data.Panels.Where(p => int.Parse(ExternalSmxParams.GetSmxRobotId(p)) == robotId).ToList();
						if (panelsWithSameRobotId.Count > 0)
						{
							// It is expected to be 1, but just in case we pick the first
							var repPanel = panelsWithSameRobotId.First();

							// The internal link between the structural model and the loads
							// is to be directed to the framing element
							smxAreaLoad.HostId = repPanel.Id;
						}
						// rsaLoadRec was already as-cast from rec, so this test fails only when
						// rec is not an in-contour record.
						if (rsaLoadRec is RobotOM.RobotLoadRecordInContour rec3dCont)
						{
							var numContPoints = (int)rec3dCont.GetValue((short)EArealLoad.I_LL_COUNT_POINTS_V);
							if (numContPoints > 2)
							{
								Point3D ptCont;
								for (int j = 1; j <= numContPoints; j++)
								{
									ptCont = new Point3D();
									rec3dCont.GetContourPoint(j, out double xCoord, out double yCoord, out double zCoord);
									ptCont.X = xCoord;
									ptCont.Y = yCoord;
									ptCont.Z = zCoord;

									var contourNodeId = smx.Data.EnsureNode(ptCont).Id;
									smxAreaLoad.Contour.Nodes.Add(contourNodeId);
								}

								smxAreaLoad.LoadCaseId = LoadCaseSmxId;

								// Reading of Point0, Point1, Point2 for the planar load unifArea

								short numberOfLoadPoints = 1;

								rec3dCont.GetPoint(1, out double ptLoadX, out double ptLoadY, out double ptLoadZ);

								var ptALd = new Point3D(ptLoadX, ptLoadY, ptLoadZ);

								// A non-zero return from GetPoint for point 2 or 3 counts it as a
								// load point. Example: two points give Fx1 from the V slot and Fx2
								// and Fx3 from the P slot; a third point takes Fx3 from the S
								// slot.
								if (rec3dCont.GetPoint(2, out ptLoadX, out ptLoadY, out ptLoadZ) != 0)
									numberOfLoadPoints += 1;

								var ptBLd = new Point3D(ptLoadX, ptLoadY, ptLoadZ);

								if (rec3dCont.GetPoint(3, out ptLoadX, out ptLoadY, out ptLoadZ) != 0)
									numberOfLoadPoints += 1;

								var ptCLd = new Point3D(ptLoadX, ptLoadY, ptLoadZ);

								smxAreaLoad.Fx1 = smxAreaLoad.Fx2 = smxAreaLoad.Fx3 = 
									rec.GetValue((short)EArealLoad.I_LL_GLOBAL_FORCE_X_V);
								smxAreaLoad.Fy1 = smxAreaLoad.Fy2 = smxAreaLoad.Fy3 =
									 rec.GetValue((short)EArealLoad.I_LL_GLOBAL_FORCE_Y_V);
								smxAreaLoad.Fz1 = smxAreaLoad.Fz2 = smxAreaLoad.Fz3 = 
									rec.GetValue((short)EArealLoad.I_LL_GLOBAL_FORCE_Z_V);

								smxAreaLoad.IsUniform = true;

								if (numberOfLoadPoints > 1)
								{
									smxAreaLoad.Fx2 = smxAreaLoad.Fx3 = 
										rec.GetValue((short)EArealLoad.I_LL_GLOBAL_FORCE_X_P);
									smxAreaLoad.Fy2 = smxAreaLoad.Fy3 = 
										rec.GetValue((short)EArealLoad.I_LL_GLOBAL_FORCE_Y_P);
									smxAreaLoad.Fz2 = smxAreaLoad.Fz3 = 
										rec.GetValue((short)EArealLoad.I_LL_GLOBAL_FORCE_Z_P);
									smxAreaLoad.IsUniform = false;
								}

								if (numberOfLoadPoints > 2)
								{
									smxAreaLoad.Fx3 = 
										rec.GetValue((short)EArealLoad.I_LL_GLOBAL_FORCE_X_S);
									smxAreaLoad.Fy3 = 
										rec.GetValue((short)EArealLoad.I_LL_GLOBAL_FORCE_Y_S);
									smxAreaLoad.Fz3 = 
										rec.GetValue((short)EArealLoad.I_LL_GLOBAL_FORCE_Z_S);
									smxAreaLoad.IsUniform = false;
								}

								// All three nodes are created even for one load point, then from
								// the coordinates GetPoint last wrote.
								smxAreaLoad.Node1Id = smx.Data.EnsureNode(ptALd).Id;
								smxAreaLoad.Node2Id = smx.Data.EnsureNode(ptBLd).Id;
								smxAreaLoad.Node3Id = smx.Data.EnsureNode(ptCLd).Id;

								var localOrientationFlag = 
									rec.GetValue((short)EArealLoad.I_LL_LOCAL_LOAD);
								var localOrientationBool = localOrientationFlag == 0d ? false : true;

								// Index -1 is the hosted flag written by UpdateRsaAreaLoadInCont.
								var hostedFlag = rec.GetValue((short)(-1));
								
								smxAreaLoad.Orientation = localOrientationBool ? LoadOrientation.LO_LOCAL:
									LoadOrientation.LO_GLOBAL;

								string strObj = "0";
								// Flag 0 puts the record's object list as text into the robot id;
								// otherwise the object's number is used.
								if (hostedFlag == 0)
								{
									strObj = rec.Objects.ToText();
									ExternalSmxParams.SetSmxRobotId(smxAreaLoad, GenerateRobotIdForLoad(strObj, rec));
								}
								else
								{
									ExternalSmxParams.SetSmxRobotId(smxAreaLoad, GenerateRobotIdForLoad(robotId, rec));
								}

								smx.Data.Loads.Add(smxAreaLoad);
							}
						}

					}
                }
                else
                {
					// Without objects the load gets a host id only when the hosted flag is 0.
					var smxAreaLoad = new AreaLoad();
					if (rsaLoadRec is RobotOM.RobotLoadRecordInContour rec3dCont)
					{
						var numContPoints = (int)rec3dCont.GetValue((short)EArealLoad.I_LL_COUNT_POINTS_V);
						if (numContPoints > 2)
						{
							Point3D ptCont;
							for (int i = 1; i <= numContPoints; i++)
							{
								ptCont = new Point3D();
								rec3dCont.GetContourPoint(i, out double xCoord, out double yCoord, out double zCoord);
								ptCont.X = xCoord;
								ptCont.Y = yCoord;
								ptCont.Z = zCoord;

								var contourNodeId = smx.Data.EnsureNode(ptCont).Id;
								smxAreaLoad.Contour.Nodes.Add(contourNodeId);
							}

							smxAreaLoad.LoadCaseId = LoadCaseSmxId;

							// Reading of Point0, Point1, Point2 for the planar load unifArea

							short numberOfLoadPoints = 1;

							rec3dCont.GetPoint(1, out double ptLoadX, out double ptLoadY, out double ptLoadZ);
							var ptALd = new Point3D(ptLoadX, ptLoadY, ptLoadZ);

							if (rec3dCont.GetPoint(2, out ptLoadX, out ptLoadY, out ptLoadZ) != 0)
								numberOfLoadPoints += 1;

							var ptBLd = new Point3D(ptLoadX, ptLoadY, ptLoadZ);

							if (rec3dCont.GetPoint(3, out ptLoadX, out ptLoadY, out ptLoadZ) != 0)
								numberOfLoadPoints += 1;

							var ptCLd = new Point3D(ptLoadX, ptLoadY, ptLoadZ);

							smxAreaLoad.Fx1 = smxAreaLoad.Fx2 = smxAreaLoad.Fx3 =
								rec.GetValue((short)EArealLoad.I_LL_GLOBAL_FORCE_X_V);
							smxAreaLoad.Fy1 = smxAreaLoad.Fy2 = smxAreaLoad.Fy3 =
								 rec.GetValue((short)EArealLoad.I_LL_GLOBAL_FORCE_Y_V);
							smxAreaLoad.Fz1 = smxAreaLoad.Fz2 = smxAreaLoad.Fz3 =
								rec.GetValue((short)EArealLoad.I_LL_GLOBAL_FORCE_Z_V);

							smxAreaLoad.IsUniform = true;

							if (numberOfLoadPoints > 1)
							{
								smxAreaLoad.Fx2 = smxAreaLoad.Fx3 =
									rec.GetValue((short)EArealLoad.I_LL_GLOBAL_FORCE_X_P);
								smxAreaLoad.Fy2 = smxAreaLoad.Fy3 =
									rec.GetValue((short)EArealLoad.I_LL_GLOBAL_FORCE_Y_P);
								smxAreaLoad.Fz2 = smxAreaLoad.Fz3 =
									rec.GetValue((short)EArealLoad.I_LL_GLOBAL_FORCE_Z_P);
								smxAreaLoad.IsUniform = false;
							}

							if (numberOfLoadPoints > 2)
							{
								smxAreaLoad.Fx3 =
									rec.GetValue((short)EArealLoad.I_LL_GLOBAL_FORCE_X_S);
								smxAreaLoad.Fy3 =
									rec.GetValue((short)EArealLoad.I_LL_GLOBAL_FORCE_Y_S);
								smxAreaLoad.Fz3 =
									rec.GetValue((short)EArealLoad.I_LL_GLOBAL_FORCE_Z_S);
								smxAreaLoad.IsUniform = false;
							}

							smxAreaLoad.Node1Id = smx.Data.EnsureNode(ptALd).Id;
							smxAreaLoad.Node2Id = smx.Data.EnsureNode(ptBLd).Id;
							smxAreaLoad.Node3Id = smx.Data.EnsureNode(ptCLd).Id;

							var localOrientationFlag =
								rec.GetValue((short)EArealLoad.I_LL_LOCAL_LOAD);
							var localOrientationBool = localOrientationFlag == 0d ? false : true;

							var hostedFlag = rec.GetValue((short)(-1));

							smxAreaLoad.Orientation = smxAreaLoad.Orientation = localOrientationBool ? LoadOrientation.LO_LOCAL :
								LoadOrientation.LO_GLOBAL;

							string strObj = "0";
							// Flag 0 marks a free load; HostId -2 makes UpdateRsaAreaLoadInCont
							// write the flag as 0 again on import.
							if (hostedFlag == 0)
							{
								// We need to import a free load, because is NOT hosted on a panel
								strObj = rec.Objects.Count > 0 ? rec.Objects.ToText() : "0";
								smxAreaLoad.HostId = -2;
							}

							ExternalSmxParams.SetSmxRobotId(smxAreaLoad, GenerateRobotIdForLoad(strObj, rec));
							smx.Data.Loads.Add(smxAreaLoad);
						}
					}
				}
            }


        }


		/// <summary>
		/// Rejects only loads whose six components are all exactly zero; any non-zero value passes.
		/// </summary>
		private bool IsPointLoadOK(PointLoad load)
		{
			if(load.Fx == 0.0 && load.Fy == 0.0 && load.Fz == 0.0 &&
					load.Mx == 0.0 && load.My == 0.0 && load.Mz == 0.0)
			{
				return false;
			}
			return true;
		}
		/// <summary>
		/// Convenience overloads: without a part number the part is 0.
		/// </summary>
		private static string GenerateRobotIdForLoad(long robotHostId, RobotOM.IRobotLoadRecord rec)
		{
			return GenerateRobotIdForLoad(robotHostId.ToString(), rec, 0);
		}
        private static string GenerateRobotIdForLoad(string robotHostId, RobotOM.IRobotLoadRecord rec)
        {
            return GenerateRobotIdForLoad(robotHostId, rec, 0);
        }
        private static string GenerateRobotIdForLoad(int robotHostId, RobotOM.IRobotLoadRecord rec, int part)
		{
			return GenerateRobotIdForLoad(robotHostId.ToString(), rec, part);
		}
		/// <summary>
		/// Builds lo:s&lt;host&gt;:t&lt;type&gt;:n&lt;unique id&gt;:p&lt;part&gt;. The unique id
		/// comes from the first of the four record interfaces the record implements, or 0 when it
		/// implements none. Example: host 12, a type converting to T, unique id 345 and part 1 give
		/// lo:s12:tT:n345:p1.
		/// </summary>
		private static string GenerateRobotIdForLoad(string robotHostId, RobotOM.IRobotLoadRecord rec, int part)
		{
			int uniqueId = 0;
			if(rec is RobotOM.IRobotLoadRecordInContour)
			{
				uniqueId = ((RobotOM.IRobotLoadRecordInContour)rec).UniqueId;
			} else if (rec is RobotOM.IRobotLoadRecordLinear3D)
			{
				uniqueId = ((RobotOM.IRobotLoadRecordLinear3D)rec).UniqueId;
			}
			else if (rec is RobotOM.IRobotLoadRecord2)
			{
				uniqueId = ((RobotOM.IRobotLoadRecord2)rec).UniqueId;
			}
			else if (rec is RobotOM.IRobotLoadRecordIn3Points)
			{
				uniqueId = ((RobotOM.IRobotLoadRecordIn3Points)rec).UniqueId;
            }


            return "lo:s" + robotHostId + ":t" + ((int)rec.Type).ToString() + ":n" + (uniqueId).ToString() + ":p" + part;
		}

		/// <summary>
		/// Exports all loads. Cases and combinations come first, because each record's SMX case id
		/// is looked up by Robot case number; then every record of every simple case goes through
		/// CreateSMXLoad. Unsupported record types raise one warning per case, and an exception on
		/// a record sends an empty export message before the next record is tried.
		/// </summary>
		internal void ExportLoadsToSmx()
		{
			var sessionData = Export.SessionData;
			var smx = Export.SmxOutput;
			var rsaStruct = Export.Structure;

			CreateSMXLoadCases(sessionData, smx);

			var rsaSimpleLoads = rsaStruct.Cases.GetAll();

			MessageStartElementsProcess(typeof(Load), rsaSimpleLoads.Count);

			// Loop "i" is over every RSA Case
			for (int i = 1; i <= rsaSimpleLoads.Count; i++)
			{
				// Since there are simple load cases and load combinations, then
				// an index has to be used
				var commonRsaCase = (RobotOM.IRobotCase)rsaSimpleLoads.Get(i);

				// ?. and ?? keep the progress message going when the slot is null.
				MessageProcessElement(typeof(Load), commonRsaCase?.Number.ToString() ?? "");

				// Combinations are skipped here; only simple cases carry load records.
				if (commonRsaCase as RobotSimpleCase != null) { 
					long rsaCaseNumber = commonRsaCase.Number;
					var rsaLoadCase = commonRsaCase as RobotSimpleCase;

					// The SmxLoad Case reference is required for the mapping and
					// for the loads to be included in the load case
					long smxLoadCaseId = sessionData.LoadCasesIdMap.ByNativeId[rsaCaseNumber].SmxId;

					// Loop "j" is over every load method on that RSA Case
					var rsaLoads = rsaLoadCase.Records;
					// Reset per case, so each case containing an unsupported record warns once.
					var dontShowUnknownLoadtype = false;
					for (int j = 1; j <= rsaLoads.Count; j++)
					{
						try
						{
							var rec = rsaLoads.Get(j);

							// Dead loads pass this test, but CreateSMXLoad has no reader for them,
							// so they are neither exported nor warned about.
							if (IsLoadTypeSupportedInSmx(rec.Type))
                            {
								CreateSMXLoad(sessionData, smx, smxLoadCaseId, rsaCaseNumber, rec, rsaLoads);

							} else if(!dontShowUnknownLoadtype)
							{
								dontShowUnknownLoadtype = true;
								var unKnownLoad = new ExportMessage();
								unKnownLoad.Type = Message.MessageType.Warning;
								unKnownLoad.ExportMessageContent = ExportMessage.ExportMessageType.INCOMPATIBLE_ELEMENT_TYPE;
								unKnownLoad.Table = ETable.ETABLE_LOAD;
								_strategy.Observer.Message(unKnownLoad);
							}
						}
						catch (Exception)
						{
							_strategy.Observer.Message(new ExportMessage());
						}
					}
				}
			}

			MessageEndElementsProcess(typeof(Load));
		}

        /// <summary>
        /// Applies the plan's load case actions inside one multi-operation, sorted by the enum
        /// value of the action kind. Updates and deletes recover the Robot case number from the
        /// base entity's lca: id; a missing or malformed id makes Value throw, which goes to
        /// HandleImportException like any other failure, and the next action still runs.
        /// </summary>
        internal void ImportLoadCasesFromSmxActions(TransferPlan plan)
        {
            var sessionData = Import.SessionData;

            var loadCaseActions = plan.Actions.Where(a => a.AffectedTable == ETable.ETABLE_LOADCASE).OrderBy(c => c.Kind).ToList();

            MessageStartElementsProcess(typeof(SMX.Core.Schema.LoadCase), loadCaseActions.Count());

            Import.Structure.Cases.BeginMultiOperation();

            foreach (var action in loadCaseActions)
            {
                MessageProcessElement(typeof(LoadCase), "");

                try
                {
                    switch (action.Kind)
                    {
                        case TransferAction.ActionKind.INSERT:
                            {
                                var incomingObject = (SMX.Core.Schema.LoadCase)plan.getIncomingEntity(action);

                                CreateRsaLoadCase(sessionData, incomingObject);
                            }
                            break;
                        case TransferAction.ActionKind.UPDATE:
                            {
                                var rsaCaseNumber = DecodeCaseNumberFromRobotId(plan.getBaseEntityNativeId(action)).Value;
                                var incomingObject = (SMX.Core.Schema.LoadCase)plan.getIncomingEntity(action);

                                UpdateRsaLoadCase(sessionData, rsaCaseNumber, incomingObject);
                            }
                            break;
                        case TransferAction.ActionKind.DELETE:
                            {
                                var rsaCaseNumber = DecodeCaseNumberFromRobotId(plan.getBaseEntityNativeId(action)).Value;

                                Import.Structure.Cases.Delete(rsaCaseNumber);

                                // Removing the number from LoadCasesIdMap stops later lookups from
                                // resolving to the deleted case.
                                sessionData.LoadCasesIdMap.RemovElementOfNativeId(rsaCaseNumber);
                            }
                            break;
                    }

                }
                catch (Exception ex)
                {
                    Import.HandleImportException(plan, action, ex);
                }
            }

            Import.Structure.Cases.EndMultiOperation();
            MessageEndElementsProcess(typeof(LoadCase));
        }

        /// <summary>
        /// Applies combination actions the same way. Inserts whose names end with the
        /// code-combination suffix are skipped, so combinations exported from Robot code
        /// combinations are not recreated. Each insert is filled right after creation, unlike
        /// CreateRsaLoadCases, so its components must already be in LoadCasesIdMap; a missing one
        /// throws and goes to HandleImportException.
        /// </summary>
        internal void ImportLoadCasesCombFromSmxActions(TransferPlan plan)
		{
			var sessionData = Import.SessionData;

			var loadCaseCombActions = plan.Actions.Where(a => a.AffectedTable == ETable.ETABLE_LOADCASECOMB).OrderBy(c => c.Kind).ToList();

			MessageStartElementsProcess(typeof(SMX.Core.Schema.LoadCombination), loadCaseCombActions.Count());

			Import.Structure.Cases.BeginMultiOperation();

			foreach (var action in loadCaseCombActions)
			{
				MessageProcessElement(typeof(LoadCombination), "");

                try
                {
                    switch (action.Kind)
                    {
                        case TransferAction.ActionKind.INSERT:
                            {
                                var lcInsert = (SMX.Core.Schema.LoadCombination)plan.getIncomingEntity(action);
				                if (!lcInsert.Name.EndsWith(RSA_CODE_COMBINATION_SUFFIX))
				                {
					                CreateEmptyRsaLoadCombination(sessionData, lcInsert);
					                FillRsaLoadCombination(sessionData, lcInsert);
				                }
                            }
                            break;
                        case TransferAction.ActionKind.UPDATE:
                            {
                                var rsaCombNumber = DecodeCaseCombNumberFromRobotId(plan.getBaseEntityNativeId(action)).Value;
                                var incomingObject = (SMX.Core.Schema.LoadCombination)plan.getIncomingEntity(action);

                                UpdateRsaLoadComb(sessionData, rsaCombNumber, incomingObject);
                            }
                            break;
                        case TransferAction.ActionKind.DELETE:
                            {
                                var targetobjAddress = plan.getBaseEntityNativeId(action);

                                // Deletion is skipped without an error when the base entity has no
                                // id or the id does not decode.
                                if (!string.IsNullOrEmpty(targetobjAddress))
                                {
                                    int? targetobjId = DecodeCaseCombNumberFromRobotId(targetobjAddress);

                                    if (targetobjId.HasValue)
                                    {
                                        Import.Structure.Cases.Delete(targetobjId.Value);

                                        sessionData.LoadCasesIdMap.RemovElementOfNativeId(targetobjId.Value);
                                    }
                                }
                            }
                            break;
                    }
                }
                catch (Exception ex) {
                    Import.HandleImportException(plan, action, ex);
                }
			}

			Import.Structure.Cases.EndMultiOperation();
			MessageEndElementsProcess(typeof(SMX.Core.Schema.LoadCombination));
		}

		/// <summary>
		/// Ten record types count as supported; dead loads are among them although CreateSMXLoad
		/// has no reader for them.
		/// </summary>
		private bool IsLoadTypeSupportedInSmx(RobotOM.IRobotLoadRecordType t)
		{
			if( t == RobotOM.IRobotLoadRecordType.I_LRT_NODE_FORCE_IN_POINT ||
				t == RobotOM.IRobotLoadRecordType.I_LRT_BAR_FORCE_CONCENTRATED ||
				t == RobotOM.IRobotLoadRecordType.I_LRT_NODE_FORCE ||
				t == RobotOM.IRobotLoadRecordType.I_LRT_DEAD ||
				t == RobotOM.IRobotLoadRecordType.I_LRT_LINEAR_3D ||
				t == RobotOM.IRobotLoadRecordType.I_LRT_BAR_UNIFORM ||
				t == RobotOM.IRobotLoadRecordType.I_LRT_BAR_MOMENT_DISTRIBUTED ||
				t == RobotOM.IRobotLoadRecordType.I_LRT_BAR_TRAPEZOIDALE ||
				t == RobotOM.IRobotLoadRecordType.I_LRT_UNIFORM ||
				t == RobotOM.IRobotLoadRecordType.I_LRT_IN_CONTOUR
				)
			{
				return true;
			}
			return false;
		}

		/// <summary>
		/// Applies load actions by first indexing existing Robot records under the robot id strings
		/// export gives them, then running deletes, updates and inserts in that order. Each id maps
		/// to the case number and 1-based record index. While indexing, trapezoidal records with
		/// other than two points and records on several objects, dead loads excepted, are deleted
		/// from Robot.
		/// </summary>
		internal void ImportLoadsFromSmxActions(Autodesk.SMX.Core.TransferPlan plan)
		{

			Dictionary<string, Tuple<int, int>> mapExistingLoadRobotId2CaseAndRecord = new Dictionary<string, Tuple<int,int>>();

			// Needed to find the rsa load equivalent to smx load
			var rsaSimpleLoads = Import.Structure.Cases.GetAll();
			
			for (int caseNum = 1; caseNum <= rsaSimpleLoads.Count; caseNum++)
			{
				var rsaLoadCase = rsaSimpleLoads.Get(caseNum) as RobotOM.IRobotSimpleCase;

				if (rsaLoadCase != null)
				{
                    var loads = rsaLoadCase.Records;
                    // X is the live record count and shrinks when a record is deleted during the
                    // scan.
                    var X = loads.Count;
                    for (int recordNum = 1; recordNum <= X; recordNum++)
                    {

                        var rec = loads.Get(recordNum);
                        
						// if load is of supported type and not autogenerated, add
						if (
                            IsLoadTypeSupportedInSmx(rec.Type) &&
                            (rec as RobotOM.IRobotLoadRecordCommon).IsAutoGenerated == false
                            )
						{
							// Only supported, non-generated records are indexed; a later record
							// with the same key replaces the earlier entry because the indexer
							// assigns.
							var pair = new Tuple<int, int>(rsaLoadCase.Number, recordNum);
                            //the load do not have host object, get location 
                            RobotOM.RobotSelection objs = rec.Objects;
                            // No objects: the host part is the first object of a generated linear
                            // 3D twin with the same endpoints, or 0, matching the ids
                            // ReadLoadField3DLoad and the free point and area loads get.
                            if (objs.Count <= 0)
                            {
                                int freeLoadUID = 0;
                                if(rec.Type == RobotOM.IRobotLoadRecordType.I_LRT_LINEAR_3D)
                                {
                                    var pt0 = 0.0;
                                    var pt1 = 0.0;
                                    var pt2 = 0.0;
                                    var refObjRec3D = rec as RobotOM.RobotLoadRecordLinear3D;
                                    refObjRec3D.GetPoint(1, out pt0, out  pt1, out  pt2);
                                    var ptStart = new Point3D(pt0, pt1, pt2);

                                    refObjRec3D.GetPoint(2, out pt0, out pt1, out pt2);
                                    var ptEnd = new Point3D(pt0, pt1, pt2);

                                    // compare to see if the load lies on top of a panel
                                    for (int j = X; j >= 1; j--)
                                    {
                                        var refInstance = loads.Get(j);

                                        // Records not implementing IRobotLoadRecordCommon are
                                        // skipped before IsAutoGenerated is read.
                                        if(refInstance is not RobotOM.IRobotLoadRecordCommon)
                                        {
                                            continue;
                                        }

                                        if ((refInstance as RobotOM.IRobotLoadRecordCommon).IsAutoGenerated == true &&
                                            refInstance.Type == RobotOM.IRobotLoadRecordType.I_LRT_LINEAR_3D)
                                        {
                                            refObjRec3D = refInstance as RobotOM.RobotLoadRecordLinear3D;
                                            refObjRec3D.GetPoint(1, out pt0, out pt1, out pt2);
                                            var ptStart2 = new Point3D(pt0, pt1, pt2);

                                            refObjRec3D.GetPoint(2, out pt0, out pt1, out pt2);
                                            var ptEnd2 = new Point3D(pt0, pt1, pt2);

                                            if (ptStart.Equals(ptStart2) && ptEnd.Equals(ptEnd2))
                                            {
                                                var tempRecLinObjs = refObjRec3D.Objects;
                                                if (tempRecLinObjs.Count > 0)
                                                {
                                                    freeLoadUID = tempRecLinObjs.Get(1);
                                                }
                                                break;
                                            }
                                        }
                                    }
                                }
                                var rsaFreeloadUID = GenerateRobotIdForLoad(freeLoadUID, rec);
                                mapExistingLoadRobotId2CaseAndRecord[rsaFreeloadUID] = pair;
                            }
                            else if(objs.Count == 1)
                            {
                                if (rec.Type == RobotOM.IRobotLoadRecordType.I_LRT_BAR_TRAPEZOIDALE)
                                {
                                    if((rec as RobotOM.IRobotLoadRecordBarTrapezoidal).PointCount == 2)
                                    {
                                        // Two-point trapezoidal records are keyed with part 1, the
                                        // form ReadUnifBarGlobLoad and CreateModifyRsaLineLoad
                                        // give them.
                                        var rsaBarHostObjUID = GenerateRobotIdForLoad(objs.Get(1), rec, 1);
                                        mapExistingLoadRobotId2CaseAndRecord[rsaBarHostObjUID] = pair;
                                    }
                                    else
                                    {
                                        // trapezoidal loads with more than 2 loading points are not supported
                                        loads.Delete(recordNum--);
                                        // Deleting shifts later records down one place; recordNum
                                        // was stepped back and X is reduced so the record moved
                                        // into this slot is examined next. Example: deleting
                                        // record 3 of 5 makes old record 4 the new record 3.
                                        X--;
                                    }
                                }
                                else
								{
									// Other single-object records use the object number as host
									// with part 0.
									var rsaBarHostObjUID = GenerateRobotIdForLoad(objs.Get(1), rec);
									mapExistingLoadRobotId2CaseAndRecord[rsaBarHostObjUID] = pair;
								}
                            } else {
								// A dead load on several objects stays in Robot but is not
								// indexed.
								if (rec.Type != RobotOM.IRobotLoadRecordType.I_LRT_DEAD)
								{
                                    // loads on several objects are not supported, except dead loads
                                    loads.Delete(recordNum--);
                                    X--;
                                }
							}
						}
                    }

                }
            }

			// Process actions

			var loadInsertAct = plan.Actions.Where(a => a.AffectedTable == ETable.ETABLE_LOAD && a.Kind == TransferAction.ActionKind.INSERT).ToList();
			var loadUpdateAct = plan.Actions.Where(a => a.AffectedTable == ETable.ETABLE_LOAD && a.Kind == TransferAction.ActionKind.UPDATE).ToList();
			var loadDeletAct = plan.Actions.Where(a => a.AffectedTable == ETable.ETABLE_LOAD && a.Kind == TransferAction.ActionKind.DELETE).ToList();

			MessageStartElementsProcess(typeof(Autodesk.SMX.Core.Schema.Load), loadInsertAct.Count + loadUpdateAct.Count + loadDeletAct.Count);

			// Deletes run first and correct the stored indices, updates then use the corrected
			// indices, and inserts run last without using the index.
			foreach (var action in loadDeletAct)
			{
				try
				{
					DeleteLoadFromSmxAction(plan, action, mapExistingLoadRobotId2CaseAndRecord);
				}
				catch (Exception ex)
				{
					Import.HandleImportException(plan, action, ex);					
				}
			}

			foreach (var action in loadUpdateAct)
			{
				try
				{
					UpdateLoadFromSmxAction(plan, action, mapExistingLoadRobotId2CaseAndRecord);
				}
				catch (Exception ex)
				{
					Import.HandleImportException(plan, action, ex);
				}
			}

			foreach (var action in loadInsertAct)
			{
				try
				{
					InsertLoadFromSmxAction(plan, action);
				}
				catch (Exception ex)
				{
					Import.HandleImportException(plan, action, ex);
				}
			}				

			MessageEndElementsProcess(typeof(Autodesk.SMX.Core.Schema.Load));
		}

		/// <summary>
		/// Deletes the Robot record behind a base load's robot id and keeps the index consistent.
		/// An id not in the index makes the lookup throw, which the caller reports. After deleting,
		/// each indexed record of the same case with a higher index moves down one. Example: a case
		/// indexed at 2, 5 and 7; deleting 5 turns 7 into 6 and leaves 2.
		/// </summary>
		private void DeleteLoadFromSmxAction(Autodesk.SMX.Core.TransferPlan plan,
			Autodesk.SMX.Core.TransferAction action, 
			Dictionary<string, Tuple<int, int>> mapExistingLoadRobotId2Record)
		{
			MessageProcessElement(typeof(Load), "");

			var robId = plan.getBaseEntityNativeId(action);

			var cnLoadPairRef = mapExistingLoadRobotId2Record[robId];

			var simpCaseRef = Import.Structure.Cases.Get(cnLoadPairRef.Item1) as RobotOM.IRobotSimpleCase;

			// Records.Delete takes the 1-based index stored in the index.
			simpCaseRef.Records.Delete(cnLoadPairRef.Item2);

			// Remove element from mapExistingLoadRobotId2Record
			mapExistingLoadRobotId2Record.Remove(robId);

			// Decrement 
			var mapIterator = new List<string>(mapExistingLoadRobotId2Record.Keys);
			// Keys are copied first because values are replaced inside the loop.
			foreach (var k in mapIterator)
			{
				var v = mapExistingLoadRobotId2Record[k];
				if (v.Item1 == cnLoadPairRef.Item1 && v.Item2 > cnLoadPairRef.Item2)
				{
					mapExistingLoadRobotId2Record[k] =
						new Tuple<int, int>(v.Item1, v.Item2 - 1);
				}
			}
		}
		/// <summary>
		/// Refills the indexed record for an updated load according to its SMX type and keeps the
		/// base robot id on the incoming load. A load whose id is not indexed, for example one
		/// whose record was removed while indexing, is inserted as new instead.
		/// </summary>
		private void UpdateLoadFromSmxAction(Autodesk.SMX.Core.TransferPlan plan, 
			Autodesk.SMX.Core.TransferAction action,
			Dictionary<string, Tuple<int, int>> mapExistingLoadRobotId2Record)
		{
			MessageProcessElement(typeof(Load), "");

			var robId = plan.getBaseEntityNativeId(action);
			var incoming = (Autodesk.SMX.Core.Schema.Load)plan.getIncomingEntity(action);
			var baseObject = (Autodesk.SMX.Core.Schema.Load)plan.getBaseEntity(action);

			var smx = Import.SmxInput.Data;

			var sessionData = Import.SessionData;

			if (mapExistingLoadRobotId2Record.ContainsKey(robId))
			{
				var cnLoadPairRef = mapExistingLoadRobotId2Record[robId];

				// Case number and record index as indexed, adjusted by any deletes that ran
				// before.
				var simpCaseRef = Import.Structure.Cases.Get(cnLoadPairRef.Item1) as RobotOM.RobotSimpleCase;

				if (incoming is PointLoad)
				{
					var recRef = simpCaseRef.Records.Get(cnLoadPairRef.Item2) as RobotLoadRecord;
					UpdateRsaPointLoad(sessionData, smx, recRef, incoming as PointLoad);
				}
                else if (incoming is LineLoad)
                {
                    var recRef = simpCaseRef.Records.Get(cnLoadPairRef.Item2);
                    UpdateRsaLineLoad(sessionData, smx, recRef, simpCaseRef, incoming as LineLoad);

                }
                else if (incoming is AreaLoad)
                {
                    var recRef = simpCaseRef.Records.Get(cnLoadPairRef.Item2);
                    UpdateRsaAreaLoad(sessionData, smx, recRef, simpCaseRef, incoming as AreaLoad);
                }
                // Reassigns the base robot id to the incoming load, replacing any id the update
                // helpers set.
                ExternalSmxParams.SetSmxRobotId(incoming, robId);

			} else
			{
				InsertLoadFromSmxAction(plan, action);
			}
		}

		/// <summary>
		/// Creates Robot records for a new load in the case mapped from its SMX case; load cases
		/// must be imported first so LoadCasesIdMap holds the entry. The as-cast gives null for a
		/// case that is not simple.
		/// </summary>
		private void InsertLoadFromSmxAction(Autodesk.SMX.Core.TransferPlan plan, 
			Autodesk.SMX.Core.TransferAction action)
		{
			MessageProcessElement(typeof(Load), "");

			var load = (Autodesk.SMX.Core.Schema.Load)plan.getIncomingEntity(action);

			var sessionData = Import.SessionData;
			var rsaStruct = Import.Structure;
			var smx = Import.SmxInput.Data;

			var smxLoadCase = smx.LoadCasesById[load.LoadCaseId];
			var rsaLoadCaseId = Convert.ToInt32(sessionData.LoadCasesIdMap.BySmxId[smxLoadCase.Id].NativeId);

			var rsaLoadCase = rsaStruct.Cases.Get(rsaLoadCaseId) as RobotSimpleCase;

			if (load is PointLoad)
			{
                CreateRsaPointLoad(sessionData, smx, rsaLoadCase, (PointLoad)load);
            }
			else if (load is LineLoad)
			{
				CreateRsaLineLoad(sessionData, smx, rsaLoadCase, (LineLoad)load);
			}
			else if (load is AreaLoad)
			{
				CreateRsaAreaLoad(sessionData, smx, rsaLoadCase, (AreaLoad)load);
			}
		}
		#endregion
	}
}
