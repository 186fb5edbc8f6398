/*
 * Stores three mutable float indent amounts (first, left and right) with no range checks. The
 * constructors can set all three to zero, set them all to one shared value, set each one
 * separately, or copy another instance.
 */
namespace Obmevel.Drawing.Layout.Text {
    public class Indents {
        private float _first;
        private float _left;
        private float _right;


        public Indents() {
            Reset();
        }

        /// <summary>
        /// One value fills every indent, so 5 gives first, left and right of 5.
        /// </summary>
        public Indents(float value) {
            _first = value;
            _left = value;
            _right = value;
        }

        public Indents(float first, float left, float right) {
            _first = first;
            _left = left;
            _right = right;
        }

        /// <summary>
        /// The floats are copied, so later changes to either instance leave the other as it is. A
        /// null source yields all zeros instead of throwing.
        /// </summary>
        public Indents(Indents value) {
            if (value == null) {
                Reset();
                return;
            }
            _first = value.First;
            _left = value.Left;
            _right = value.Right;
        }

        public void Reset() {
            _first = 0;
            _left = 0;
            _right = 0;
        }

        public float First {
            get { return _first; }
            set { _first = value; }
        }

        public float Left {
            get { return _left; }
            set { _left = value; }
        }

        public float Right {
            get { return _right; }
            set { _right = value; }
        }
    }
}
