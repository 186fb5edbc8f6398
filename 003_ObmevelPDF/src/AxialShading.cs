/*
 * Writes a PDF axial (type 2) shading dictionary in DeviceRGB, with colours from an optional
 * Function object. When the shading is added to a Document, AddNotify registers that function as
 * its own object so that WriteBody can reference it.
 */
namespace Obmevel.PDF
{
    using System.Drawing;

    public class AxialShading : Shading
    {
        private RectangleF _coords;
        private Function _function;
        
        public AxialShading() : base()
        {
            _coords = new RectangleF(0,0,1,0);
            _function = null;
        }

        public RectangleF Coords
        {
            get { return _coords; } set { _coords = value; }
        }

		public Function Function
		{
			get { return _function; } set { _function = value; }
		}

		public override void AddNotify()
		{
			if (_function!=null)
			{
				// This runs inside Document.Add after the shading has its id and document, and
				// WriteBody only writes a reference to the function.
				_function.Document = _document;
				_document.Add(_function);
			}
		}

        protected override void WriteBody(Writer writer)
        {
            Atoms.Dictionary dict = new Atoms.Dictionary();
            dict.WrapBound = 1;
            Atoms.Dictionary.EntryCollection content = dict.Content;
            content.Add(new Atoms.Name("ShadingType"), new Atoms.Integer(2));
            content.Add(new Atoms.Name("ColorSpace"), new Atoms.Name("DeviceRGB"));
            content.Add(new Atoms.Name("AntiAlias"), new Atoms.Boolean(_antiAlias));
            content.Add(new Atoms.Name("Coords"), new Atoms.Rectangle(_coords));
            if (_function != null)
            {
                content.Add(new Atoms.Name("Function"), new Atoms.Reference(_function));
            }
            Atoms.Array ext = new Atoms.Array();
            ext.Content.Add(new Atoms.Boolean(true));
            ext.Content.Add(new Atoms.Boolean(true));
            // Extend true at both ends continues the end colours past the start and end of the
            // axis, following the PDF shading rules.
            content.Add(new Atoms.Name("Extend"), ext);
            dict.Write(writer);
        }

    }
}
