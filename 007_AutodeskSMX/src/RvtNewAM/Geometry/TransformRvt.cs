/*
 * Holds a coordinate frame as three basis vectors and an origin in Revit XYZ form, and converts it
 * to and from the double-array TransformDbl and the TransformREXxyz form. Each conversion maps the
 * four vectors one at a time, so the basis is carried over as given, with no normalising or
 * orthogonality check.
 */
using Autodesk.Revit.DB;
using Autodesk.SMX.Core;

namespace Autodesk.SMX.RvtNewAM.Geometry
{
  internal class TransformRvt
  {
    public XYZ BasisX { get; set; }
    public XYZ BasisY { get; set; }
    public XYZ BasisZ { get; set; }
    public XYZ Origin { get; set; }

    /// <summary>
    /// The default frame is the identity: unit X, Y and Z axes at the zero origin.
    /// </summary>
    public TransformRvt()
    {
      BasisX = new XYZ(1, 0, 0);
      BasisY = new XYZ(0, 1, 0);
      BasisZ = new XYZ(0, 0, 1);
      Origin = new XYZ(0, 0, 0);
    }

    public TransformRvt(TransformDbl transform)
    {
      // getXYZ reads indices 0 to 2, so each source array must hold at least three values.
      this.BasisX = XYZExt.getXYZ(transform.BasisX);
      this.BasisY = XYZExt.getXYZ(transform.BasisY);
      this.BasisZ = XYZExt.getXYZ(transform.BasisZ);
      this.Origin = XYZExt.getXYZ(transform.Origin);
    }

    public TransformRvt(TransformREXxyz transform)
    {
      this.BasisX = REXGeometryRvt.REXxyzConvert(transform.BasisX);
      this.BasisY = REXGeometryRvt.REXxyzConvert(transform.BasisY);
      this.BasisZ = REXGeometryRvt.REXxyzConvert(transform.BasisZ);
      this.Origin = REXGeometryRvt.REXxyzConvert(transform.Origin);
    }

    public TransformRvt(TransformRvt transform)
    {
      // Each vector is rebuilt as a new XYZ rather than sharing the source's references.
      this.BasisX = transform.BasisX.Clone();
      this.BasisY = transform.BasisY.Clone();
      this.BasisZ = transform.BasisZ.Clone();
      this.Origin = transform.Origin.Clone();
    }

    public TransformDbl GetTransformDbl()
    {
      return new TransformDbl
      {
        BasisX = BasisX.getDblArray(),
        BasisY = BasisY.getDblArray(),
        BasisZ = BasisZ.getDblArray(),
        Origin = Origin.getDblArray()
      };
    }

    public TransformREXxyz GetTransformREXxyz()
    {
      return new TransformREXxyz
      {
        BasisX = REXGeometryRvt.REXxyzConvert(BasisX),
        BasisY = REXGeometryRvt.REXxyzConvert(BasisY),
        BasisZ = REXGeometryRvt.REXxyzConvert(BasisZ),
        Origin = REXGeometryRvt.REXxyzConvert(Origin)
      };
    }
  }
}
