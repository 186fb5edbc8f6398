using System.Drawing;

namespace Obmevel.Drawing
{
    /// <summary>
    /// Snapshot of the settings a graphics surface saves and restores: font, brush, pen, spacing,
    /// opacity, fill rule and the current transformation.
    /// </summary>
    public class GraphicsState
    {
        public System.Drawing.Font Font;
        public Brush Brush;
        public Pen Pen;
        public System.Drawing.Drawing2D.Matrix Matrix;
        public float CharSpacing;
        public float WordSpacing;
        public float FillOpacity = 1;
        public float StrokeOpacity = 1;
        public bool AlternateFill = true;
    }
}
