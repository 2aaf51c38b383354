/*
 * Extension helpers that move points between Revit XYZ objects and double arrays, with each point
 * laid out as consecutive X, Y, Z values.
 */
using Autodesk.Revit.DB;
using Autodesk.SMX.Core;

namespace Autodesk.SMX.RvtNewAM.Geometry
{
  internal static class XYZExt
  {
    public static XYZ Clone(this XYZ pt)
    {
      return new XYZ(pt.X, pt.Y, pt.Z);
    }

    public static double[] getDblArray(this XYZ pt)
    {
      return new double[] { pt.X, pt.Y, pt.Z };
    }
    public static double[] getDblArray(this System.Collections.Generic.IList<XYZ> array)
    {
      // The result is three values per point, and point i fills indices 3i to 3i+2; for example,
      // two points give six values and the second starts at index 3.
      double[] res = new double[array.Count * 3];
      for (int i = 0; i < array.Count; i++)
      {
        var pt = array[i];
        res[i * 3] = pt.X;
        res[i * 3 + 1] = pt.Y;
        res[i * 3 + 2] = pt.Z;
      }
      return res;
    }

    public static XYZ getXYZ(this double[] pt)
    {
      return new XYZ
      (
        pt[0],
        pt[1],
        pt[2]
      );
    }

    public static XYZArray getXYZArray(this double[] array)
    {
      XYZArray res = new XYZArray();
      // One point is read per index up to PointsCount, taking its three components through
      // get_Item(i, 0..2).
      for(int i = 0; i < array.PointsCount(); i++)
        res.Add
        (
          new XYZ
          (
            array.get_Item(i, 0),
            array.get_Item(i, 1),
            array.get_Item(i, 2)
          )
        );
      return res;
    }
  }
}
