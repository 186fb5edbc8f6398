/*
 * Stores a rectangle as left, top, width and height, all zero at construction, with plain getters
 * and setters that store any value as given.
 */
namespace Obmevel.Drawing.Layout.Text
{
	public class Scene
	{
		private float	_left;
		private float	_top;
		private float	_width;
		private float	_height;

		public Scene()
		{
			_left	= _top = _width = _height = 0;
		}

		public float Left { get { return _left; } set { _left = value; } }
		public float Top { get { return _top; } set { _top = value; } }
		public float Width { get { return _width; } set { _width = value; } }
		public float Height { get { return _height; } set { _height = value; } }
	}
}
