/*
 * Holds a block of rich text as a flat list of atoms, lays it out into lines and draws them.
 * Content arrives through the AddContent overloads, which create character or image atoms, or
 * through AddRichContent, which hands markup to one HTMLReader shared by all Text instances. That
 * reader calls back into AddContent. Measure turns atoms into units, breaks them into lines that
 * fit the inner width, sets the height unless it is fixed and aligns the lines, and Draw then
 * walks those lines. No text is drawn until Measure has run, and DropLayout discards the lines
 * again.
 */
using System;
using System.Drawing;
using Obmevel.Drawing.Layout.Text.Atoms;
using Obmevel.Drawing.Layout.Text.Blocks;

namespace Obmevel.Drawing.Layout.Text
{
	using Image = System.Drawing.Image;
	public class Text : Block, IText
	{
		/// <summary>
		/// Used whenever content is added with a null style, including when the block's own _style
		/// is null.
		/// </summary>
		private static Style		_defaultStyle;
		/// <summary>
		/// Created once in the static constructor, so its style cache persists across every
		/// AddRichContent call on every Text.
		/// </summary>
		private static HTMLReader	_htmlReader;
		
		private TextAlignment		_alignment;
		private float				_interval;
		private Indents				_indents;
		private AtomCollection		_atoms;
		/// <summary>
		/// Null until Measure runs and again after DropLayout, and Draw draws no text while it is
		/// null.
		/// </summary>
		private LineCollection		_lines;
		
		static Text()
		{
			_defaultStyle				= new Style();
			_defaultStyle.Font			= new Font("Arial", 12);
			_defaultStyle.Brush			= new SolidBrush(Color.Black);
			_defaultStyle.Pen			= new Pen(Color.Black, 1);
			_htmlReader					= new HTMLReader();
		}
		
		public static Style DefaultStyle { get { return _defaultStyle; } }
		public static HTMLReader HTMLReader { get { return _htmlReader; } }
		
		public Text() : base()
		{
			_alignment			= TextAlignment.Left;
			_interval			= 0;
			_indents			= new Indents();
			_atoms				= new AtomCollection();
			_lines				= null;
		}

		public TextAlignment Alignment { get { return _alignment; } set { _alignment = value; } }
		public float Interval { get { return _interval; } set { _interval = value; } }
		public Indents Indents { get { return _indents; } set { _indents = value; } }
		public AtomCollection Atoms { get { return _atoms; } }
		public LineCollection Lines { get { return _lines; } }

		public void AddContent(char ch)
		{
			AddContent(ch, _style, null);
		}
		
		public void AddContent(char ch, Style style)
		{
			AddContent(ch, style, null);
		}
		
		public void AddContent(char ch, Hyperlink hyperlink)
		{
			AddContent(ch, _style, hyperlink);
		}
		
		public void AddContent(char ch, Style style, Hyperlink hyperlink)
		{
			// A '\n' becomes '\r', the same line-break form the string overload produces.
			if ( style == null )				style		= DefaultStyle;
			if ( ch == '\n' )					ch			= '\r';
			CharAtom	atom					= new CharAtom(ch, style, hyperlink);
			_atoms.Add(atom);
		}
		
		public void AddContent(char[] text)
		{
			AddContent(new string(text), _style, null);
		}
		
		public void AddContent(char[] text, Style style)
		{
			AddContent(new string(text), style, null);
		}
		
		public void AddContent(char[] text, Hyperlink hyperlink)
		{
			AddContent(new string(text), _style, hyperlink);
		}
		
		public void AddContent(char[] text, Style style, Hyperlink hyperlink)
		{
			AddContent(new string(text), style, hyperlink);
		}
		
		public void AddContent(string text)
		{
			AddContent(text, _style, null);
		}
		
		public void AddContent(string text, Style style)
		{
			AddContent(text, style, null);
		}
		
		public void AddContent(string text, Hyperlink hyperlink)
		{
			AddContent(text, _style, hyperlink);
		}
		
		public void AddContent(string text, Style style, Hyperlink hyperlink)
		{
			// Null text is ignored. CRLF is replaced before LF so it yields one '\r' rather than
			// two; for example, "a\r\nb\nc" becomes "a\rb\rc". Each character then becomes its own
			// atom sharing one style and hyperlink.
			if ( text == null )					return;
			if ( style == null )				style		= DefaultStyle;
			text			= text.Replace("\r\n", "\r");
			text			= text.Replace("\n", "\r");

			int			size					= text.Length;
			for ( int i = 0; i < size; i++ )
			{
				char	ch						= text[ i ];
				CharAtom	atom				= new CharAtom(ch, style, hyperlink);
				_atoms.Add(atom);
			}
		}
		
