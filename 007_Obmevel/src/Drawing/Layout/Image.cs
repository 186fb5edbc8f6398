/*
 * Represents a picture block that lays itself out and paints itself. If no image object has been
 * set, Measure or Draw loads the picture from the Source path and keeps it in the field, so later
 * calls reuse it. Measure fills only the dimensions that are still zero, using the picture's pixel
 * size converted to points. Draw saves the graphics state and clip. It then paints the background,
 * the picture inset from the borders and paddings, and the borders, and restores the clip and
 * state in reverse order. The converter, compressor and transparent colour are passed to
 * graphics.DrawImage as they are.
 */
using Obmevel.Utils;
using Obmevel.Drawing.Imaging.Converters;
using Obmevel.Drawing.Imaging.Compressors;

namespace Obmevel.Drawing.Layout 
{
	public class Image : Block
	{
		private string _source;
		/// <summary>
		/// Cached picture: either assigned directly or filled from Source the first time Measure or
		/// Draw runs.
		/// </summary>
		private System.Drawing.Image _internalImage;
		private bool _keepRatio;
		private IConverter _converter;
		private ICompressor _compressor;
		private System.Drawing.Color _transparentColor;
		/// <summary>
		/// When true, Draw passes a fresh Clone of the cached picture on every call rather than the
		/// cached instance.
		/// </summary>
		private bool _duplicate;

		public Image()
		{
			_source = null;
			_internalImage = null;
			_keepRatio = false;
			_converter = null;
			_compressor = null;
			// Defaults to Color.Transparent.
			_transparentColor = System.Drawing.Color.Transparent;
			_duplicate = false;
		}

		/// <summary>
		/// Путь.
		/// </summary>
		public string Source
		{
			get
			{
				return _source;
			}
			set
			{
				_source = value;
			}
		}
		/// <summary>
		/// Объект Image.
		/// </summary>
		public System.Drawing.Image InternalImage
		{
			get
			{
				return _internalImage;
			}
			set
			{
				_internalImage = value;
			}
		}
		/// <summary>
		/// Сохранять пропорции.
		/// </summary>
		public bool KeepRatio
		{
			get
			{
				return _keepRatio;
			}
			set
			{
				_keepRatio = value;
			}
		}
		/// <summary>
		/// Конвертер изображения.
		/// <para>Если конвертер является Null (по умолчанию), то применяется конвертер по умолчанию.</para>
		/// </summary>
		public IConverter Converter
		{
			get
			{
				return _converter;
			}
			set
			{
				_converter = value;
			}
		}
		/// <summary>
		/// Компрессор изображения.
		/// <para>Если компрессор является Null (по умолчанию), то применяется компрессор по умолчанию.</para>
		/// </summary>
		public ICompressor Compressor
		{
			get
			{
				return _compressor;
			}
			set
			{
				_compressor = value;
			}
		}
		/// <summary>
		/// Прозрачный цвет.
		/// </summary>
		public System.Drawing.Color TransparentColor
		{
			get
			{
				return _transparentColor;
			}
			set
			{
				_transparentColor = value;
			}
		}
		public bool Duplicate
		{
			get
			{
				return _duplicate;
			}
			set
			{
				_duplicate = value;
			}
		}

		public override void Draw(IGraphics graphics)
		{
			// Сохраняем состояние графики.
			GraphicsState state = graphics.State;
			// Координаты отступа от "левого верха".
			System.Drawing.PointF offset = ClientToView(0, 0);
			// X и Y из левого верха.
			float left = offset.X;
			float top = offset.Y;
			// Устанавливаем границы области рисования.
			graphics.SaveClip(left, top, _width, _height);

			DrawBackground(graphics, left, top, _width, _height, _backColor);

			Borders borders = new Borders(_borders);
			Paddings paddings = new Paddings(_paddings);

			// The inset is half of each border width plus the padding on that side. For example,
			// left border 2 and padding 3 give dl = 4; with the same on the right, a
			// 100-point-wide block leaves iw = 92.
			float dl = borders.Left.Width / 2 + paddings.Left;
			float dt = borders.Top.Width / 2 + paddings.Top;
			float dr = borders.Right.Width / 2 + paddings.Right;
			float db = borders.Bottom.Width / 2 + paddings.Bottom;
			float ix = left + dl;
			float iy = top + dt;
			float iw = _width - dl - dr;
			float ih = _height - dt - db;
			// Рисуем.
			if(_internalImage == null)
			{
				// Lazy load from the path; the loaded picture stays in _internalImage, so later
				// draws use it and do not read the file again.
				_internalImage = System.Drawing.Image.FromFile(_source);
			}
			System.Drawing.Image image = _internalImage;
			if(_duplicate)
			{
				image = (System.Drawing.Image)_internalImage.Clone();
			}
			graphics.DrawImage(image, _converter, _compressor, ix, iy, iw, ih, _transparentColor);

			// Borders are drawn after the picture so that they overlay its edges.
			DrawBorders(graphics, left, top, _width, _height, _borders);

			graphics.RestoreClip();
			graphics.State = state;
		}

		/// <summary>
		/// Fills only dimensions that are still zero. The width is taken from the picture when it
		/// is fixed and zero, or, when it is not fixed, when no percentage is set.
		/// </summary>
		public override void Measure(IGraphics graphics)
		{
			if(_internalImage == null)
			{
				_internalImage = System.Drawing.Image.FromFile(_source);
			}
			if(_widthIsFixed)
			{
				if(_width == 0)
				{
					_width = Obmevel.Utils.Converter.PixelsToPoints(_internalImage.Width);
				}
			}else
			{
				if(_widthPercentage == 0f)
				{
					_width = Obmevel.Utils.Converter.PixelsToPoints(_internalImage.Width);
				}
			}
			// With KeepRatio the height follows the width: a 200x100 px picture at width 150 gives
			// height 75. The Width != 0 check prevents division by zero.
			if(_height == 0)
			{
				if(_keepRatio && _internalImage.Width != 0)
				{
					_height = (float)_internalImage.Height / (float)_internalImage.Width * _width;
				}else
				{
					_height = Obmevel.Utils.Converter.PixelsToPoints(_internalImage.Height);
				}
			}
		}
	}
}
