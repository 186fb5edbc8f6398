/*
 * Atom of kind Image holding a System.Drawing image, the width, height and alignment to use for
 * it, and an optional hyperlink.
 */
using System.Drawing;

namespace Obmevel.Drawing.Layout.Text.Atoms
{
	public class ImageAtom:Atom
	{
		/* Constructors */
		
		public ImageAtom() : this(null, 0.0f, 0.0f, ImageAlignment.Bottom, null)
		{
			;
		}
		
		public ImageAtom(System.Drawing.Image internalImage, float width, float height, ImageAlignment alignment, Hyperlink hyperlink)
		{
			// Width and height are stored as given and are not read from the image. The
			// parameterless constructor leaves no image, zero size and bottom alignment.
			_type = AtomType.Image;
			_internalImage = internalImage;
			_width = width;
			_height = height;
			_alignment = alignment;
			_hyperlink = hyperlink;
		}
		
		
		/* Properties */
		
		// internal image
		
		public System.Drawing.Image InternalImage
		{
			get
			{
				return _internalImage;
			}
			set
			{
				_internalImage = value;
			}
		}
		
		
		// width
		
		public float Width
		{
			get
			{
				return _width;
			}
			set
			{
				_width = value;
			}
		}
		
		
		// height
		
		public float Height
		{
			get
			{
				return _height;
			}
			set
			{
				_height = value;
			}
		}
		
		
		// alignment
		
		public ImageAlignment Alignment
		{
			get
			{
				return _alignment;
			}
			set
			{
				_alignment = value;
			}
		}
		
		
		/* Fields */
		
		private System.Drawing.Image _internalImage;
		private float _width;
		private float _height;
		private ImageAlignment _alignment;
		
	}
}
