/*
 * Converts materials in both directions between SMX model materials and Robot material labels. A
 * session map links SMX material ids to Robot label names so each material is converted once per
 * session. On import, EnsureRsaMaterialLabel checks that map first. It then looks for an existing
 * label with the same trimmed name and material type. Only after that does it create a new label,
 * seeded from the project's default material of that type. On export, EnsureSmxMaterial looks the
 * label name up in the same map, otherwise builds an SMX material from the label data and appends
 * it to the output model.
 */
using Autodesk.SMX.Core.Schema;
using System;
using System.Collections.Generic;
using System.Linq;
using RobotOM;

namespace Autodesk.SMX.RSA.ElementUtils {
	class RobotMaterials : RobotBaseUtil {
		public RobotMaterials(SMXStrategy strategy) : base(strategy) { }

		/// <summary>
		/// Resolution order matters: a session-mapped name wins over a name match in the structure,
		/// which wins over creating a label, so repeated calls for one SMX id reuse one label. The
		/// map is written only for a found or created non-empty name. If creation returns null,
		/// null is returned and nothing is mapped, so a later call tries again. A name taken from
		/// the map is not written back.
		/// </summary>
		internal string EnsureRsaMaterialLabel(Autodesk.SMX.Core.Schema.Material smxMaterial) {
			string rsaMaterialLabelName = "";
			if (!this.GetMappedRsaMaterialFor(smxMaterial, out rsaMaterialLabelName)) {
				if (!this.FindRsaMaterialWhichMatchesSmxMaterial(smxMaterial, out rsaMaterialLabelName)) {
					rsaMaterialLabelName = this.CreateNewMaterial(smxMaterial);
				}
				if (rsaMaterialLabelName != null && rsaMaterialLabelName != "")  {
					this.SetMappedRsaMaterialFor(smxMaterial, rsaMaterialLabelName);
				}
			}
			return rsaMaterialLabelName;
		}

