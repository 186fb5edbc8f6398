/*
 * Holds three vertical font measures in points, set once by the constructor and exposed read-only;
 * the values are stored unchecked, exactly as passed.
 */
namespace Obmevel.Drawing
{
    /// <summary>
    /// Vertical metrics of the current font, in points.
    /// </summary>
    public class FontMetrics
    {
        private readonly float _ascent, _descent, _height;

        public FontMetrics(float ascent, float descent, float height)
        {
            _ascent = ascent;
            _descent = descent;
            _height = height;
        }

        public float Ascent { get { return _ascent; } }
        public float Descent { get { return _descent; } }
        public float Height { get { return _height; } }
    }
}
