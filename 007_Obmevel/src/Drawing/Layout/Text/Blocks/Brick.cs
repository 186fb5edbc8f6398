/*
 * Text block pairing a mutable StringBuffer of characters with a style and an optional hyperlink;
 * the buffer starts empty, and the style and hyperlink start null.
 */
using Obmevel.Utils;

namespace Obmevel.Drawing.Layout.Text.Blocks
{
	public class Brick:Block
	{
		/* Constructors */
		
		public Brick()
		{
			_text = new StringBuffer();
			_style = null;
			_hyperlink = null;
		}
		
		
		/* Properties */
		
		// text
		
		public StringBuffer Text
		{
			get
			{
				return _text;
			}
			set
			{
				_text = value;
			}
		}
		
		
		// style
		
		public Style Style
		{
			get
			{
				return _style;
			}
			set
			{
				_style = value;
			}
		}
		
		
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
		
		
		/* Fields */
		
		private StringBuffer _text;
		private Style _style;
		private Hyperlink _hyperlink;
		
	}
}
