// Replacement for WPF's System.Windows.Media.Media3D rotations (AxisAngleRotation3D, RotateTransform3D): only the members the parts call.
namespace System.Windows.Media.Media3D
{
    /// <summary>A rotation by an angle in degrees about an axis (right-hand rule).</summary>
    public class AxisAngleRotation3D
    {
        public AxisAngleRotation3D(Vector3D axis, double angle)
        {
            Axis = axis;
            Angle = angle;
        }

        public Vector3D Axis { get; }
        public double Angle { get; }
    }

    public class RotateTransform3D
    {
        public RotateTransform3D(AxisAngleRotation3D rotation) { Rotation = rotation; }

        public AxisAngleRotation3D Rotation { get; }

        /// <summary>Rotates the vector (Rodrigues' formula); a zero axis leaves it as it is.</summary>
        public Vector3D Transform(Vector3D vector)
        {
            Vector3D k = Rotation.Axis;
            if (k.Length == 0)
                return vector;
            k.Normalize();
            double a = Rotation.Angle * Math.PI / 180, cos = Math.Cos(a), sin = Math.Sin(a);
            return vector * cos + Vector3D.CrossProduct(k, vector) * sin + k * (Vector3D.DotProduct(k, vector) * (1 - cos));
        }
    }
}
