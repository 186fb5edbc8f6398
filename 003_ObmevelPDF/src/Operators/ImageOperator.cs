namespace Obmevel.PDF.Operators
{
	/// <summary>
	/// Draws an image XObject scaled to width and height at the set position.
	/// </summary>
	public class ImageOperator : Operator
	{
		float _xPos;
		float _yPos;
		float _width;
		float _height;

		public ImageOperator() : base()
		{
			_xPos   = 0.0f;
			_yPos   = 0.0f;
			_width  = 0.0f;
			_height = 0.0f;
		}

		/// <summary>
		/// Установка позиции вывода изображения
		/// </summary>
		/// <param name="x">Горизонтальная позиция</param>
		/// <param name="y">Вертикальная позиция</param>
		public void Position(float x, float y)
		{
			_xPos = x;
			_yPos = y;
		}

		/// <summary>
		/// Установка масштаба вывода изображения
		/// </summary>
		/// <param name="width">Ширина изображения</param>
		/// <param name="height">Высота изображения</param>
		public void Size(float width, float height)
		{
			_width  = width;
			_height = height;
		}

		/// <summary>
		/// Процедура вывода изображения
		/// </summary>
		/// <param name="image">Ссылка на изображение</param>
		/// <returns>Нет</returns>
		public void OutImage(Image image)
		{
			if(_active && image != null)
			{
				// The cm matrix [w 0 0 h x y] maps the unit square of the image onto the target
				// box; a width of 100 at x 20 spans 20 to 120.
				_writer.Write(_width);
				_writer.Write(" ");
				_writer.Write("0 0 ");
				_writer.Write(_height);
				_writer.Write(" ");
				_writer.Write(_xPos);
				_writer.Write(" ");
				_writer.Write(_yPos);
				_writer.Write(" ");
				_writer.Write("cm ");
				_writer.Write("/");
				// The resource name must match the one registered in the page resources for Do to
				// find the image.
				_writer.Write(image.ResourceName());
				_writer.Write(" Do");
				_writer.Write(Obmevel.Utils.Constants.NewLineByte);

				_empty = false;
			}
		}
	}
}
