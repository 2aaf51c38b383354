/*
 * Adds nothing to SMXStrategy; construction only forwards both arguments to the base.
 */
namespace Autodesk.SMX.RSA {
	internal class EmbeddedSMXAccessStrategy : SMXStrategy {
		public EmbeddedSMXAccessStrategy(RobotAccess robotAccess, SMX.Core.IObserver observer) : base(robotAccess, observer) {}
	}
}
