/*
 * Declares the surface that layout elements measure against and paint on. The current settings sit
 * in properties (font, brush, pen, character spacing, fill rule), and the text, shape and image
 * calls that follow work with them. Saving and restoring of state and of the clip are declared as
 * pairs, and State reads or replaces the settings as one GraphicsState. A shape is drawn either by
 * a single call or as a path built between StartShape and EndShape.
 */
using System.Drawing;
using Obmevel.Drawing.Imaging.Converters;
using Obmevel.Drawing.Imaging.Compressors;

namespace Obmevel.Drawing
{
    /// <summary>
    /// Device-independent drawing surface that layout elements measure against and draw on.
    /// Coordinates are points from the top-left corner of the surface.
    /// </summary>
    public interface IGraphics
    {
        System.Drawing.Font Font { get; set; }
        LocalFont LocalFont { get; set; }
        Brush Brush { get; set; }
        Pen Pen { get; set; }
        float CharSpacing { get; set; }
        bool AlternateFill { get; set; }
        /// <summary>
        /// Read-only ascent, descent and height in points, as a FontMetrics.
        /// </summary>
        FontMetrics FontMetrics { get; }
        bool HyperlinkStarted { get; set; }
        /// <summary>
        /// A GraphicsState carries the font, brush, pen, both spacings, both opacities, the fill
        /// rule and the matrix together.
        /// </summary>
        GraphicsState State { get; set; }

        /// <summary>
        /// Left and top give the corner, and width and height give the size, so (10, 20, 100, 50)
        /// spans x 10..110 and y 20..70.
        /// </summary>
        void SaveClip(float left, float top, float width, float height);
        void RestoreClip();
        void SaveState();
        void RestoreState();
        void RotateAxes(float xCenter, float yCenter, float angle);

        float CharWidth(char ch);
        /// <summary>
        /// Measures only the first count characters of text.
        /// </summary>
        float StringWidth(char[] text, int count);
        void TextPosition(float x, float y);
        void ShiftTextPosition(float shiftX, float shiftY);
        void StartHyperlink(string href);
        void EndHyperlink();
        void HyperlinkArea(float x, float y, float width, float height);
        void DrawString(float x, float y, char[] text);
        void DrawString(float x, float y, char[] text, int count);
        void DrawString(float x, float y, string text);

        void DrawLine(float x1, float y1, float x2, float y2);
        void DrawLines(PointF[] points);
        void DrawRectangle(float x, float y, float width, float height);
        /// <summary>
        /// Each shape comes in three forms: Draw, Draw with an explicit PaintMode, and Fill.
        /// </summary>
        void DrawRectangle(float x, float y, float width, float height, PaintMode mode);
        void FillRectangle(float x, float y, float width, float height);
        void DrawRoundRect(float x, float y, float width, float height, float ew, float eh);
        void DrawRoundRect(float x, float y, float width, float height, float ew, float eh, PaintMode mode);
        void FillRoundRect(float x, float y, float width, float height, float ew, float eh);
        void DrawEllipse(float x, float y, float width, float height);
        void DrawEllipse(float x, float y, float width, float height, PaintMode mode);
        void FillEllipse(float x, float y, float width, float height);
        /// <summary>
        /// Arc, pie and chord take a start angle and an end angle on the ellipse bounded by x, y,
        /// width and height.
        /// </summary>
        void DrawArc(float x, float y, float width, float height, float startAngle, float endAngle);
        void DrawArc(float x, float y, float width, float height, float startAngle, float endAngle, PaintMode mode);
        void FillArc(float x, float y, float width, float height, float startAngle, float endAngle);
        void DrawPie(float x, float y, float width, float height, float startAngle, float endAngle);
        void DrawPie(float x, float y, float width, float height, float startAngle, float endAngle, PaintMode mode);
        void FillPie(float x, float y, float width, float height, float startAngle, float endAngle);
        void DrawChord(float x, float y, float width, float height, float startAngle, float endAngle);
        void DrawChord(float x, float y, float width, float height, float startAngle, float endAngle, PaintMode mode);
        void FillChord(float x, float y, float width, float height, float startAngle, float endAngle);
        void DrawPolygon(PointF[] points);
        void DrawPolygon(PointF[] points, PaintMode mode);
        void FillPolygon(PointF[] points);
        /// <summary>
        /// A path is opened here with its PaintMode, built with MoveTo, LineTo, CurveTo and
        /// ClosePath, and finished by EndShape.
        /// </summary>
        void StartShape(PaintMode mode);
        void MoveTo(float x, float y);
        void LineTo(float x, float y);
        void CurveTo(float x1, float y1, float x2, float y2, float x3, float y3);
        void ClosePath();
        void EndShape();
        void DrawImage(System.Drawing.Image image, float x, float y, float width, float height);
        /// <summary>
        /// The converter turns the image into samples of one colour space, and the compressor
        /// encodes them.
        /// </summary>
        void DrawImage(System.Drawing.Image image, IConverter converter, ICompressor compressor, float x, float y, float width, float height);
        void DrawImage(System.Drawing.Image image, IConverter converter, ICompressor compressor, float x, float y, float width, float height, Color transparentColor);
    }
}
