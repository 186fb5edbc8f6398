/*
 * A shape path command tagged LineTo with one point. The parameterless constructor places the
 * point at the origin, and the setters store values unchecked.
 */
namespace Obmevel.Drawing.Layout.Shape.Commands
{
    public class LineTo : Command
    {
        private float _x;
        private float _y;

        public LineTo()
            : this(0, 0)
        {
        }

        public LineTo(float x, float y)
        {
            _type = CommandType.LineTo;
            _x = x;
            _y = y;
        }

        public float X
        {
            get { return _x; }
            set { _x = value; }
        }

        public float Y
        {
            get { return _y; }
            set { _y = value; }
        }
    }
}
