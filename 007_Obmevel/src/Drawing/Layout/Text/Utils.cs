/*
 * Holds text-layout helpers. ComposeUnits turns a flat run of character and image atoms into
 * units: separators for space, tab, CR and LF; words split into bricks wherever the style or
 * hyperlink changes; and inline image blocks. AdjustLine grows a line's ascent and height to fit
 * the line's inline images, sets each image's vertical offset and then empties the image list.
 * Align sets each line's indent and, for justified text, the extra width of its gaps. Helper
 * applies a style and hyperlink to the graphics while drawing, and shrinks non-normal font
 * variants by 5 the same way ComposeUnits does.
 */
using System;
using System.Drawing;
using Obmevel.Drawing.Layout.Text.Atoms;
using Obmevel.Drawing.Layout.Text.Blocks;
using Obmevel.Utils;

namespace Obmevel.Drawing.Layout.Text
{
	public class Utils
	{
		/// <summary>
		/// Преобразовать атомы в единицы.
		/// </summary>
		/// <param name="atoms">Коллекция атомов.</param>
		/// <param name="graphics">Объект Graphics.</param>
		/// <returns>Коллекция единиц.</returns>
		public static UnitCollection ComposeUnits(AtomCollection atoms, IGraphics graphics)
		{
			UnitCollection units = new UnitCollection();
			// The word and brick currently open. Both are reset to null after each separator or
			// image, so the next character starts a new word.
			Word word = null;
			Brick brick = null;
			// Metrics of the current style, recomputed only when the style reference changes.
			float ascent = 0, descent = 0, height = 0;
			float w;
			Style style = null;
			Hyperlink hyperlink = null;

			int i = 0;
			int j = atoms.Size;
			for(;i < j;i++)
			{
				Atom atom = atoms[i];
				switch(atom.Type)
				{
					case AtomType.Char:
						CharAtom charAtom = (CharAtom)atom;
						bool styleChanged = false;

						// Reference comparison: consecutive atoms that share one Style object skip
						// the font setup. A null style becomes DefaultStyle, which never equals
						// the next null, so the setup runs again for each unstyled character.
						if(style != charAtom.Style)
						{
							style = charAtom.Style;
							if(style == null)
							{
								style = Text.DefaultStyle;
							}

							LocalFont localFont = style.LocalFont;
							Font font = style.Font;
							if(localFont != null)
							{
								graphics.LocalFont = localFont;
							}else
							{
								graphics.Font = font;
							}
							graphics.CharSpacing = style.CharSpacing;

							// The metrics are read from the full-size font before any variant
							// shrink, so subscript and superscript characters keep the full-size
							// height and descent.
							FontMetrics fontMetrics = graphics.FontMetrics;
							ascent = fontMetrics.Ascent;
							descent = fontMetrics.Descent;
							height = fontMetrics.Height;

							if(style.FontVariant != FontVariant.Normal)
							{
								if(localFont != null)
								{
									// Shrinks by 5 points with a floor of 1: size 12 gives 7, and
									// size 4 gives -1, which becomes 1.
									float ls = localFont.Size - 5;
									if(ls <= 0){
										ls = 1;
									}
									graphics.LocalFont = new LocalFont(localFont.Name, ls, localFont.Style);
								}else
								{
									float fs = font.Size - 5;
									if(fs <= 0){
										fs = 1;
									}
									graphics.Font = new Font(font.Name, fs, font.Style);
								}
								// For subscript, the ascent becomes the reduced font's height
								// minus the full-size descent.
								if(style.FontVariant == FontVariant.Subscript)
								{
									ascent = graphics.FontMetrics.Height - descent;
								}
							}

							styleChanged = true;
						}
						// Measured with the font currently set on graphics, which is the reduced
						// one for variants.
						w = graphics.CharWidth(charAtom.Char);
						Separator separator = null;
						switch(charAtom.Char)
						{
							case ' ':
								separator = new SpaceSeparator();
								break;
							case '\t':
								separator = new TabSeparator();
								break;
							case '\r':
								separator = new EOLSeparator();
								break;
							case '\n':
								separator = new EOPSeparator();
								break;
						}
						if(separator != null)
						{
							hyperlink = charAtom.Hyperlink;
							separator.Width = w;
							separator.Height = height;
							separator.Ascent = ascent;
							separator.Style = style;
							separator.Hyperlink = hyperlink;

							// A nonzero style width overrides the font width for Space and Tab.
							// EOL and EOP always get width 10.
							switch(separator.Subtype)
							{
								case SeparatorType.Space:
									if(style.WordSpacing != 0)
									{
										separator.Width = style.WordSpacing;
									}
									break;
								case SeparatorType.Tab:
									if(style.TabSpacing != 0)
									{
										separator.Width = style.TabSpacing;
									}
									break;
								case SeparatorType.EOL:
									separator.Width = 10;
									break;
								case SeparatorType.EOP:
									separator.Width = 10;
									break;
							}
							units.Add(separator);
							word = null;
							brick = null;
						}else
						{
							// A new brick starts when no word is open, the style changed or the
							// hyperlink differs. A new word starts only when none is open, so a
							// style change mid-word adds a brick to the same word. The word's
							// ascent and height become the maximum over its bricks.
							if(word == null || styleChanged || hyperlink != charAtom.Hyperlink)
							{
								hyperlink = charAtom.Hyperlink;
								if(word == null)
								{
									word = new Word();
									units.Add(word);
								}
								brick = new Brick();
								brick.Ascent = ascent;
								brick.Height = height;
								brick.Style = style;
								brick.Hyperlink = hyperlink;
								if(word.Ascent < ascent)
								{
									word.Ascent = ascent;
								}
								if(word.Height < height)
								{
									word.Height = height;
								}
								word.Bricks.Add(brick);
							}
							word.Width += w;
							brick.Width += w;
							brick.Text.Add(charAtom.Char);
						}
						break;

					case AtomType.Image:
						ImageAtom imageAtom = (ImageAtom)atom;
						Blocks.Image image = new Blocks.Image();
						hyperlink = imageAtom.Hyperlink;
						// An explicit positive size wins; otherwise the pixel size is converted to
						// points. The image's ascent stays 0 until AdjustLine sets it.
						if(imageAtom.Width > 0)
						{
							image.Width = imageAtom.Width;
						}else
						{
							image.Width = Converter.PixelsToPoints(imageAtom.InternalImage.Width);
						}
						if(imageAtom.Height > 0)
						{
							image.Height = imageAtom.Height;
						}else
						{
							image.Height = Converter.PixelsToPoints(imageAtom.InternalImage.Height);
						}
						image.Ascent = 0;
						image.Hyperlink = hyperlink;
						image.InternalImage = imageAtom.InternalImage;
						image.Alignment = imageAtom.Alignment;
						units.Add(image);
						word = null;
						brick = null;
						break;
				}
			}

			return units;
		}

