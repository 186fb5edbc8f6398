/*
 * Holds a font name, size and colour as a mutable bundle of values. The default constructor gives
 * a null name, size 0 and Color.Transparent.
 */
using System.Drawing;

namespace Obmevel.HTML
{
	public class FontState
	{
		private string _name;

		private float _size;

		private Color _color;

		public string Name
		{
			get
			{
				return this._name;
			}
			set
			{
				this._name = value;
			}
		}

		public float Size
		{
			get
			{
				return this._size;
			}
			set
			{
				this._size = value;
			}
		}

		public Color Color
		{
			get
			{
				return this._color;
			}
			set
			{
				this._color = value;
			}
		}

		public FontState() : this(null, 0f, Color.Transparent)
		{
		}

		public FontState(string name, float size, Color color)
		{
			this._name = name;
			this._size = size;
			this._color = color;
		}
	}
}
