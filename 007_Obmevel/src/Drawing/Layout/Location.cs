/*
 * Holds a rectangle's left, top, width and height together with a rotation angle and a rotation
 * base. No value is checked or converted, so any value, including a negative one, is stored
 * exactly as given.
 */
namespace Obmevel.Drawing.Layout 
{
	public class Location
	{
		private float _left;
		private float _top;
		private float _width;
		private float _height;
		private float _rotationAngle;
		private RotationBase _rotationBase;

		/// <summary>
		/// Default: a zero rectangle, zero angle and rotation around the Center base.
		/// </summary>
		public Location(): this(0f, 0f, 0f, 0f, 0f, RotationBase.Center){}
		public Location(float left, float top, float width, float height, float rotationAngle, RotationBase rotationBase)
		{
			_left = left;
			_top = top;
			_width = width;
			_height = height;
			_rotationAngle = rotationAngle;
			_rotationBase = rotationBase;
		}

		/// <summary>
		/// Левый отступ.
		/// </summary>
		public float Left
		{
			get
			{
				return _left;
			}
			set
			{
				_left = value;
			}
		}
		/// <summary>
		/// Верхний отступ.
		/// </summary>
		public float Top
		{
			get
			{
				return _top;
			}
			set
			{
				_top = value;
			}
		}
		/// <summary>
		/// Ширина.
		/// </summary>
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
		/// <summary>
		/// Высота.
		/// </summary>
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
		/// <summary>
		/// Угол.
		/// </summary>
		public float RotationAngle
		{
			get
			{
				return _rotationAngle;
			}
			set
			{
				_rotationAngle = value;
			}
		}
		/// <summary>
		/// Точка вращения.
		/// </summary>
		public RotationBase RotationBase
		{
			get
			{
				return _rotationBase;
			}
			set
			{
				_rotationBase = value;
			}
		}
	}
}
