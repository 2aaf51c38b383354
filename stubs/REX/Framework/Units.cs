// Replacement of the extension framework's unit engine (Autodesk.REX.Framework): converts between the host's internal units and the base (SI) units.
using System;
using System.Collections.Generic;

namespace Autodesk.REX.Framework
{
    /// <summary>The host a context runs in; the parts spell the hosts two ways, each spelling an alias of one value.</summary>
    public enum REXInterfaceType
    {
        Standalone,
        Revit, REXRevit = Revit,
        Robot, REXRobot = Robot,
        Environment,
        Program,
        Null,
    }

    public enum REXUnitsSystemType
    {
        Metric,
        ImperialUSStructural,
    }

    /// <summary>Unit quantities; the parts spell some of them several ways, each spelling an alias of one value.</summary>
    public enum EUnitType
    {
        Length, UT_Length = Length, GENERIC_LENGTH = Length, LENGTH = Length, DL_Length = Length,
        Force, ForceUnit = Force,
        Moment, TorqueUnit = Moment,
        LinearForce, LineForceUnit = LinearForce,
        LinearMoment, LineTorqueUnit = LinearMoment,
        AreaForce, AreaForceUnit = AreaForce,
        PointSpring, utSpringTransaltion = PointSpring,
        PointRotationalSpring, utSpringRotational = PointRotationalSpring,
        LineSpring, utSpringTransaltionPerUnitLength = LineSpring,
        LineRotationalSpring, utSpringRotationalPerUnitLength = LineRotationalSpring,
        AreaSpring, utSpringTransaltionPerArea = AreaSpring,
    }

    public static class REXUnits
    {
        /// <summary>One of the quantity's spellings; each reads back as the quantity.</summary>
        public static string GetUnitName(EUnitType unit) => unit.ToString();
    }

    /// <summary>Base units are SI (m, N, N*m, rad); the host's internal ones are feet and kg*ft/s^2.</summary>
    public class REXUnitsEngine
    {
        private const double Foot = 0.3048;

        private static readonly Dictionary<EUnitType, double> HostToBase = new Dictionary<EUnitType, double>
        {
            [EUnitType.Length] = Foot,
            [EUnitType.Force] = Foot,
            [EUnitType.Moment] = Foot * Foot,
            [EUnitType.LinearForce] = 1.0,
            [EUnitType.LinearMoment] = Foot,
            [EUnitType.AreaForce] = 1.0 / Foot,
            [EUnitType.PointSpring] = 1.0,
            [EUnitType.PointRotationalSpring] = Foot * Foot,
            [EUnitType.LineSpring] = 1.0 / Foot,
            [EUnitType.LineRotationalSpring] = Foot,
            [EUnitType.AreaSpring] = 1.0 / (Foot * Foot),
        };

        internal REXUnitsEngine() { }

        /// <summary>The unit system the user works in.</summary>
        public REXUnitsSystemType UnitsSystem { get; set; }

        private static double Factor(string unitName, double power, REXInterfaceType interfaceType)
        {
            if (!Enum.TryParse(unitName, out EUnitType unit) || !HostToBase.TryGetValue(unit, out double factor))
                throw new ArgumentException("Unknown unit " + unitName);
            return interfaceType == REXInterfaceType.Revit ? Math.Pow(factor, power) : 1.0;
        }

        /// <summary>Value in the interface's units to base units.</summary>
        public double Base(double value, string unitName, double power, REXInterfaceType interfaceType) =>
            value * Factor(unitName, power, interfaceType);

        /// <summary>Value in base units to the interface's units.</summary>
        public double Interface(double value, string unitName, double power, REXInterfaceType interfaceType) =>
            value / Factor(unitName, power, interfaceType);
    }
}
