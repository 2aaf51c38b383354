/*
 * Wraps SMX.Core.ExternalParameters so RSA identifiers are written to and read from SMX elements
 * under one attribute name, "RobotId". Setters take either a single id string or a sequence of
 * longs. Readers return the raw string or a list of ints. SetRobotSelection marks a model
 * selection keyed by the same attribute.
 */
using System.Collections.Generic;

// ReSharper disable once CheckNamespace
namespace Autodesk.SMX.RSA {
	/// <summary>
	/// Params that are written and read to/from SMX during import/export
	/// </summary>
	public class ExternalSmxParams {
		public const string AttrNameRobotId = "RobotId";
		public const string AttrNameRobotMame = "RobotName";

		public static void SetSmxRobotIds(SMX.Core.Schema.Element smxElement, IEnumerable<long> rsaIds) {
			SMX.Core.ExternalParameters.SetSmxAttribute(smxElement, AttrNameRobotId, rsaIds);
		}

		public static void SetSmxRobotId(SMX.Core.Schema.Element smxElement, string rsaId) {
			SMX.Core.ExternalParameters.SetSmxAttribute(smxElement, AttrNameRobotId, rsaId);
		}

		public static string GetSmxRobotId(SMX.Core.Schema.Element smxElement) {
			return SMX.Core.ExternalParameters.GetSmxAttribute(smxElement, AttrNameRobotId);
		}

		/// <summary>
		/// Never returns null: when the attribute list is missing, the caller gets an empty list
		/// instead.
		/// </summary>
		public static List<int> GetSmxRobotIds(SMX.Core.Schema.Element smxElement) {
			var attrListInt = SMX.Core.ExternalParameters.GetSmxAttributeListInt(smxElement, AttrNameRobotId);
			if (attrListInt != null) {
				return attrListInt;
			}
			return new List<int>();
		}

		internal static void SetRobotSelection(SMX.Core.Model smx, IEnumerable<string> selection) {
			smx.SetSelection(ExternalSmxParams.AttrNameRobotId, selection);
		}
	}
}
