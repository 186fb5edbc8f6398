namespace Obmevel.Drawing.Layout
{
    /// <summary>
    /// Base of everything placed on a site: shapes and blocks. It carries the site, the style,
    /// the fill and stroke flags of shapes and the rotation applied by the site when drawing.
    /// </summary>
    public class Element
    {
        protected ISite _site;
        protected Style _style;
        protected bool _fill;
        protected bool _stroke;
        protected float _rotationAngle;
        protected RotationBase _rotationBase;

        public Element()
        {
            _site = null;
            _style = null;
            // Shapes draw their outline until told otherwise.
            _fill = false;
            _stroke = true;
            _rotationAngle = 0;
            _rotationBase = RotationBase.Center;
        }

        public ISite Site { get { return _site; } set { _site = value; } }
        public Style Style { get { return _style; } set { _style = value; } }
        public bool Fill { get { return _fill; } set { _fill = value; } }
        public bool Stroke { get { return _stroke; } set { _stroke = value; } }
        public float RotationAngle { get { return _rotationAngle; } set { _rotationAngle = value; } }
        public RotationBase RotationBase { get { return _rotationBase; } set { _rotationBase = value; } }

        /// <summary>
        /// Position and size in site coordinates, with the rotation.
        /// </summary>
        public virtual Location Location
        {
            get { return new Location(0, 0, 0, 0, _rotationAngle, _rotationBase); }
        }

        public virtual void Draw(IGraphics graphics)
        {
        }

        public virtual void Measure(IGraphics graphics)
        {
        }

        public virtual void DropLayout()
        {
        }
    }
}
