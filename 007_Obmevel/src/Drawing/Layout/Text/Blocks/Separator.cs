/*
 * Unit of type Separator carrying a style and an optional hyperlink. Its subtype is read-only and
 * set through the protected field: Default here, and EOL or EOP in the two subclasses.
 */
namespace Obmevel.Drawing.Layout.Text.Blocks
{
	public class Separator:Unit
	{
		/* Constructors */
		
		public Separator()
		{
			_type = UnitType.Separator;
			_subtype = SeparatorType.Default;
			_style = null;
			_hyperlink = null;
		}
		
		
		/* Properties */
		
		// subtype
		
		public SeparatorType Subtype
		{
			get
			{
				return _subtype;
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
		
		protected SeparatorType _subtype;
		protected Style _style;
		protected Hyperlink _hyperlink;
		
	}
}