		/// <summary>
		/// lh is the tallest image. When the images are shorter than the line ascent, la equals
		/// that ascent. Otherwise la is the largest per-alignment need: Top 0, Middle
		/// (lh+ascent)/2, Bottom lh.
		/// </summary>
		public static void AdjustLine(Line line, ImageCollection images)
		{
			if(images.Size == 0)
			{
				return;
			}

			float lh = 0;
			float la = 0;

			int i = 0;
			int j = images.Size;
			Blocks.Image image;
			for(;i < j;i++)
			{
				image = images[i];
				if(lh < image.Height)
				{
					lh = image.Height;
				}
			}

			if(lh < line.Ascent)
			{
				lh = line.Ascent;
				la = line.Ascent;
			}else
			{
				float la0;
				i = 0;
				j = images.Size;
				for(;i < j;i++)
				{
					image = images[i];
					la0 = 0;
					switch(image.Alignment)
					{
						case ImageAlignment.Top:
							la0 = 0;
							break;
						case ImageAlignment.Middle:
							la0 = (lh + line.Ascent) / 2;
							break;
						case ImageAlignment.Bottom:
							la0 = lh;
							break;
					}
					if(la < la0)
					{
						la = la0;
					}
				}
			}

			// The descent is kept. For example, ascent 10, height 14 (d=4) and one Bottom image of
			// height 20 give ascent 20; the height is raised to 20, then to 24 to keep d. The
			// image's ascent becomes 20 - 20 = 0.
			float d = line.Height - line.Ascent;

			if(line.Ascent < la)
			{
				line.Ascent = la;
			}
			if(line.Height < lh)
			{
				line.Height = lh;
			}
			if(line.Ascent + d > line.Height)
			{
				line.Height = line.Ascent + d;
			}

			i = 0;
			j = images.Size;
			for(;i < j;i++)
			{
				image = images[i];
				switch(image.Alignment)
				{
					case ImageAlignment.Top:
						image.Ascent = 0;
						break;
					case ImageAlignment.Middle:
						image.Ascent = (lh - image.Height) / 2;
						break;
					case ImageAlignment.Bottom:
						image.Ascent = lh - image.Height;
						break;
				}
				// An image taller than lh cannot occur, but a Middle or Bottom image in a
				// short-image line could go negative when lh is the line ascent; it is clamped to
				// 0.
				if(image.Ascent < 0)
				{
					image.Ascent = 0;
				}
			}

			// Emptied so that the caller can reuse the collection for the next line.
			images.Clear();
		}