		/// <summary>
		/// Creates and stores a material label named after the trimmed SMX name and returns the
		/// label's name, or null when the label cannot be created. The label data is first loaded
		/// from the project's default material for the mapped type, when Robot access is available.
		/// It is then overwritten with the names, the type and the properties that the SMX type
		/// carries; any property not listed for that type keeps the loaded default.
		/// </summary>
		public string CreateNewMaterial(Autodesk.SMX.Core.Schema.Material smxMaterial) {
			RobotOM.IRobotMaterialType rsaMaterialType = this.SmxMaterialType2Rsa(smxMaterial.MaterialType);
			string normalizedSmxMaterialName = TrimMaterialNameForRsa(smxMaterial.Name);
			RobotOM.IRobotLabel rsaMaterialLabel = Import.Structure.Labels.Create(RobotOM.IRobotLabelType.I_LT_MATERIAL, TrimMaterialNameForRsa(smxMaterial.Name));
			if (rsaMaterialLabel == null) { return null; }

			RobotOM.RobotMaterialData materialDataRsa = (RobotOM.RobotMaterialData)rsaMaterialLabel.Data;
			if (Import.RobotAccess != null) {
				// Loading happens before the assignments below so that the SMX values take
				// precedence over the default pattern.
				string pattern = Import.RobotAccess.ProjectPreferences.Materials.GetDefault(rsaMaterialType);
				materialDataRsa.LoadFromDBase(pattern);
			}
			materialDataRsa.Name = normalizedSmxMaterialName;
			materialDataRsa.Nuance = normalizedSmxMaterialName;
			materialDataRsa.SecondName = normalizedSmxMaterialName;
			materialDataRsa.Type = rsaMaterialType;
			// Concrete copies the common elastic, density, RE and damping values. Steel adds RT,
			// CS and the thermal value; timber adds RT, CS and its strength set; None and Others
			// add CS only.
			if (smxMaterial.MaterialType == Autodesk.SMX.Core.Schema.MaterialType.Concrete) {
				materialDataRsa.E = smxMaterial.E;
				materialDataRsa.NU = smxMaterial.NU;
				materialDataRsa.Kirchoff = smxMaterial.KIRCHOFF;
				materialDataRsa.LX = smxMaterial.LX;
				materialDataRsa.RO = smxMaterial.RO;
				materialDataRsa.RE = smxMaterial.RE;
				materialDataRsa.DumpCoef = smxMaterial.DAMPCOEF;
			} else if (smxMaterial.MaterialType == Autodesk.SMX.Core.Schema.MaterialType.Steel) {
				materialDataRsa.E = smxMaterial.E;
				materialDataRsa.NU = smxMaterial.NU;
				materialDataRsa.Kirchoff = smxMaterial.KIRCHOFF;
				materialDataRsa.LX = smxMaterial.LX;
				materialDataRsa.RO = smxMaterial.RO;
				materialDataRsa.RE = smxMaterial.RE;
				materialDataRsa.RT = smxMaterial.RT;
				materialDataRsa.CS = smxMaterial.CS;
				materialDataRsa.DumpCoef = smxMaterial.DAMPCOEF;
				materialDataRsa.Steel_Thermal = smxMaterial.THERM;
			} else if (smxMaterial.MaterialType == Autodesk.SMX.Core.Schema.MaterialType.Timber) {
				materialDataRsa.E = smxMaterial.E;
				materialDataRsa.NU = smxMaterial.NU;
				materialDataRsa.Kirchoff = smxMaterial.KIRCHOFF;
				materialDataRsa.LX = smxMaterial.LX;
				materialDataRsa.RO = smxMaterial.RO;
				materialDataRsa.RE = smxMaterial.RE;
				materialDataRsa.RT = smxMaterial.RT;
				materialDataRsa.CS = smxMaterial.CS;
				materialDataRsa.DumpCoef = smxMaterial.DAMPCOEF;
				materialDataRsa.RE_Bending = smxMaterial.RE_BENDING;
				materialDataRsa.RE_Shear = smxMaterial.RE_SHEAR;
				materialDataRsa.RE_AxTens = smxMaterial.RE_AXTENS;
				materialDataRsa.RE_TrTens = smxMaterial.RE_TRTENS;
				materialDataRsa.RE_AxCompr = smxMaterial.RE_AXCOMP;
				materialDataRsa.RE_TrCompr = smxMaterial.RE_TRCOMPR;
				materialDataRsa.GMean = smxMaterial.GMEAN;
			} else if ((smxMaterial.MaterialType == Autodesk.SMX.Core.Schema.MaterialType.None) || (smxMaterial.MaterialType == Autodesk.SMX.Core.Schema.MaterialType.Others)) {
				materialDataRsa.E = smxMaterial.E;
				materialDataRsa.NU = smxMaterial.NU;
				materialDataRsa.Kirchoff = smxMaterial.KIRCHOFF;
				materialDataRsa.LX = smxMaterial.LX;
				materialDataRsa.RO = smxMaterial.RO;
				materialDataRsa.RE = smxMaterial.RE;
				materialDataRsa.CS = smxMaterial.CS;
				materialDataRsa.DumpCoef = smxMaterial.DAMPCOEF;
			}			

			// The edited data reaches the structure only once the label is stored; the returned
			// name is the one the label was created with, the trimmed SMX name.
			Import.Structure.Labels.Store(rsaMaterialLabel);
			return rsaMaterialLabel.Name;
		}

		/// <summary>
		/// Reads the import session's map keyed by SMX material id; EnsureSmxMaterial fills the
		/// same map during export, looking it up by Robot label name.
		/// </summary>
		private Boolean GetMappedRsaMaterialFor(Autodesk.SMX.Core.Schema.Material smxMaterial, out string rsaMaterialLabelName) {
			SessionData session = Import.SessionData;
			rsaMaterialLabelName = "";
			return session.MaterialsMap.TryGetBySmx(smxMaterial.Id, out rsaMaterialLabelName);
		}

		private void SetMappedRsaMaterialFor(Autodesk.SMX.Core.Schema.Material smxMaterial, string rsaMaterialLabelName)
		{
			Import.SessionData.MaterialsMap.AddMap(smxMaterial.Id, rsaMaterialLabelName);
		}

		/// <summary>
		/// A label matches only when its data is material data of the same Robot type and its name
		/// equals the trimmed SMX name ignoring case; the first match wins, and null with false is
		/// returned when none matches. Example: SMX "steel s235" of type Steel matches a steel
		/// label "STEEL S235" but not a concrete label of that name.
		/// </summary>
		private Boolean FindRsaMaterialWhichMatchesSmxMaterial(Autodesk.SMX.Core.Schema.Material smxMaterial, out string rsaMaterialLabelName) {
			string trimmedSmxMaterialName = TrimMaterialNameForRsa(smxMaterial.Name);
			RobotOM.IRobotMaterialType rsaWantedMaterialType = this.SmxMaterialType2Rsa(smxMaterial.MaterialType);
			IEnumerable<string> candidates = RobotBaseUtil.RobotCollection2Enumerable<RobotOM.IRobotLabel>(Import.Structure.Labels.GetMany(RobotOM.IRobotLabelType.I_LT_MATERIAL)).Where(l => ((l.Data != null) && (l.Data is RobotOM.IRobotMaterialData) && (((RobotOM.IRobotMaterialData)l.Data).Type == rsaWantedMaterialType))).Select(i => i.Name);
			rsaMaterialLabelName = candidates.FirstOrDefault(m => (string.Compare(m, trimmedSmxMaterialName, true) == 0));
			return (rsaMaterialLabelName != null);
		}

