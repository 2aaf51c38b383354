/*
 * Holds a 3D frame as three basis vectors and an origin, each kept in its own three-element array,
 * and maps local direction vectors to global coordinates. The first constructor copies the first
 * three components of each given vector and sets the origin to zero. The copy constructor copies
 * another transform's arrays. Vector2Global never reads Origin, so it maps directions, not points.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization.Json;

namespace Autodesk.SMX.RSA.GeometryRsa
{
    /// <summary>
    /// A transform given by three basis vectors and an origin.
    /// </summary>
    internal class TransformDbl
    {
        public double[] BasisX { get; set; }
        public double[] BasisY { get; set; }
        public double[] BasisZ { get; set; }
        public double[] Origin { get; set; }
        public TransformDbl(double[] vx, double[] vy, double[] vz)
        {
            BasisX = new double[3];
            BasisY = new double[3];
            BasisZ = new double[3];
            Origin = new double[3];
            for (int i = 0; i < 3; i++)
            {
                BasisX[i] = vx[i];
                BasisY[i] = vy[i];
                BasisZ[i] = vz[i];
                Origin[i] = 0;
            }
        }

        public TransformDbl(TransformDbl transform)
        {
            BasisX = new double[3];
            BasisY = new double[3];
            BasisZ = new double[3];
            Origin = new double[3];
            transform.BasisX.CopyTo(BasisX, 0);
            transform.BasisY.CopyTo(BasisY, 0);
            transform.BasisZ.CopyTo(BasisZ, 0);
            transform.Origin.CopyTo(Origin, 0);
        }

        /// <summary>
        /// Returns a new array holding x·BasisX + y·BasisY + z·BasisZ. For example, with BasisX
        /// (0,1,0), BasisY (-1,0,0) and BasisZ (0,0,1), the vector (1,2,3) maps to (-2,1,3).
        /// </summary>
        public double[] Vector2Global(double[] vector)
        {
            double x = vector[0];
            double y = vector[1];
            double z = vector[2];
            double[] basisX = BasisX;
            double[] basisY = BasisY;
            double[] basisZ = BasisZ;

            double newX = x * basisX[0] + y * basisY[0] + z * basisZ[0];
            double newY = x * basisX[1] + y * basisY[1] + z * basisZ[1];
            double newZ = x * basisX[2] + y * basisY[2] + z * basisZ[2];
            return new double[] {newX, newY, newZ };
        }
    }
}