		public void AddContent(Image image)
		{
			AddContent(image, 0, 0, ImageAlignment.Bottom, null);
		}

		public void AddContent(Image image, float width, float height)
		{
			AddContent(image, width, height, ImageAlignment.Bottom, null);
		}

		public void AddContent(Image image, ImageAlignment alignment)
		{
			AddContent(image, 0, 0, alignment, null);
		}
		
		public void AddContent(Image image, float width, float height, ImageAlignment alignment)
		{
			AddContent(image, width, height, alignment, null);
		}
		
		/// <summary>
		/// The overloads without a size pass 0 for width and height, and those without alignment
		/// use bottom with no link.
		/// </summary>
		public void AddContent(Image image, float width, float height, ImageAlignment alignment, Hyperlink hyperlink)
		{
			ImageAtom	atom					= new ImageAtom(image, width, height, alignment, hyperlink);
			_atoms.Add(atom);
		}
		
		public void AddRichContent(char[] text)
		{
			AddRichContent(new String(text));
		}
		
		/// <summary>
		/// Reads without normalize, so font size attributes are taken as points.
		/// </summary>
		public void AddRichContent(string text)
		{
			_htmlReader.Read( this, text, false );
		}

		public void AddRichContent(char[] text, bool normalize)
		{
			AddRichContent(new String(text), normalize);
		}
		
		public void AddRichContent(string text, bool normalize)
		{
			_htmlReader.Read( this, text, normalize );
		}

		/// <summary>
		/// The atom is built directly, so it keeps '\n' where the AddContent paths would turn it
		/// into '\r'. It uses the block's current style with no link.
		/// </summary>
		public void AddEOP()
		{
			CharAtom	atom					= new CharAtom('\n', _style);
			_atoms.Add(atom);
		}

		#region Overrides

