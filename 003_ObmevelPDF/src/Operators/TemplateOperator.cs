namespace Obmevel.PDF.Operators
{
	/// <summary>
	/// Places a form XObject template at a position with no scaling.
	/// </summary>
	public class TemplateOperator : Operator
	{
		float _xPos;
		float _yPos;

		public TemplateOperator() : base()
		{
			_xPos   = 0.0f;
			_yPos   = 0.0f;
		}

		/// <summary>
		/// Установка позиции вывода шаблонов
		/// </summary>
		/// <param name="x">Горизонтальная позиция</param>
		/// <param name="y">Вертикальная позиция</param>
		public void Position(float x, float y)
		{
			_xPos = x;
			_yPos = y;
		}

		/// <summary>
		/// Процедура вывода шаблонов
		/// </summary>
		/// <param name="template">Ссылка на шаблон</param>
		/// <returns>Нет</returns>
		public void OutTemplate(Template template)
		{
			if(_active && template != null)
			{
				// The identity scale plus translation only shifts the origin to the set position,
				// so the template keeps its own size.
				_writer.Write("1 0 0 1");
				_writer.Write(" ");
				_writer.Write(_xPos);
				_writer.Write(" ");
				_writer.Write(_yPos);
				_writer.Write(" ");
				_writer.Write("cm ");
				_writer.Write("/");
				// The name must match the template registered in the page XObject resources.
				_writer.Write(template.ResourceName());
				_writer.Write(" Do");
				_writer.Write(Obmevel.Utils.Constants.NewLineByte);

				_empty = false;
			}
		}
	}
}
