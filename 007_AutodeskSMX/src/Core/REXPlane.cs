/*
 * Builds a plane in the form A·x + B·y + C·z + D = 0 from three points and solves it for z at a
 * given x and y.
 */
namespace Autodesk.SMX.Core
{
    using System;

    internal class REXPlane
    {
        public double A;
        public double B;
        public double C;
        public double D;

        public REXPlane(REXxyz pt1, REXxyz pt2, REXxyz pt3)
        {
            // A, B and C are the cross product of (pt2 − pt1) and (pt3 − pt1); D then puts pt1 on
            // the plane.
            A = (pt2.y - pt1.y) * (pt3.z - pt1.z) - (pt3.y - pt1.y) * (pt2.z - pt1.z);
            B = (pt2.z - pt1.z) * (pt3.x - pt1.x) - (pt3.z - pt1.z) * (pt2.x - pt1.x);
            C = (pt2.x - pt1.x) * (pt3.y - pt1.y) - (pt3.x - pt1.x) * (pt2.y - pt1.y);
            D = -(A * pt1.x + B * pt1.y + C * pt1.z);
        }

        public double XYtoZ(double x, double y)
        {
            // A near-zero C means the plane is vertical and gives no single z, so 0 is returned
            // instead.
            if (Math.Abs(C) >= REXGeometry.EpsilonDouble)
            {
                return (-D - A * x - B * y) / C;
            }

            return 0.0;
        }
    }
}
