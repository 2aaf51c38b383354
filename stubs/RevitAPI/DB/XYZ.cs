// Stand-in for the CAD host's XYZ (point/vector in feet) and UV.
using System;
using System.Globalization;

namespace Autodesk.Revit.DB
{
    public class XYZ
    {
        /// <summary>Tolerance of IsAlmostEqualTo (feet).</summary>
        internal const double Tolerance = 1e-9;

        public static XYZ Zero { get; } = new XYZ(0, 0, 0);
        public static XYZ BasisX { get; } = new XYZ(1, 0, 0);
        public static XYZ BasisY { get; } = new XYZ(0, 1, 0);
        public static XYZ BasisZ { get; } = new XYZ(0, 0, 1);

        public double X { get; }
        public double Y { get; }
        public double Z { get; }

        public XYZ() : this(0, 0, 0) { }

        public XYZ(double x, double y, double z)
        {
            X = x;
            Y = y;
            Z = z;
        }

        public static XYZ operator +(XYZ a, XYZ b) => new XYZ(a.X + b.X, a.Y + b.Y, a.Z + b.Z);
        public static XYZ operator -(XYZ a, XYZ b) => new XYZ(a.X - b.X, a.Y - b.Y, a.Z - b.Z);
        public static XYZ operator -(XYZ a) => new XYZ(-a.X, -a.Y, -a.Z);
        public static XYZ operator *(double f, XYZ a) => a.Multiply(f);
        public static XYZ operator *(XYZ a, double f) => a.Multiply(f);
        public static XYZ operator /(XYZ a, double f) => a.Divide(f);

        public XYZ Subtract(XYZ other) => this - other;
        public XYZ Negate() => -this;
        public XYZ Multiply(double f) => new XYZ(X * f, Y * f, Z * f);
        public XYZ Divide(double f) => new XYZ(X / f, Y / f, Z / f);

        /// <summary>
        /// When the argument is null, this method, CrossProduct, DistanceTo and IsAlmostEqualTo
        /// fail with a NullReferenceException, because the stub does not check the argument; the
        /// host's XYZ checks it and throws its own ArgumentNullException.
        /// </summary>
        public double DotProduct(XYZ other) => X * other.X + Y * other.Y + Z * other.Z;

        public XYZ CrossProduct(XYZ o) => new XYZ(Y * o.Z - Z * o.Y, Z * o.X - X * o.Z, X * o.Y - Y * o.X);

        public double GetLength() => Math.Sqrt(X * X + Y * Y + Z * Z);

        public bool IsZeroLength() => GetLength() < Tolerance;

        public double DistanceTo(XYZ other) => (this - other).GetLength();

        public XYZ Normalize()
        {
            double length = GetLength();
            return length < Tolerance ? new XYZ(X, Y, Z) : Divide(length);
        }

        public bool IsAlmostEqualTo(XYZ other) => IsAlmostEqualTo(other, Tolerance);

        public bool IsAlmostEqualTo(XYZ other, double tolerance) =>
            Math.Abs(X - other.X) <= tolerance && Math.Abs(Y - other.Y) <= tolerance && Math.Abs(Z - other.Z) <= tolerance;

        public override string ToString() =>
            string.Format(CultureInfo.InvariantCulture, "({0}, {1}, {2})", X, Y, Z);

        /// <summary>"x y z" with invariant culture, as the model file writes points.</summary>
        internal string ToText() => string.Format(CultureInfo.InvariantCulture, "{0:R} {1:R} {2:R}", X, Y, Z);

        internal static XYZ Parse(string text)
        {
            string[] parts = text.Split(new[] { ' ', ',', ';' }, StringSplitOptions.RemoveEmptyEntries);
            return new XYZ(double.Parse(parts[0], CultureInfo.InvariantCulture),
                           double.Parse(parts[1], CultureInfo.InvariantCulture),
                           double.Parse(parts[2], CultureInfo.InvariantCulture));
        }
    }

    public class UV
    {
        public double U { get; }
        public double V { get; }

        public UV() : this(0, 0) { }

        public UV(double u, double v)
        {
            U = u;
            V = v;
        }

        public static UV operator -(UV a, UV b) => new UV(a.U - b.U, a.V - b.V);

        public double GetLength() => Math.Sqrt(U * U + V * V);

        public double DistanceTo(UV other) => (this - other).GetLength();

        public override string ToString() => string.Format(CultureInfo.InvariantCulture, "({0}, {1})", U, V);
    }
}
