/*
 * A shape path command tagged CurveTo that holds three points as six plain coordinates. The
 * parameterless constructor sets all of them to zero, and every setter stores its value unchecked.
 */
namespace Obmevel.Drawing.Layout.Shape.Commands
{
    public class CurveTo : Command
    {
        private float _x1;
        private float _y1;
        private float _x2;
        private float _y2;
        private float _x3;
        private float _y3;

        public CurveTo()
            : this(0, 0, 0, 0, 0, 0)
        {
        }

        public CurveTo(float x1, float y1, float x2, float y2, float x3, float y3)
        {
            // The type tag is set here, and the parameterless constructor chains to this one, so
            // both constructors end up with the CurveTo tag.
            _type = CommandType.CurveTo;
            _x1 = x1;
            _y1 = y1;
            _x2 = x2;
            _y2 = y2;
            _x3 = x3;
            _y3 = y3;
        }

        public float X1
        {
            get { return _x1; }
            set { _x1 = value; }
        }

        public float Y1
        {
            get { return _y1; }
            set { _y1 = value; }
        }

        public float X2
        {
            get { return _x2; }
            set { _x2 = value; }
        }

        public float Y2
        {
            get { return _y2; }
            set { _y2 = value; }
        }

        public float X3
        {
            get { return _x3; }
            set { _x3 = value; }
        }

        public float Y3
        {
            get { return _y3; }
            set { _y3 = value; }
        }
    }
}
