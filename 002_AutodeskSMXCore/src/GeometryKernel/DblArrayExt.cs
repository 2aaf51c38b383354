namespace Autodesk.SMX.Core
{
    /// <summary>
    /// Access to points packed in a double array as x, y, z, x, y, z, ...
    /// </summary>
    public static class DblArrayExt
    {
        public static int PointsCount(this double[] points)
        {
            return points.Length / 3;
        }

        /// <summary>
        /// Copy of the point at pointIndex.
        /// </summary>
        public static double[] get_Item(this double[] points, int pointIndex)
        {
            return new double[] { points[pointIndex * 3], points[pointIndex * 3 + 1], points[pointIndex * 3 + 2] };
        }

        /// <summary>
        /// Coordinate coord (0 = x, 1 = y, 2 = z) of the point at pointIndex.
        /// </summary>
        public static double get_Item(this double[] points, int pointIndex, int coord)
        {
            return points[pointIndex * 3 + coord];
        }

        public static double X(this double[] point)
        {
            return point[0];
        }

        public static double Y(this double[] point)
        {
            return point[1];
        }

        public static double Z(this double[] point)
        {
            return point[2];
        }
    }
}