		/// <summary>
		/// None and any unlisted SMX type fall to I_MT_OTHER.
		/// </summary>
		private RobotOM.IRobotMaterialType SmxMaterialType2Rsa(Autodesk.SMX.Core.Schema.MaterialType smxMaterialType) {
			if (smxMaterialType == Autodesk.SMX.Core.Schema.MaterialType.Concrete) {
				return RobotOM.IRobotMaterialType.I_MT_CONCRETE;
			} else if (smxMaterialType == Autodesk.SMX.Core.Schema.MaterialType.Others) {
				return RobotOM.IRobotMaterialType.I_MT_OTHER;
			} else if (smxMaterialType == Autodesk.SMX.Core.Schema.MaterialType.Steel) {
				return RobotOM.IRobotMaterialType.I_MT_STEEL;
			} else if (smxMaterialType == Autodesk.SMX.Core.Schema.MaterialType.Timber) {
				return RobotOM.IRobotMaterialType.I_MT_TIMBER;
			} else {
				return RobotOM.IRobotMaterialType.I_MT_OTHER;
			}
		}
		/// <summary>
		/// Never yields None, so an SMX material of type None comes back from Robot as Others;
		/// unlisted Robot types also become Others.
		/// </summary>
		private Autodesk.SMX.Core.Schema.MaterialType RsaMaterialType2Smx(RobotOM.IRobotMaterialType rsaMaterialType) {
			if (rsaMaterialType == RobotOM.IRobotMaterialType.I_MT_CONCRETE) {
				return Autodesk.SMX.Core.Schema.MaterialType.Concrete;
			} else if (rsaMaterialType == RobotOM.IRobotMaterialType.I_MT_OTHER) {
				return Autodesk.SMX.Core.Schema.MaterialType.Others;
			} else if (rsaMaterialType == RobotOM.IRobotMaterialType.I_MT_TIMBER) {
				return Autodesk.SMX.Core.Schema.MaterialType.Timber;
			} else if (rsaMaterialType == RobotOM.IRobotMaterialType.I_MT_STEEL) {
				return Autodesk.SMX.Core.Schema.MaterialType.Steel;
			} else { return Autodesk.SMX.Core.Schema.MaterialType.Others; }
		}
		/// <summary>
		/// Names of 61 characters or fewer are returned unchanged; longer ones keep 29 characters
		/// from each end around "___". A null name throws when its Length is read.
		/// </summary>
		private static string TrimMaterialNameForRsa(string materialName) {
			int MaxMaterialNameLengthForRsa = 61;
			int materialNameLength = materialName.Length;
			if(materialNameLength <= MaxMaterialNameLengthForRsa) { return materialName; }
			// Ok. We must trim the string. Leave visible some characters at the beginning and at the end, separated by a sequence that states som important omission.
			string omissionStateString = "___";
			// (61 - 3) / 2 = 29, so the result is 29 + 3 + 29 = 61 characters. Example: a
			// 70-character name keeps characters 0-28 and 41-69.
			int leaveLen = (MaxMaterialNameLengthForRsa - omissionStateString.Length) / 2;
			string leadingStatment = materialName.Substring(0, leaveLen);
			string endingStatement = materialName.Substring(materialNameLength - leaveLen, leaveLen);
			return leadingStatment + omissionStateString + endingStatement;
		}

