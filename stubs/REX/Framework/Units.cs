// Replacement of the extension framework's unit engine (Autodesk.REX.Framework): converts between the host's internal units and the base (SI) units.
using System;
using System.Collections.Generic;
using System.Linq;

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
        // the first spelling of each quantity is its name
        private static readonly Dictionary<EUnitType, string> Names = typeof(EUnitType)
            .GetFields(System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.Static)
            .GroupBy(f => (EUnitType)f.GetValue(null)).ToDictionary(g => g.Key, g => g.First().Name);

        public static string GetUnitName(EUnitType unit) => Names[unit];
    }

    /// <summary>Base units are SI (m, N, N*m, rad); the host's internal ones are feet and kg*ft/s^2.</summary>
    public class REXUnitsEngine
    {
        private const double Foot = 0.3048;

        private static readonly Dictionary<string, double> HostToBase = new Dictionary<string, double>
        {
            [nameof(EUnitType.Length)] = Foot,
            [nameof(EUnitType.Force)] = Foot,
            [nameof(EUnitType.Moment)] = Foot * Foot,
            [nameof(EUnitType.LinearForce)] = 1.0,
            [nameof(EUnitType.LinearMoment)] = Foot,
            [nameof(EUnitType.AreaForce)] = 1.0 / Foot,
            [nameof(EUnitType.PointSpring)] = 1.0,
            [nameof(EUnitType.PointRotationalSpring)] = Foot * Foot,
            [nameof(EUnitType.LineSpring)] = 1.0 / Foot,
            [nameof(EUnitType.LineRotationalSpring)] = Foot,
            [nameof(EUnitType.AreaSpring)] = 1.0 / (Foot * Foot),
        };

        internal REXUnitsEngine() { }

        /// <summary>The unit system the user works in.</summary>
        public REXUnitsSystemType UnitsSystem { get; set; }

        private static double Factor(string unitName, double power, REXInterfaceType interfaceType)
        {
            if (!HostToBase.TryGetValue(unitName, out double factor))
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
