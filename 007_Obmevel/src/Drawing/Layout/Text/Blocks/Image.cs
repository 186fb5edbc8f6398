/*
 * Layout unit of type Image holding the image to draw, an optional hyperlink and an alignment that
 * defaults to bottom; its size comes from the inherited Width and Height.
 */
using System.Drawing;

namespace Obmevel.Drawing.Layout.Text.Blocks
{
	public class Image:Unit
	{
		/* Constructors */
		
		public Image()
		{
			_type = UnitType.Image;
			_hyperlink = null;
			_internalImage = null;
			_alignment = ImageAlignment.Bottom;
		}
		
		/* Properties */
		
		// hyperlink
		
		public Hyperlink Hyperlink
		{
			get
			{
				return _hyperlink;
			}
			set
			{
				_hyperlink = value;
			}
		}
		
		
		// internal image
		
		public System.Drawing.Image InternalImage
		{
			// The framework type is written in full because, inside this class, the bare name
			// Image means the class itself.
			get
			{
				return _internalImage;
			}
			set
			{
				_internalImage = value;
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
		
		private Hyperlink _hyperlink;
		private System.Drawing.Image _internalImage;
		private ImageAlignment _alignment;
		
	}
}