		/// <summary>
		/// The label's Data must be material data or the cast throws. The SMX name comes from the
		/// data's Name rather than the label name, and the properties copied per type mirror
		/// CreateNewMaterial.
		/// </summary>
		internal Autodesk.SMX.Core.Schema.Material CreateSmxMaterial(RobotOM.IRobotLabel rsaMaterialLabel) {
			Autodesk.SMX.Core.Schema.Material smxMaterial = new Autodesk.SMX.Core.Schema.Material();
			RobotOM.RobotMaterialData rsaMaterialData = (RobotOM.RobotMaterialData)rsaMaterialLabel.Data;
			smxMaterial.MaterialType = this.RsaMaterialType2Smx(rsaMaterialData.Type);
			smxMaterial.Name = rsaMaterialData.Name;

			if (smxMaterial.MaterialType == Autodesk.SMX.Core.Schema.MaterialType.Concrete) {
				smxMaterial.E = rsaMaterialData.E;
				smxMaterial.NU = rsaMaterialData.NU;
				smxMaterial.KIRCHOFF = rsaMaterialData.Kirchoff;
				smxMaterial.LX = rsaMaterialData.LX;
				smxMaterial.RO = rsaMaterialData.RO;
				smxMaterial.RE = rsaMaterialData.RE;
				smxMaterial.DAMPCOEF = rsaMaterialData.DumpCoef;
			}else if (smxMaterial.MaterialType == Autodesk.SMX.Core.Schema.MaterialType.Steel) {
					smxMaterial.E = rsaMaterialData.E;
					smxMaterial.NU = rsaMaterialData.NU;
					smxMaterial.KIRCHOFF = rsaMaterialData.Kirchoff;
					smxMaterial.LX = rsaMaterialData.LX;
					smxMaterial.RO = rsaMaterialData.RO;
					smxMaterial.RE = rsaMaterialData.RE;
					smxMaterial.RT = rsaMaterialData.RT;
					smxMaterial.CS = rsaMaterialData.CS;
					smxMaterial.DAMPCOEF = rsaMaterialData.DumpCoef;
					// Stored as its absolute value, so a negative Robot thermal value arrives
					// positive in SMX.
					smxMaterial.THERM = Math.Abs(rsaMaterialData.Steel_Thermal);
			}else if (smxMaterial.MaterialType == Autodesk.SMX.Core.Schema.MaterialType.Timber) {
					smxMaterial.E = rsaMaterialData.E;
					smxMaterial.NU = rsaMaterialData.NU;
					smxMaterial.KIRCHOFF = rsaMaterialData.Kirchoff;
					smxMaterial.LX = rsaMaterialData.LX;
					smxMaterial.RO = rsaMaterialData.RO;
					smxMaterial.RE = rsaMaterialData.RE;
					smxMaterial.RT = rsaMaterialData.RT;
					smxMaterial.CS = rsaMaterialData.CS;
					smxMaterial.DAMPCOEF = rsaMaterialData.DumpCoef;
					smxMaterial.RE_BENDING = rsaMaterialData.RE_Bending;
					smxMaterial.RE_SHEAR = rsaMaterialData.RE_Shear;
					smxMaterial.RE_AXTENS = rsaMaterialData.RE_AxTens;
					smxMaterial.RE_TRTENS = rsaMaterialData.RE_TrTens;
					smxMaterial.RE_AXCOMP = rsaMaterialData.RE_AxCompr;
					smxMaterial.RE_TRCOMPR = rsaMaterialData.RE_TrCompr;
					smxMaterial.GMEAN = rsaMaterialData.GMean;
			} else if ((smxMaterial.MaterialType == Autodesk.SMX.Core.Schema.MaterialType.None) || (smxMaterial.MaterialType == Autodesk.SMX.Core.Schema.MaterialType.Others)) {
					smxMaterial.E = rsaMaterialData.E;
					smxMaterial.NU = rsaMaterialData.NU;
					smxMaterial.KIRCHOFF = rsaMaterialData.Kirchoff;
					smxMaterial.LX = rsaMaterialData.LX;
					smxMaterial.RO = rsaMaterialData.RO;
					smxMaterial.RE = rsaMaterialData.RE;
					smxMaterial.CS = rsaMaterialData.CS;
					smxMaterial.DAMPCOEF = rsaMaterialData.DumpCoef;
			}
			return smxMaterial;
		}


		/// <summary>
		/// Returns the SMX material id for a Robot material label, adding the material to the
		/// output model the first time that label name is seen; -1 means the label has no name and
		/// nothing was added. Because the map is keyed by label name, labels sharing a name share
		/// one SMX material.
		/// </summary>
		internal long EnsureSmxMaterial(RobotOM.IRobotLabel rsaMaterialLabel) {
			if (rsaMaterialLabel.Name == "") { return (-1); }
			SessionData session = Export.SessionData;
			Autodesk.SMX.Core.Model mdl = Export.SmxOutput;

			long id;
			if (!session.MaterialsMap.TryGetByRsa(rsaMaterialLabel.Name, out id)) {
				Autodesk.SMX.Core.Schema.Material mat = this.CreateSmxMaterial(rsaMaterialLabel);
				mdl.Data.Materials.Add(mat);
				// Mapping right after Add makes later calls for the same label name return this id
				// instead of adding a duplicate.
				session.MaterialsMap.AddMap(mat.Id, rsaMaterialLabel.Name);
				id = mat.Id;
			}
			return id;
		}

	}
}
