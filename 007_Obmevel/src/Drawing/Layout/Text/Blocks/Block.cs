/*
 * Base for text layout blocks, holding a width, a height and an ascent that start at zero and are
 * set freely through their properties; Line and Unit extend it.
 */
namespace Obmevel.Drawing.Layout.Text.Blocks
{
	public class Block
	{
		/* Constructors */
		
		public Block()
		{
			_width = 0.0f;
			_height = 0.0f;
			_ascent = 0.0f;
		}
		
		
		/* Properties */
		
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
		
		
		// ascent
		
		public float Ascent
		{
			get
			{
				return _ascent;
			}
			set
			{
				_ascent = value;
			}
		}
		
		
		/* Fields */
		
		protected float _width;
		protected float _height;
		protected float _ascent;
		
	}
}
