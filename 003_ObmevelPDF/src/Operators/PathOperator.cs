namespace Obmevel.PDF.Operators
{
	/// <summary>
	/// Builds paths and paints them with the fill, stroke and clip flags current at OutPath.
	/// </summary>
	public class PathOperator : Operator
	{
		bool _fill;
		bool _stroke;
		bool _clip;
		/// <summary>
		/// Alternate selects the even-odd rule, giving W*, B* and f* instead of W, B and f.
		/// </summary>
		bool _alternate;

		public PathOperator()
		{
			_fill      = false;
			_stroke    = false;
			_clip      = false;
			_alternate = false;
		}

		/// <summary>
		/// Установка метода заливки при заливании внутренней картинкой и для маски- вырезания и вставки контуров
		/// </summary>
		public bool Alternate
		{
			get { return _alternate; }
			set { _alternate = value; }
		}

		/// <summary>
		/// Указание, что текущий контур будет заливаться
		/// </summary>
		public bool Fill
		{
			get { return _fill; }
			set { _fill = value; }
		}

		/// <summary>
		/// Указание, что текущий контур будет обводиться
		/// </summary>
		public bool Stroke
		{
			get { return _stroke; }
			set { _stroke = value; }
		}

		/// <summary>
		/// Указание, что текущий контур будет служить для отсечения лишних описываемых далее объектов
		/// </summary>
		public bool Clip
		{
			get { return _clip; }
			set { _clip = value; }
		}

		/// <summary>
		/// Процедура смены рисунка, которым будет заливаться путь
		/// </summary>
		/// <param name="pattern">Ссылка на объект рисунка</param>
		/// <returns>Нет</returns>
		public void FillPattern(Pattern pattern)
		{
			// A null pattern writes nothing, even when the operator is active.
			if(pattern == null)
			{
				return;
			}

			if(_active)
			{
				// The Pattern color space has to be selected before scn can name a pattern.
				_writer.Write("/Pattern cs ");
				_writer.Write("/");
				_writer.Write(pattern.ResourceName());
				_writer.Write(" scn ");
				_writer.Write(Obmevel.Utils.Constants.NewLineByte);
				_empty = false;
			}
		}

		/// <summary>
		/// Процедура смены цвета, которым будет заливаться путь
		/// </summary>
		/// <param name="red">Красная компонента</param>
		/// <param name="green">Зелёная компонента</param>
		/// <param name="blue">Синяя компонента</param>
		/// <returns>Нет</returns>
		public void FillColor(float red, float green, float blue)
		{
			// Every command writes only while the operator is active; otherwise the call is
			// ignored.
			if(_active)
			{
				_writer.Write(red);
				_writer.Write(" ");
				_writer.Write(green);
				_writer.Write(" ");
				_writer.Write(blue);
				// Lowercase rg sets the fill color; components are expected in 0 to 1.
				_writer.Write (" rg ");
				_empty = false;
			}
		}

		/// <summary>
		/// Процедура смены цвета, которым будет обводиться контур
		/// </summary>
		/// <param name="red">Красная компонента</param>
		/// <param name="green">Зелёная компонента</param>
		/// <param name="blue">Синяя компонента</param>
		/// <returns>Нет</returns>
		public void StrokeColor(float red, float green, float blue)
		{
			if(_active)
			{
				_writer.Write(red);
				_writer.Write(" ");
				_writer.Write(green);
				_writer.Write(" ");
				_writer.Write(blue);
				// Uppercase RG sets the stroke color, separate from the fill color.
				_writer.Write(" RG ");
				_empty = false;
			}
		}

		/// <summary>
		/// Процедура установки толщины линии контура в текущих единицах измерения
		/// </summary>
		/// <param name="value">Значение толщины линии контура</param>
		/// <returns>Нет</returns>
		public void LineWidth(float value)
		{
			if(_active)
			{
				_writer.Write(value);
				_writer.Write(" w ");
				_empty = false;
			}
		}

		/// <summary>
		/// Процедура установки способа завершения линии контура при обводке
		/// </summary>
		/// <param name="value">Число от 0 до 2</param>
		/// <returns>Нет</returns>
		public void LineCap(int value)
		{
			// The value is written as given, with no check on its range.
			if(_active)
			{
				_writer.Write(value);
				_writer.Write(" J ");
				_empty = false;
			}
		}

		/// <summary>
		/// Процедура установки предела, после которого соединится изломы линий контура
		/// </summary>
		/// <param name="value">Значение в текущих единицах измерения</param>
		/// <returns>Нет</returns>
		public void LineMiterLimit(float value)
		{
			if(_active)
			{
				_writer.Write(value);
				_writer.Write(" M ");
				_empty = false;
			}
		}
		
		/// <summary>
		/// Процедура установки способа соединения линии контура при обводке
		/// </summary>
		/// <param name="value">Число от 0 до 2</param>
		/// <returns>Нет</returns>
		public void LineJoin(int value)
		{
			if(_active)
			{
				_writer.Write(value);
				_writer.Write(" j ");
				_empty = false;
			}
		}
		
		/// <summary>
		/// Процедура установки пунктирного способа обводки
		/// </summary>
		/// <param name="style">Стиль пунктира</param>
		/// <returns>Нет</returns>
		public void LinePattern(Obmevel.Drawing.PenStyle style)
		{
			if(_active)
			{
				// A null style writes "[] 0 d", which is a solid line.
				_writer.Write("[");

				if(style != null)
				{
					for(int i = 0, l = style.Pattern.Length; i < l; i++)
					{
						_writer.Write(style.Pattern[i]);
						if(i < l-1)
						{
							_writer.Write(" ");
						}
					}
				}

				_writer.Write("] ");

				if(style != null)
				{
					// The phase is the offset into the dash pattern at which the dash starts.
					_writer.Write(style.Phase);
				}
				else
				{
					_writer.Write(0);
				}

				_writer.Write(" d ");

				_empty = false;
			}
		}

		/// <summary>
		/// Процедура начала контура
		/// </summary>
		/// <param name="x">Горизонтальная позиция</param>
		/// <param name="y">Вертикальная позиция</param>
		/// <returns>Нет</returns>
		public void MoveTo(float x, float y)
		{
			if(_active)
			{
				_writer.Write(x);
				_writer.Write(" ");
				_writer.Write(y);
				_writer.Write(" m ");
				_empty = false;
			}
		}

		/// <summary>
		/// Процедура добавления линии к контуру
		/// </summary>
		/// <param name="x">Горизонтальная позиция</param>
		/// <param name="y">Вертикальная позиция</param>
		/// <returns>Нет</returns>
		public void LineTo(float x, float y)
		{
			if(_active)
			{
				_writer.Write(x);
				_writer.Write(" ");
				_writer.Write(y);
				_writer.Write(" l ");
				_empty = false;
			}
		}

		/// <summary>
		/// Процедура добавления кривой Безье к контуру
		/// </summary>
		/// <param name="x1">Первая контрольная горизонтальная позиция</param>
		/// <param name="y1">Первая контрольная вертикальная позиция</param>
		/// <param name="x2">Вторая контрольная горизонтальная позиция</param>
		/// <param name="y2">Вторая контрольная вертикальная позиция</param>
		/// <param name="x3">Конечная горизонтальная позиция</param>
		/// <param name="y3">Конечная вертикальная позиция</param>
		/// <returns>Нет</returns>
		public void CurveTo(float x1, float y1, float x2, float y2, float x3, float y3)
		{
			if(_active)
			{
				_writer.Write(x1);
				_writer.Write(" ");
				_writer.Write(y1);
				_writer.Write(" ");
				_writer.Write(x2);
				_writer.Write(" ");
				_writer.Write(y2);
				_writer.Write(" ");
				_writer.Write(x3);
				_writer.Write(" ");
				_writer.Write(y3);
				_writer.Write(" c ");
				_empty = false;
			}
		}

		/// <summary>
		/// Процедура завершения текущего контура
		/// </summary>
		/// <returns>Нет</returns>
		public void ClosePath()
		{
			if(_active)
			{
				// Closes the current subpath with a straight segment back to its start point.
				_writer.Write("h ");
				_empty = false;
			}
		}

		/// <summary>
		/// Процедура вывода текущего контура с заданными параметрами
		/// </summary>
		/// <returns>Нет</returns>
		public void OutPath()
		{
			if(_active)
			{
				if(_alternate)
				{
					// The clip operator goes before the painting operator, which the path painting
					// syntax requires.
					if(_clip)
					{
						_writer.Write("W* ");
					}

					if(_fill && _stroke)
					{
						_writer.Write("B* ");
					}

					if(!_fill && !_stroke)
					{
						// With neither fill nor stroke, n ends the path without painting, for
						// example a clip-only path.
						_writer.Write("n ");
					}

					if(_fill && !_stroke)
					{
						_writer.Write("f* ");
					}

					if(!_fill && _stroke)
					{
						// Stroking does not depend on the winding rule, so both branches use S.
						_writer.Write("S ");
					}
				}
				else
				{
					if(_clip)
					{
						_writer.Write("W ");
					}

					if(_fill && _stroke)
					{
						_writer.Write("B ");
					}

					if(!_fill && !_stroke)
					{
						_writer.Write("n ");
					}

					if(_fill && !_stroke)
					{
						_writer.Write("f ");
					}

					if(!_fill && _stroke)
					{
						_writer.Write("S ");
					}
				}

				_writer.Write(Obmevel.Utils.Constants.NewLineByte);
				// All paint flags are reset, so each path must set them again before its OutPath.
				_fill      = false;
				_stroke    = false;
				_clip      = false;
				_alternate = false;
 				_empty     = false;
			}
		}
	}
}
