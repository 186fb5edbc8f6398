/*
 * Layout line made of a unit collection plus an indent, an active width, an active count and a
 * wrapped flag. The collection is created once and never replaced, since Units has no setter. The
 * other values start at zero or false and are set from outside.
 */
namespace Obmevel.Drawing.Layout.Text.Blocks
{
	public class Line:Block
	{
		/* Constructors */
		
		public Line()
		{
			_units = new UnitCollection();
			_indent = 0.0f;
			_activeWidth = 0.0f;
			_activeCount = 0;
			_wrapped = false;
		}
		
		
		/* Properties */
		
		// units
		
		public UnitCollection Units
		{
			get
			{
				return _units;
			}
		}
		
		
		// indent
		
		public float Indent
		{
			get
			{
				return _indent;
			}
			set
			{
				_indent = value;
			}
		}
		
		
		// active width
		
		public float ActiveWidth
		{
			get
			{
				return _activeWidth;
			}
			set
			{
				_activeWidth = value;
			}
		}
		
		
		// active count
		
		public int ActiveCount
		{
			get
			{
				return _activeCount;
			}
			set
			{
				_activeCount = value;
			}
		}
		
		
		// wrapped
		
		public bool Wrapped
		{
			get
			{
				return _wrapped;
			}
			set
			{
				_wrapped = value;
			}
		}
		
		
		/* Fields */
		
		private UnitCollection _units;
		private float _indent;
		private float _activeWidth;
		private int _activeCount;
		private bool _wrapped;
		
	}
}
