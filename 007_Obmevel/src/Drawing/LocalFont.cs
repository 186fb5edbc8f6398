using System.Drawing;

namespace Obmevel.Drawing
{
    /// <summary>
    /// Font named by family, size in points and style, whose TrueType data comes from a stream
    /// given to Document.RegisterFont under the same name and style rather than from the system.
    /// </summary>
    public class LocalFont
    {
        private readonly string _name;
        private readonly float _size;
        private readonly FontStyle _style;

        public LocalFont(string name, float size, FontStyle style)
        {
            _name = name;
            _size = size;
            _style = style;
        }

        public string Name { get { return _name; } }
        public float Size { get { return _size; } }
        public FontStyle Style { get { return _style; } }
    }
}
