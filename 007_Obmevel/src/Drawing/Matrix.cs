namespace Obmevel.Drawing
{
    /// <summary>
    /// The six numbers of a PDF transformation matrix [M11 M12 M21 M22 Dx Dy].
    /// </summary>
    public class Matrix
    {
        public float M11, M12, M21, M22, Dx, Dy;

        public Matrix() : this(1, 0, 0, 1, 0, 0)
        {
        }

        public Matrix(float m11, float m12, float m21, float m22, float dx, float dy)
        {
            M11 = m11; M12 = m12; M21 = m21; M22 = m22; Dx = dx; Dy = dy;
        }

        /// <summary>
        /// Sets the identity.
        /// </summary>
        public void Reset()
        {
            M11 = 1; M12 = 0; M21 = 0; M22 = 1; Dx = 0; Dy = 0;
        }
    }
}
