/*
 * Adapts a RobotOM application object to IGeneralRsaProduct. Most members pass straight through to
 * the wrapped application or its current project. Each property reads _robot.Project again on
 * every call, so results follow whichever project is open at the time and nothing is cached.
 * SupportsRdim is fixed to true, and Dispose releases nothing.
 */
using REX.ContentGeneratorLT;
using RobotOM;

namespace Autodesk.SMX.RSA {
	internal class Robot : IGeneralRsaProduct {
		private IRobotApplication _robot;

		public Robot(RobotApplication robotApp) {
			_robot = robotApp;
		}

		public bool SupportsRdim {
			get {
				return true;
			}
		}

		public RobotProjectPreferences ProjectPreferences {
			get {
				return _robot.Project.Preferences;
			}
		}

		public string ExeDirectory {
			get {
				return _robot.Preferences.GetDirectory(IRobotDirectory.IRD_ROBOT_EX);
			}
		}

		public IRobotStructure Structure {
			get {
				return _robot.Project.Structure;
			}
		}

		public IRobotComponentFactory CmpntFactory {
			get {
				return _robot.CmpntFactory;
			}
		}

		public IRobotCalcEngine CalcEngine {
			get {
				return _robot.Project.CalcEngine;
			}
		}

		public void NewProject() {
			_robot.Project.New(IRobotProjectType.I_PT_RYSZARD);
		}

		public void LoadRtd(string rtdFile) {
			_robot.Project.Open(rtdFile);
		}

		public void SaveRtdAs(string rtdFile) {
			_robot.Project.SaveAs(rtdFile);
		}

		/// <summary>
		/// Bridges RobotOM's integer flag to a bool: any nonzero value reads as true, and writes
		/// store 1 or 0.
		/// </summary>
		public bool Interactive {
			get { return _robot.Interactive != 0; }
			set { _robot.Interactive = value ? 1 : 0; }
		}

		public string GetProgramVersion() {
			return _robot.ProgramVersion;
		}

		public void Dispose() {
			// no action
		}
	}
}