		/// <summary>
		/// Draws the background, then each line unit by unit from the top left of the content area,
		/// then the borders, all inside a clip of the block's bounds. Clip and graphics state are
		/// restored at the end.
		/// </summary>
		public override void Draw(IGraphics graphics)
		{
			GraphicsState	state		= graphics.State;
			PointF	origin		= ClientToView(0, 0);
			
			float	bLeft		= origin.X;
			float	bTop		= origin.Y;
			
			graphics.SaveClip(bLeft, bTop, _width, _height);
			
			Block.DrawBackground(graphics, bLeft, bTop, _width, _height, _backColor);
			
			if ( _lines != null )
			{
				Obmevel.Drawing.Layout.Text.Utils.Helper	helper;
				Borders	borders				= new Borders(_borders);
				Paddings paddings			= new Paddings(_paddings);

				// Content starts inside half of each border width plus the padding; for example, a
				// 2-unit left border and 5 padding start text 6 units in.
				float	left				= borders.Left.Width / 2 + paddings.Left;
				float	top					= borders.Top.Width / 2 + paddings.Top;
				PointF	ofs					= ClientToView(left, top);
				left						= ofs.X;
				top							= ofs.Y;
				
				helper						= new Obmevel.Drawing.Layout.Text.Utils.Helper();

				int		size				= _lines.Size;
				for ( int i = 0; i < size; i++ )
				{
					Line		line		= _lines[ i ];
					UnitCollection units	= line.Units;
					float	ascent			= line.Ascent;
					
					// The line's indent is added to the running x, which is reset to the content
					// origin after each line.
					left					+= line.Indent;
					
					// Draw the line
					for ( int j = 0, jSize = units.Size; j < jSize; j++ )
					{
						Unit unit			= units[ j ];
						
						switch ( unit.Type )
						{
							case UnitType.Word:
								{
									Word				word		= (Word) unit;
									BrickCollection		bricks		= word.Bricks;
									Brick				lBrick		= null;
									float				x			= left;
									// top + ascent is the line's baseline. Each brick is drawn
									// with its own ascent subtracted, so bricks of different sizes
									// share that baseline.
									float				y			= top + ascent;
									for ( int k = 0, kSize = bricks.Size; k < kSize; k++ )
									{
										Brick brick	= bricks[ k ];
										helper.Update(graphics, brick.Style, brick.Hyperlink);
										graphics.DrawString(x, y - brick.Ascent, brick.Text.Buffer, brick.Text.Size);
										x		+= brick.Width;
										lBrick		= brick;
									}
									if ( lBrick != null )
									{
										// Apply extra width if exists
										float		extraWidth	= word.ExtraWidth;
										// Extra width after a word is not drawn; it only moves the
										// text position past the gap. It extends an open hyperlink
										// only for units before the line's ActiveCount, so a
										// trailing gap at a wrap gets no link area.
										if ( extraWidth > 0 )
										{
											y		-= lBrick.Ascent;
											graphics.TextPosition(x, y);
											graphics.ShiftTextPosition(extraWidth, 0);
											// From right bound to next start of word.
											if (graphics.HyperlinkStarted && j < line.ActiveCount )
											{
												graphics.HyperlinkArea(x, y, extraWidth, lBrick.Height);
											}
										}
									}
								} break;
							case UnitType.Separator:
								{
									// Separators draw no glyphs. Within the active part of the
									// line they advance the text position by their width plus
									// extra width and extend an open hyperlink over it.
									Separator			sep			= (Separator) unit;
									helper.Update(graphics, sep.Style, sep.Hyperlink);
									if (j < line.ActiveCount)
									{
										float	actX			= left;
										float	actY			= top + ascent - sep.Ascent;
										float	actW			= sep.Width;
										float	actH			= sep.Height;
										float	ew				= sep.ExtraWidth;
										graphics.TextPosition(actX, actY);
										graphics.ShiftTextPosition(actW + ew, 0);
										if (graphics.HyperlinkStarted)
										{
											graphics.HyperlinkArea(actX, actY, actW + ew, actH);
										}
									}
								} break;
							case UnitType.Image:
								{
									Obmevel.Drawing.Layout.Text.Blocks.Image	image	= (Obmevel.Drawing.Layout.Text.Blocks.Image) unit;
									// Images pass a null style to the helper, so only the
									// hyperlink state changes. The image's top is top plus its
									// Ascent rather than the line baseline.
									helper.Update(graphics, null, image.Hyperlink);
									float		actX			= left;
									float		actY			= top + image.Ascent;
									float		actW			= image.Width;
									float		actH			= image.Height;
									graphics.DrawImage(image.InternalImage, actX, actY, actW, actH);
									if (graphics.HyperlinkStarted)
									{
										graphics.HyperlinkArea(actX, actY, actW, actH);
									}
								} break;
						}

						// Every unit advances x by its width plus extra width, whether or not it
						// drew anything.
						left				+= unit.Width;
						left				+= unit.ExtraWidth;
					}
					
					// End-of-line
					left					= ofs.X;
					top						+= line.Height;
					// The interval is added between lines only, not after the last.
					if ( i < size - 1 ) top	+= _interval;
				}

				// A hyperlink still open after the last unit is closed here.
				if (graphics.HyperlinkStarted)
				{
					graphics.EndHyperlink();
				}
			}
			
			Block.DrawBorders(graphics, bLeft, bTop, _width, _height, _borders);
			
			graphics.RestoreClip();
			graphics.State		= state;
		}
		
		/// <summary>
		/// Computes the inner width, rebuilds units and lines from the atoms, and sums line
		/// heights. Example: width 200 with 2-unit left and right borders and 5 padding on each
		/// side gives 200 - 1 - 1 - 10 = 188 for layout. Three 14-unit lines with interval 2 give
		/// 14 * 3 + 2 * 2 = 46.
		/// </summary>
		public override void Measure(IGraphics graphics)
		{
			// fix width
			Borders			borders			= new Borders(_borders);
			Paddings		paddings		= new Paddings(_paddings);
			Indents			indents			= new Indents(_indents);
			float			wd				= _width - borders.Left.Width / 2 - borders.Right.Width / 2;
			wd								-= paddings.Left + paddings.Right;
			float			ht				= 0;
			
			UnitCollection	units			= Obmevel.Drawing.Layout.Text.Utils.ComposeUnits(_atoms, graphics);
			_lines							= ComposeLines(units, wd, indents.First, indents.Left, indents.Right);
			if ( _lines != null )
			{
				int			size			= _lines.Size;
				for ( int i = 0; i < size; i++ )
				{
					Line	line			= _lines[ i ];
					// A null line adds no height but still counts toward the intervals.
					if ( line != null )
					{
						ht					+= line.Height;
					}
					if ( i < size - 1 )		ht += _interval;
				}
			}
			
			// A fixed height is kept whatever the lines need. Otherwise half of each border and
			// the paddings are added back to the line total.
			if (!_heightIsFixed)
			{
				_height						= ht + borders.Top.Width / 2 + borders.Bottom.Width / 2 + paddings.Top + paddings.Bottom;
			}
			
			Align();
		}
		
