/*
 * Holds a 3D point or vector as three public doubles. Subtraction, cross product and normalization
 * each build a new instance, so their operands stay unchanged. The dot product and the unit vector
 * use the same component arithmetic.
 */
using System;
using System.Globalization;

namespace Autodesk.SMX.Core
{
    /// <summary>
    /// Point or vector in 3D space.
    /// </summary>
    public class REXxyz
    {
        public double x;
        public double y;
        public double z;

        public REXxyz()
        {
        }

        public REXxyz(double x, double y, double z)
        {
            this.x = x;
            this.y = y;
            this.z = z;
        }

        public REXxyz(REXxyz other)
            : this(other.x, other.y, other.z)
        {
        }

        public REXxyz Subtract(REXxyz other)
        {
            return new REXxyz(x - other.x, y - other.y, z - other.z);
        }

        public REXxyz CrossProduct(REXxyz other)
        {
            // Right-handed: X (1,0,0) crossed with Y (0,1,0) gives (0*0-0*1, 0*0-1*0, 1*1-0*0) =
            // (0,0,1).
            return new REXxyz(y * other.z - z * other.y, z * other.x - x * other.z, x * other.y - y * other.x);
        }

        public double DotProduct(REXxyz other)
        {
            return x * other.x + y * other.y + z * other.z;
        }

        /// <summary>
        /// Vector of length 1 in the same direction; a zero vector stays zero.
        /// </summary>
        public REXxyz GetUnitVector()
        {
            double length = Math.Sqrt(DotProduct(this));
            // Only a length of exactly 0 is caught here, because dividing by it would give NaN
            // components.
            if (length == 0.0)
                return new REXxyz(this);
            return new REXxyz(x / length, y / length, z / length);
        }

        public static REXxyz operator -(REXxyz a, REXxyz b)
        {
            return a.Subtract(b);
        }

        public override string ToString()
        {
            return string.Format(CultureInfo.InvariantCulture, "({0}, {1}, {2})", x, y, z);
        }
    }
}
