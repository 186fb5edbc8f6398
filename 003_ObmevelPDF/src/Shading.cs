/*
 * Declares a shading object that adds only an anti-alias flag, false by default, to the base
 * Object.
 */
namespace Obmevel.PDF
{
    public class Shading : Object
    {
        protected bool _antiAlias;

        public Shading() : base()
        {
            _antiAlias = false;
        }

        public bool AntiAlias
        {
            set { _antiAlias = value; }
            get { return _antiAlias; }
        }
    }
}
