using System.Drawing;

namespace Obmevel.Drawing.Layout 
{
	/// <summary>
	/// Font, fill and spacing used to measure and draw text runs.
	/// </summary>
	public class Style
	{
		private Font _font;
		/// <summary>
		/// When set, LocalFont takes precedence over Font in both measuring and drawing.
		/// </summary>
		private LocalFont _localFont;
		/// <summary>
		/// Any variant other than Normal draws with a font 5 points smaller, floored at 1.
		/// </summary>
		private FontVariant _fontVariant;
		/// <summary>
		/// Applied to graphics by Utils.Helper.Update before drawing.
		/// </summary>
		private Brush _brush;
		private Pen _pen;
		/// <summary>
		/// Passed to graphics before characters are measured, so it affects character widths.
		/// </summary>
		private float _charSpacing;
		/// <summary>
		/// A WordSpacing or TabSpacing of 0 keeps the width measured from the font.
		/// </summary>
		private float _wordSpacing;
		private float _tabSpacing;

		#region Конструкторы.
		/// <summary>
		/// Стиль (пустого) текста.
		/// </summary>
		public Style(): this(null, null, null)
		{
		}
		/// <summary>
		/// Стиль текста.
		/// </summary>
		/// <param name="font">Поддерживаемый шрифт.</param>
		/// <param name="brush">Кисть.</param>
		public Style(Font font, Brush brush, Pen pen)
		{
			_font = font;
			_localFont = null;
			_fontVariant = FontVariant.Normal;
			_brush = brush;
			_pen = pen;
			_charSpacing = 0f;
			_wordSpacing = 0f;
			_tabSpacing = 0f;
		}
		#endregion

		/// <summary>
		/// Поддерживаемый шрифт.
		/// </summary>
		public Font Font
		{
			set
			{
				_font = value;
			}
			get
			{
				return _font;
			}
		}

		public LocalFont LocalFont
		{
			get
			{
				return _localFont;
			}
			set
			{
				_localFont = value;
			}
		}

		/// <summary>
		/// Стиль отображения шрифта (обычный, подстрочный, надстрочный).
		/// </summary>
		public FontVariant FontVariant
		{
			get
			{
				return _fontVariant;
			}
			set
			{
				_fontVariant = value;
			}
		}

		/// <summary>
		/// Кисть.
		/// </summary>
		public Brush Brush
		{
			get
			{
				return _brush;
			}
			set
			{
				_brush = value;
			}
		}

		/// <summary>
		/// Карандаш.
		/// </summary>
		public Pen Pen
		{
			get
			{
				return _pen;
			}
			set
			{
				_pen = value;
			}
		}

		/// <summary>
		/// Интервал между символами.
		/// </summary>
		public float CharSpacing
		{
			get
			{
				return _charSpacing;
			}
			set
			{
				_charSpacing = value;
			}
		}

		/// <summary>
		/// Ширина пробела.
		/// <para>Если 0, то берётся ширина из шрифта.</para>
		/// </summary>
		public float WordSpacing
		{
			get
			{
				return _wordSpacing;
			}
			set
			{
				_wordSpacing = value;
			}
		}

		/// <summary>
		/// Ширина табуляции.
		/// <para>Если 0, то берётся ширина из шрифта.</para>
		/// </summary>
		public float TabSpacing
		{
			get
			{
				return _tabSpacing;
			}
			set
			{
				_tabSpacing = value;
			}
		}
	}
}
