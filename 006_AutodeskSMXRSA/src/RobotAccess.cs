/*
 * Facade over an RSA product for the SMX import and export code. It wraps the application in Robot
 * and exposes the structure, component factory, calc engine and project file operations. It also
 * keeps string parameters in an RSA external-parameter schema named SMXParametersSchema, which is
 * created on the first write. Session data and the embedded SMX model are fetched through
 * _strategy, which a derived class must assign first.
 */
using System;
using Autodesk.SMX.Core;
using Autodesk.SMX.Core.Schema;

namespace Autodesk.SMX.RSA {
	using global::REX.ContentGeneratorLT;
	using RobotOM;

	public class RobotAccess : IDisposable {
		private IGeneralRsaProduct _rsaProduct;
		/// <summary>
		/// Assigned by derived constructors such as SMXExporter's; it must be set before
		/// GetSessionDataFromParams or GetEmbededSmxFromParams is called.
		/// </summary>
		internal SMXStrategy _strategy;

		internal RobotOM.IRobotProjectPreferences ProjectPreferences {
			get {
				return _rsaProduct.ProjectPreferences;
			}
		}

		public string ExeDirectory {
			get {
				return _rsaProduct.ExeDirectory;
			}
		}

		internal RobotOM.IRobotStructure Structure {
			get {
				return _rsaProduct.Structure;
			}
		}

		internal RobotOM.IRobotComponentFactory CmpntFactory {
			get {
				return _rsaProduct.CmpntFactory;
			}
		}

		internal RobotOM.IRobotCalcEngine CalcEngine {
			get {
				return _rsaProduct.CalcEngine;
			}
		}

		internal bool SupportsRdim {
			get {
				return _rsaProduct.SupportsRdim;
			}
		}

		internal RobotAccess(RobotApplication robotApp) {
			_rsaProduct = new Robot(robotApp);
		}

		internal bool RSA_Interactive {
			get { return _rsaProduct.Interactive; }
			set { _rsaProduct.Interactive = value; }
		}

		/// <summary>
		/// Labels are cleared only after the new project exists, so the deletion acts on the fresh
		/// project's structure.
		/// </summary>
		internal void NewProject(bool clearAllRsaLabels) {
			_rsaProduct.NewProject();
			if (clearAllRsaLabels) {
				DeleteAllLabels();
			}
		}

		/// <summary>
		/// Walks every value of the IRobotLabelType enum and deletes each label name that RSA
		/// reports as available for that type.
		/// </summary>
		private void DeleteAllLabels() {
			foreach(IRobotLabelType labelType in Enum.GetValues(typeof(IRobotLabelType))) {
				foreach(string labelName in ElementUtils.RobotBaseUtil.RobotNamesArray2Enumerable(Structure.Labels.GetAvailableNames(labelType))) {
					Structure.Labels.Delete(labelType, labelName);
				}
			}
		}

		/// <summary>
		/// Returns null when the schema does not exist. Both reading and writing use index 0 of the
		/// schema, so every parameter name lives in that single slot.
		/// </summary>
		public string GetRobotParameter(string paramName) {
			string paramValue = null;
			if (Structure.ExtParams.Schemas.Exist("SMXParametersSchema")) {
				Structure.ExtParams.Schemas.GetByName("SMXParametersSchema").GetParam(0, paramName, out paramValue);
			}
			return paramValue; 
		}

		public void SetRobotParameter(string paramName, string paramValue) {
			RobotParamSchema customParamSchema;
			if (Structure.ExtParams.Schemas.Exist("SMXParametersSchema")) {
				customParamSchema = (RobotParamSchema)Structure.ExtParams.Schemas.GetByName("SMXParametersSchema");
			} else {
				customParamSchema = (RobotParamSchema)Structure.ExtParams.Schemas.Create("SMXParametersSchema");
			}
			customParamSchema.SetParam(0, paramName, paramValue);
		}

		public bool IsSMXSchema() {
			return Structure.ExtParams.Schemas.Exist("SMXParametersSchema") ? true : false;
		}

		public void RemoveSMXSchema() {
			if (Structure.ExtParams.Schemas.Exist("SMXParametersSchema")) {
				Structure.ExtParams.Schemas.RemoveByName("SMXParametersSchema");
			}
		}

		internal SessionData GetSessionDataFromParams() {
			return _strategy.GetSessionDataFromParams();
		}

		public SMX.Core.Model GetEmbededSmxFromParams() {
			return _strategy.GetEmbededSmxFromParams();
		}

		public void LoadRtd(string rtdFile) {
			_rsaProduct.LoadRtd(rtdFile);
		}

		public void SaveRtdAs(string rtdFile) {
			_rsaProduct.SaveRtdAs(rtdFile);
		}

		public virtual void Dispose() {
			_rsaProduct.Dispose();
		}

		internal string GetProgramVersion() {
			return _rsaProduct.GetProgramVersion();
		}
	}
}
