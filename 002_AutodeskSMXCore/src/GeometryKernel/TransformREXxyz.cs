namespace Autodesk.SMX.Core
{
    /// <summary>
    /// Local coordinate system: origin and the three axes in global coordinates. A new one is the global system.
    /// </summary>
    public class TransformREXxyz
    {
        public REXxyz BasisX { get; set; }
        public REXxyz BasisY { get; set; }
        public REXxyz BasisZ { get; set; }
        public REXxyz Origin { get; set; }

        public TransformREXxyz()
        {
            BasisX = new REXxyz(1, 0, 0);
            BasisY = new REXxyz(0, 1, 0);
            BasisZ = new REXxyz(0, 0, 1);
            Origin = new REXxyz(0, 0, 0);
        }
    }
}
