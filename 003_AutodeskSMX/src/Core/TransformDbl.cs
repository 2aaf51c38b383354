/*
 * Holds a 3D transform as three basis vectors and an origin in double arrays, built either as the
 * identity or as an element copy of another transform.
 */
using System;
using System.Collections.Generic;

namespace Autodesk.SMX.Core
{
   internal class TransformDbl
   {
      public double[] BasisX { get; set; }
      public double[] BasisY { get; set; }
      public double[] BasisZ { get; set; }
      public double[] Origin { get; set; }

      public TransformDbl()
      {
         BasisX = new double[3];
         BasisY = new double[3];
         BasisZ = new double[3];
         Origin = new double[3];
         for (int i = 0; i < 3; i++)
         {
            BasisX[i] = 0.0;
            BasisY[i] = 0.0;
            BasisZ[i] = 0.0;
            Origin[i] = 0.0;
         }

         // Zeroed arrays become identity: unit axes along x, y and z, origin at zero.
         BasisX[0] = 1.0;
         BasisY[1] = 1.0;
         BasisZ[2] = 1.0;
      }

      /// <summary>
      /// Fresh arrays mean later edits to either transform's vectors don't affect the other.
      /// </summary>
      public TransformDbl(TransformDbl transform)
      {
         BasisX = new double[3];
         BasisY = new double[3];
         BasisZ = new double[3];
         Origin = new double[3];
         // CopyTo throws if a source array is null or longer than three elements.
         transform.BasisX.CopyTo(BasisX, 0);
         transform.BasisY.CopyTo(BasisY, 0);
         transform.BasisZ.CopyTo(BasisZ, 0);
         transform.Origin.CopyTo(Origin, 0);
      }
   }
}
