/*
 * A shape path command tagged MoveTo with one point. The parameterless constructor places the
 * point at the origin, and the setters store values unchecked.
 */
namespace Obmevel.Drawing.Layout.Shape.Commands
{
    public class MoveTo : Command
    {
        private float _x;
        private float _y;

        public MoveTo()
            : this(0, 0)
        {
        }

        public MoveTo(float x, float y)
        {
            _type = CommandType.MoveTo;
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
