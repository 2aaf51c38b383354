/*
 * Binds a Robot application to an embedded-data access strategy and exposes checking for, and
 * removing, the stored SMX parameter schema.
 */
using RobotOM;

namespace Autodesk.SMX.RSA
{
    public class SMXReset : RobotAccess
    {
        public SMXReset (RobotApplication robotApp, Core.IObserver observer) : base(robotApp)
        {
            _strategy = new EmbeddedSMXAccessStrategy(this, observer);
        }

        public bool IsEmbededSMXData ()
        {
            return IsSMXSchema ();
        }

        public void RemoveEmbededSMXData ()
        {
            RemoveSMXSchema ();
        }
    }
}
