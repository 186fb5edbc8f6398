using System.Collections.Generic;
using System.Drawing;

namespace Obmevel.Drawing
{
    /// <summary>
    /// Hands out one SolidBrush per colour, so equal colours give the same brush instance.
    /// </summary>
    public class BrushManager
    {
        private readonly Dictionary<int, Brush> _brushes = new Dictionary<int, Brush>();

        public Brush GetBrush(Color color)
        {
            Brush brush;
            if (!_brushes.TryGetValue(color.ToArgb(), out brush))
            {
                brush = new SolidBrush(color);
                _brushes.Add(color.ToArgb(), brush);
            }
            return brush;
        }
    }

    /// <summary>
    /// Hands out one Font per name, size and style, so equal requests give the same instance.
    /// </summary>
    public class FontManager
    {
        private readonly Dictionary<string, System.Drawing.Font> _fonts = new Dictionary<string, System.Drawing.Font>();

        public System.Drawing.Font GetFont(string name, float size, FontStyle style)
        {
            string key = name + "|" + size.ToString(System.Globalization.CultureInfo.InvariantCulture) + "|" + (int)style;
            System.Drawing.Font font;
            if (!_fonts.TryGetValue(key, out font))
            {
                font = new System.Drawing.Font(name, size, style);
                _fonts.Add(key, font);
            }
            return font;
        }
    }
}
