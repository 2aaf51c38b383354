using System.Collections.Generic;
using System.Windows.Media.Media3D;

namespace Autodesk.SMX.Core
{
    public class Contour3D : List<Point3D>
    {
        public Contour3D(IEnumerable<Point3D> points) : base(points)
        {
        }
    }
}
