/*
 * Sets the analysis host ids of an SMX element through ExternalSmxParams, as extension methods on
 * Element. The single long overload wraps its id in a one-element array, and the string overload
 * passes its id unchanged to SetSmxRobotId.
 */
using System.Collections.Generic;
using Autodesk.SMX.Core.Schema;

namespace Autodesk.SMX.RSA
{
    /// <summary>The RobotId attribute of SMX elements, written as extension methods.</summary>
    internal static class ExternalSmxParamsExtensions
    {
        public static void SetSmxRobotIds(this Element smxElement, long rsaId)
        {
            ExternalSmxParams.SetSmxRobotIds(smxElement, new[] { rsaId });
        }

        public static void SetSmxRobotIds(this Element smxElement, IEnumerable<long> rsaIds)
        {
            ExternalSmxParams.SetSmxRobotIds(smxElement, rsaIds);
        }

        public static void SetSmxRobotId(this Element smxElement, string rsaId)
        {
            ExternalSmxParams.SetSmxRobotId(smxElement, rsaId);
        }
    }
}