		/// <summary>
		/// ExtraWidth is first reset on every unit, and the usable width is width minus the left
		/// and right indents. An unknown alignment returns after the reset and leaves the indents
		/// untouched.
		/// </summary>
		public static void Align(LineCollection lines, float width, Indents indents, TextAlignment alignment, bool first, bool last)
		{
			if(lines == null)
			{
				return;
			}
			if(lines.Size == 0)
			{
				return;
			}

			int i = 0;
			int j = lines.Size;
			Line line;
			UnitCollection unitCollection;
			int k, l;
			Unit unit;
			for(;i < j;i++)
			{
				line = lines[i];
				unitCollection = line.Units;
				for(k = 0, l = unitCollection.Size; k < l; k++)
				{
					unit = unitCollection[k];
					unit.ExtraWidth = 0;
				}
			}

			float w = width;
			if(indents != null)
			{
				w -= indents.Left + indents.Right;
			}

			switch(alignment)
			{
				default:
					return;

				case TextAlignment.Left:
					i = 0;
					for(;i < j;i++)
					{
						line = lines[i];
						line.Indent = 0;
						if(indents != null)
						{
							line.Indent += indents.Left;
							if(first)
							{
								if(i == 0)
								{
									line.Indent += indents.First;
								}
							}
						}
					}
					return;

				case TextAlignment.Center:
					i = 0;
					for(;i < j;i++)
					{
						line = lines[i];
						// For example, w 100 and ActiveWidth 60 give 20, before the left indent is
						// added; Right alignment would give 40.
						line.Indent = (w - line.ActiveWidth) / 2;
						if(indents != null)
						{
							line.Indent += indents.Left;
							if(first)
							{
								if(i == 0)
								{
									line.Indent += indents.First;
								}
							}
						}
					}
					return;

				case TextAlignment.Right:
					i = 0;
					for(;i < j;i++)
					{
						line = lines[i];
						line.Indent = w - line.ActiveWidth;
						if(indents != null)
						{
							line.Indent += indents.Left;
							if(first)
							{
								if(i == 0)
								{
									line.Indent += indents.First;
								}
							}
						}
					}
					return;

				case TextAlignment.Justify:
					i = 0;
					while(i < j)
					{
						line = lines[i];
						i++;
						// Only lines whose Wrapped is false are spread. When last is true, the
						// final line is not spread. The gap is (w - ActiveWidth)/(ActiveCount-1)
						// and is added to each of the first ActiveCount-1 units: w 100, active
						// width 80 and 5 active units give 5 per gap.
						if(!line.Wrapped)
						{
							if(!last || i != j)
							{
								unitCollection = line.Units;
								int gapCount = line.ActiveCount - 1;
								if(gapCount > 0)
								{
									float gapWidth = (w - line.ActiveWidth) / gapCount;
									for(k=0;k<gapCount;k++)
									{
										unit = unitCollection[k];
										unit.ExtraWidth = gapWidth;
									}
								}
							}
						}
						line.Indent = 0;
						if(indents != null)
						{
							line.Indent += indents.Left;
							if(first)
							{
								// i was already incremented, so 1 means the first line.
								if(i == 1)
								{
									line.Indent += indents.First;
								}
							}
						}
					}
					return;
			}
		}

		/// <summary>
		/// Remembers the hyperlink from the previous Update so that the graphics hyperlink is ended
		/// and restarted only when it changes.
		/// </summary>
		public class Helper
		{
			private Hyperlink _hyperlink;

			public Helper()
			{
				_hyperlink = null;
			}

			public void Update(IGraphics graphics, Style style, Hyperlink hyperlink)
			{
				if(style == null)
				{
					style = Text.DefaultStyle;
				}

				LocalFont localFont = style.LocalFont;
				Font font = style.Font;

				if(style.FontVariant == FontVariant.Normal)
				{
					if(localFont != null)
					{
						graphics.LocalFont = localFont;
					}else
					{
						graphics.Font = font;
					}
				}else
				{
					if(localFont != null)
					{
						float size = localFont.Size - 5;
						if(size <= 0){
							size = 1;
						}
						graphics.LocalFont = new LocalFont(localFont.Name, size, localFont.Style);
					}else
					{
						float size = font.Size - 5;
						if(size <= 0){
							size = 1;
						}
						graphics.Font = new Font(font.Name, size, font.Style);
					}
				}

				// Passing the same hyperlink reference again leaves the open graphics hyperlink
				// untouched; passing null ends it without starting another.
				if(_hyperlink != hyperlink)
				{
					_hyperlink = hyperlink;
					if(graphics.HyperlinkStarted)
					{
						graphics.EndHyperlink();
					}
					if(_hyperlink != null)
					{
						graphics.StartHyperlink(_hyperlink.HRef);
					}
				}

				graphics.Brush = style.Brush;
				graphics.CharSpacing = style.CharSpacing;
			}
		}
	}
}
