namespace Obmevel.Drawing
{
    /// <summary>
    /// Dash pattern of a line, written to PDF as "[pattern] phase d". Lengths are in points.
    /// </summary>
    public class PenStyle
    {
        public static readonly PenStyle Solid = new PenStyle(new float[0], 0);
        public static readonly PenStyle Dash = new PenStyle(new float[] { 3, 1 }, 0);
        public static readonly PenStyle Dot = new PenStyle(new float[] { 1, 1 }, 0);
        public static readonly PenStyle DashDot = new PenStyle(new float[] { 3, 1, 1, 1 }, 0);
        public static readonly PenStyle DashDotDot = new PenStyle(new float[] { 3, 1, 1, 1, 1, 1 }, 0);

        public float[] Pattern;
        public float Phase;

        public PenStyle(float[] pattern, float phase)
        {
            Pattern = pattern;
            Phase = phase;
        }
    }
}
