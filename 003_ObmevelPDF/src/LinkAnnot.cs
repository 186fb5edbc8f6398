using System;
using System.Drawing;
using Obmevel.Encryption;
using Obmevel.PDF.Atoms;

namespace Obmevel.PDF
{
	/// <summary>
	/// Clickable link area on a page, with an optional coloured border and an optional action.
	/// </summary>
	public class LinkAnnot : Annot
	{
		// Attributes
		private Color _color;
		private RectangleF _rect;
		private float _borderWidth;
		private Action _action;
		
		
		// Constructors
		public LinkAnnot()
		{
			_color			= Color.Transparent;
			_rect			= new RectangleF(0, 0, 0, 0);
			_borderWidth	= 0;
			_action			= null;
		}
		
		
		// Properties
		/// <summary>
		/// Gets or sets a System.Drawing.Color value that represents
		/// the line color used by the Annot instance.
		/// If the color is set to Color.Transparent no color
		/// entry is written.
		/// </summary>
		public Color									Color
		{
			get { return _color; }
			set { _color = value; }
		}
		
		/// <summary>
		/// Gets or sets a System.Drawing.RectangleF
		/// that represents the bounds of the Annot in the current page.
		/// </summary>
		public RectangleF								Rect
		{
			get { return _rect; }
			set { _rect = value; }
		}
		
		/// <summary>
		/// Gets or sets a float value that represents the with
		/// of the Annot's border.
		/// If the BorderWidth is 0 then the Annot will has no border.
		/// </summary>
		public float									BorderWidth
		{
			get { return _borderWidth; }
			set { _borderWidth = value; }
		}

		/// <summary>
		/// Gets or sets an Action instance that will be performed
		/// when the user click in the Annot area.
		/// </summary>
		public Action									Action
		{
			get { return _action; }
			set { _action = value; }
		}
		

		// Members
		/// <summary>
		/// Writes all the contents of the LinkAnnot object in the Pdf document.
		/// </summary>
		/// <param name="writer">
		/// The Writer object that will be used to write all the bytes
		/// of the LinkAnnot object in the Pdf file.
		/// </param>
		protected override void WriteBody(Writer writer)
		{
			// *** OBJECT DICTIONARY
			// Initializing dictionary
			Dictionary dictionary = new Dictionary();
			dictionary.WrapBound = 1;
			Dictionary.EntryCollection entries = dictionary.Content;

			// Adding object dictionary entries
			entries.Add(new Name("Type"), new Name("Annot"));
			entries.Add(new Name("Subtype"), new Name("Link"));
			
			// Add color if the link has a border
			if(_color != Color.Transparent)
			{
				Atoms.Array c = new Atoms.Array();
				// The C entry takes components from 0 to 1. For example, a component of 128 gives
				// about 0.502.
				float r = _color.R / 255f;
				float g = _color.G / 255f;
				float b = _color.B / 255f;
				c.Content.Add(new Real(r));
				c.Content.Add(new Real(g));
				c.Content.Add(new Real(b));
				entries.Add(new Name("C"), c);
			}

			// Add rectangle values for drawing the link area
			entries.Add(new Name("Rect"), new Atoms.Rectangle(_rect));

			// Add the border configuration
			Atoms.Array border = new Atoms.Array();
			// Border array: horizontal and vertical corner radius 0, then the width. A width of 0
			// draws no border.
			border.Content.Add(new Real(0));
			border.Content.Add(new Real(0));
			border.Content.Add(new Real(_borderWidth));
			entries.Add(new Name("Border"), border);

			// Add the link effect, we set it to "N" because
			// the link should be seen without any effect
			entries.Add(new Name("H"), new Name("N"));

			// Add the Action of the link when the user clicks in it
			if(_action != null)
			{
				// The action is referenced as a separate indirect object, not written inline.
				entries.Add(new Name("A"), new Reference(_action));
			}

			dictionary.Write(writer);
		}
	}
}