		/// <summary>
		/// Greedy line breaking: units are added until a non-separator unit would push the line
		/// past the width left after indents, and that unit then starts a new line. Separators
		/// never cause a break, and a unit that is first on its line stays even if it alone is too
		/// wide. ActiveCount covers the units up to the last non-separator that fit. For word,
		/// space, word where the second word overflows, line one gets ActiveCount 1 and the second
		/// word starts line two.
		/// </summary>
		private static LineCollection ComposeLines(
			UnitCollection		units,
			float				width,
			float				firstIndent,
			float				leftIndent,
			float				rightIndent)
		{
			LineCollection		lines			= new LineCollection();

			width								-= leftIndent;
			width								-= rightIndent;

			Line				line			= new Line();
			// Only the first line starts with the first-line indent counted in its width; later
			// lines start at 0.
			line.Width							+= firstIndent;
			line.ActiveWidth					= line.Width;

			int					count			= 0;
			int					lastActiveCount	= 0;
			Unit				unit			= null;
			ImageCollection		iCollection		= new ImageCollection();

			// Compose lines
			int					size			= units.Size;
			for ( int i = 0; i < size; i++ )
			{
				unit							= units[ i ];
				line.Width						+= unit.Width;
				if ( unit.Type != UnitType.Separator )
				{
					if ( line.Width > width && count > 0 )
					{
						line.Width				-= unit.Width;
						line.ActiveCount		= lastActiveCount + 1;
						Obmevel.Drawing.Layout.Text.Utils.AdjustLine(line, iCollection);
						lines.Add(line);
						line					= new Line();
						// The overflowing unit's height and ascent are applied below, after the
						// new line exists, so they count toward the new line and not the finished
						// one.
						line.Width				= unit.Width;
						line.ActiveWidth		= unit.Width;
						count					= 0;
						lastActiveCount			= 0;
					}
					else
					{
						line.ActiveWidth		= line.Width;
						lastActiveCount			= count;
					}
				}
				// Images are collected for AdjustLine and do not raise the line's height or ascent
				// here.
				if ( unit.Type == UnitType.Image )
				{
					iCollection.Add( (Obmevel.Drawing.Layout.Text.Blocks.Image) unit );
				}
				else
				{
					if ( line.Height < unit.Height )		line.Height		= unit.Height;
					if ( line.Ascent < unit.Ascent )		line.Ascent		= unit.Ascent;
				}
				line.Units.Add(unit);
				count++;
				// An end-of-line unit closes the line whatever its width and marks it Wrapped.
				if ( unit is EOLSeparator )
				{
					line.ActiveCount	= lastActiveCount + 1;
					line.Wrapped		= true;
					Obmevel.Drawing.Layout.Text.Utils.AdjustLine(line, iCollection);
					lines.Add(line);
					line				= new Line();
					count				= 0;
					lastActiveCount		= 0;
				}
			}

			// Append last unit!
			if ( size > 0 )
			{
				// The remaining line is added whenever there was any unit, so a trailing
				// end-of-line unit yields an empty final line; with no units the collection stays
				// empty.
				line.ActiveCount		= lastActiveCount + 1;
				Obmevel.Drawing.Layout.Text.Utils.AdjustLine(line, iCollection);
				lines.Add(line);
			}
			
			return lines;
		}
		
		/// <summary>
		/// Uses the same inner width as Measure, which calls this at its end, so the two width
		/// rules must change together.
		/// </summary>
		public void Align()
		{
			Borders				borders			= new Borders(_borders);
			Paddings			paddings		= new Paddings(_paddings);
			float				width			= _width - borders.Left.Width / 2 - borders.Right.Width / 2;
			width								-= paddings.Left + paddings.Right;

			Obmevel.Drawing.Layout.Text.Utils.Align(_lines, width, _indents, _alignment, true, true);
		}

		/// <summary>
		/// Clearing the lines makes Draw skip text until the next Measure.
		/// </summary>
		public override void DropLayout()
		{
			_lines				= null;
			base.DropLayout();
		}
		#endregion
	}
}
