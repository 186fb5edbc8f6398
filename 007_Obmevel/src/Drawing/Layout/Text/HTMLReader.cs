/*
 * Turns a small subset of HTML markup into styled characters, images and hyperlinks appended to an
 * IText. Read seeds a current font name, size, style and color from the target's own Style. It
 * then pulls elements from the markup reader one at a time, changes that state on start and end
 * tags, and emits content with the current Style. GetStyle reuses a cached Style when the font,
 * brush and pen objects match, and fonts and brushes come from managers held by this reader. Font
 * tags save name, size and color on a stack and restore them on the closing tag.
 */
using System;
using System.IO;
using System.Drawing;
using System.Collections;
using Obmevel.Collections;
using Obmevel.HTML;
using Obmevel.Utils;

namespace Obmevel.Drawing.Layout.Text
{
	public class HTMLReader
	{
		/// <summary>
		/// Maps lower-case tag names to integer codes for the switches in Read; tags missing from
		/// the table are skipped, and the case labels in both switches must use these same codes.
		/// </summary>
		private static Hashtable _symbols;
		/// <summary>
		/// Point sizes indexed by a size on the 0 to 7 scale when Read is called with normalize;
		/// for example, index 5 gives 18.
		/// </summary>
		private static int[] _fontSizes;
		/// <summary>
		/// Cache of Style objects handed out by GetStyle, kept for the reader's lifetime and
		/// searched linearly.
		/// </summary>
		private ObjectArray _styles;
		private BrushManager _brushManager;
		private FontManager _fontManager;
		/// <summary>
		/// Holds the name, size and color saved by each font start tag until the matching end tag
		/// pops them.
		/// </summary>
		private ObjectStack _fontStates;
		/// <summary>
		/// Base value for relative sizes when normalize is set, so "+n" and "-n" apply to this
		/// rather than to the current size.
		/// </summary>
		private int _baseFontSize;
		
		static HTMLReader()
		{
			_fontSizes	= new int[] { 6, 8, 10, 12, 14, 18, 24, 36 };
			_symbols	= new Hashtable();
			_symbols.Add("b", 7);
			_symbols.Add("i", 44);
			_symbols.Add("u", 89);
			_symbols.Add("font", 31);
			_symbols.Add("a", 1);
			_symbols.Add("br", 14);
			_symbols.Add("p", 64);
			_symbols.Add("img", 46);
		}
		
		public HTMLReader()
		{
			_styles			= new ObjectArray();
			_brushManager	= new BrushManager();
			_fontManager	= new FontManager();
			_fontStates		= new ObjectStack();
			_baseFontSize	= 3;
		}

		/// <summary>
		/// Parses content and appends it to text. With normalize, font size attributes are read on
		/// the 0 to 7 scale and mapped through _fontSizes. Otherwise they are point sizes, and "+n"
		/// or "-n" is added to or subtracted from the current size.
		/// </summary>
		public void Read( IText text, string content, bool normalize )
		{
			// Get current style
			string			name		= "Arial";
			float			size		= 12f;
			Color			color		= Color.Black;
			FontStyle		style		= FontStyle.Regular;
			// With no Style on the target, Arial 12 black regular is used. A LocalFont takes
			// precedence over the Font, and the color is taken only from a SolidBrush, so any
			// other brush leaves black.
			if ( text.Style != null )
			{
				LocalFont	localFont	= text.Style.LocalFont;
				Font		font		= text.Style.Font;
				if ( localFont != null )
				{
					name	= localFont.Name;
					size	= localFont.Size;
					style	= localFont.Style;
				}
				else
				{
					name	= font.Name;
					size	= font.Size;
					style	= font.Style;
				}
				Brush		brush		= text.Style.Brush;
				if ( brush != null && brush is SolidBrush )
				{
					SolidBrush	sb		= (SolidBrush)brush;
					color				= sb.Color;
				}
			}
			Style		rstyle		= GetStyle(
										GetFont(name, size, style),
										GetBrush(color),
										null);
			Hyperlink	hyperlink	= null;
			
			StringReader reader		= new StringReader(content);
			Obmevel.HTML.Reader r	= new Obmevel.HTML.Reader(reader);
			
			// True at the start and after a break or an emitted space, so leading whitespace is
			// dropped and a run of whitespace collapses to one space; text and images clear it.
			bool		eolFlag		= true;
			while ( true )
			{
				HTML.Element element		= r.Next();
				if ( element == null )
				{
					break;
				}
				switch ( element.Type )
				{
					case ElementType.Content:
						{
							string	str	= ((Content)element).Text;
							// Empty text is skipped without clearing eolFlag.
							if ( str == null || str.Length <= 0 )
							{
								continue;
							}
							text.AddContent(str, rstyle, hyperlink);
							eolFlag		= false;
						} break;
					case ElementType.WhiteSpace:
						{
							if ( !eolFlag )
							{
								text.AddContent(' ', rstyle, hyperlink);
								eolFlag		= true;
							}
						} break;
					case ElementType.StartTag:
						{
							StartTag stag	= (StartTag)element;
							string	tname	= stag.Name.ToLower();
							// Unknown tags are ignored along with all their attributes.
							if ( !_symbols.Contains(tname) )
							{
								continue;
							}
							int		tidx	= (int) _symbols[tname];
							switch ( tidx )
							{
								case 7:		// b
									{
										// Bold, italic and underline only change the style flags
										// and keep the current brush; the font is looked up again
										// with the new flags.
										style	|= FontStyle.Bold;
										rstyle	= GetStyle(GetFont(name, size, style), rstyle.Brush, null);
									} break;
								case 44:	// i
									{
										style	|= FontStyle.Italic;
										rstyle	= GetStyle(GetFont(name, size, style), rstyle.Brush, null);
									} break;
								case 89:	// u
									{
										style	|= FontStyle.Underline;
										rstyle	= GetStyle(GetFont(name, size, style), rstyle.Brush, null);
									} break;
								case 31:	// font
									{
										// Only name, size and color are saved, so a bold, italic
										// or underline change made inside a font tag survives its
										// closing tag.
										_fontStates.Push(new FontState(name, size, color));

										name	= Obmevel.HTML.Utils.GetAttribute(stag, "name", name);
										// These two face names are replaced by Arial.
										if ( name.Equals("Symbol") || name.Equals("System") )
										{
											name	= "Arial";
										}

										string	svalue	= Obmevel.HTML.Utils.GetAttribute(stag, "size", null);

										// Ignore wrong size definitions
										if ( svalue != null && svalue.Length > 0 )
										{
											// An unparsable size throws FormatException before
											// size is assigned, so the previous size stays in
											// place.
											try
											{
												switch ( svalue[ 0 ] )
												{
													case '+':
														{
															if ( svalue.Length > 1 )
															{
																svalue	= svalue.Substring(1, svalue.Length - 1);
																if ( normalize )
																{
																	// Worked example with normalize: size="+2" gives 3 +
																	// 2 = 5, which maps to _fontSizes[5] = 18 points.
																	// The cast truncates, so "+1.5" gives 4. Without
																	// normalize, the same "+2" raises a 12-point size to
																	// 14.
																	size	= _baseFontSize + (int) Convert.ToDouble(svalue, Obmevel.HTML.Utils.NumberFormatInfo);
																}
																else
																{
																	size	+= (float) Convert.ToDouble(svalue, Obmevel.HTML.Utils.NumberFormatInfo);
																}
															}
														} break;
													case '-':
														{
															if ( svalue.Length > 1 )
															{
																svalue	= svalue.Substring(1, svalue.Length - 1);
																if ( normalize )
																{
																	// A result below zero, such as "-5" giving 3 - 5 =
																	// -2, is clamped to 0 below and maps to 6 points.
																	size	= _baseFontSize - (int) Convert.ToDouble(svalue, Obmevel.HTML.Utils.NumberFormatInfo);
																}
																else
																{
																	size	-= (float) Convert.ToDouble(svalue, Obmevel.HTML.Utils.NumberFormatInfo);
																}
															}
														} break;
													default:
														{
															// A plain number replaces the size. With normalize
															// it is an index, so "9" is clamped to 7 and gives
															// 36 points; otherwise it is used directly as
															// points.
															size	= (float) Convert.ToDouble(svalue, Obmevel.HTML.Utils.NumberFormatInfo);
														} break;
												}
												if ( normalize )
												{
													if ( size < 0 )
													{
														size	= 0;
													}
													if ( size > 7 )
													{
														size	= 7;
													}
													// The clamp keeps the index within the eight
													// entries, and a fractional size truncates toward
													// zero.
													size	= _fontSizes[ (int) size ];
												}
												else if ( size <= 0 )
												{
													// Without normalize, a zero or negative result falls
													// back to 12 points.
													size	= 12;
												}
											}
											catch ( FormatException ) {}
										}
										
										// A missing color attribute keeps the current color. The
										// Style is rebuilt because name, size and color may all
										// have changed.
										color	= Obmevel.HTML.Utils.GetAttribute(stag, "color", color);
										rstyle	= GetStyle(GetFont(name, size, style), GetBrush(color), null);
									} break;
								case 1:		// a
									{
										// A nested anchor replaces the current link instead of
										// stacking, and any anchor end tag clears the link.
										hyperlink		= new Hyperlink();
										hyperlink.HRef	= Obmevel.HTML.Utils.GetAttribute(stag, "href", null);
									} break;
								case 14:	// br
									{
										// Line and paragraph breaks are emitted as one or two '\r'
										// characters, the form Text's string AddContent turns line
										// breaks into.
										text.AddContent("\r", rstyle, hyperlink);
										eolFlag			= true;
									} break;
								case 64:	// p
									{
										text.AddContent("\r\r", rstyle, hyperlink);
										eolFlag			= true;
									} break;
								case 46:	// img
									{
										// Any failure here, such as a missing src or a file that
										// cannot be loaded, is swallowed and the image is dropped.
										try
										{
											string			src			= Obmevel.HTML.Utils.GetAttribute(stag, "src", null);
											System.Drawing.Image			image		= System.Drawing.Image.FromFile(src);
											// Width and height default to 0 pixels when absent,
											// and the pixel values are converted to points.
											float			imgWidth	= Converter.PixelsToPoints(Obmevel.HTML.Utils.GetAttribute(stag, "width", 0f));
											float			imgHeight	= Converter.PixelsToPoints(Obmevel.HTML.Utils.GetAttribute(stag, "height", 0f));
											ImageAlignment	imgAlign	= ImageAlignment.Bottom;
											string			alignment	= Obmevel.HTML.Utils.GetAttribute(stag, "align", "bottom");
											// Alignment matching is case-sensitive, and any value
											// other than "top" or "middle" stays at bottom.
											if ( alignment.Equals("top") )
											{
												imgAlign	= ImageAlignment.Top;
											}
											if ( alignment.Equals("middle") )
											{
												imgAlign	= ImageAlignment.Middle;
											}
											if ( alignment.Equals("bottom") )
											{
												imgAlign	= ImageAlignment.Bottom;
											}
											text.AddContent(image, imgWidth, imgHeight, imgAlign, hyperlink);
											eolFlag			= false;
										}
										catch {}
									} break;
							}
						} break;
					case ElementType.EndTag:
						{
							EndTag	etag	= (EndTag)element;
							string	tname	= etag.Name.ToLower();
							if ( _symbols.Contains(tname) )
							{
								int		tidx	= (int) _symbols[tname];
								switch ( tidx )
								{
									case 7:		// b
										{
											style	&= ~FontStyle.Bold;
											rstyle	= GetStyle(GetFont(name, size, style), rstyle.Brush, null);
										} break;
									case 44:	// i
										{
											style	&= ~FontStyle.Italic;
											rstyle	= GetStyle(GetFont(name, size, style), rstyle.Brush, null);
										} break;
									case 89:	// u
										{
											style	&= ~FontStyle.Underline;
											rstyle	= GetStyle(GetFont(name, size, style), rstyle.Brush, null);
										} break;
									case 31:	// font
										{
											// An unmatched closing font tag is ignored when the
											// stack is empty. Otherwise the saved name, size and
											// color come back while the current style flags are
											// kept.
											if ( _fontStates.Size > 0 )
											{
												FontState state	= (FontState)_fontStates.Pop();
												name	= state.Name;
												size	= state.Size;
												color	= state.Color;
												rstyle	= GetStyle(GetFont(name, size, style), GetBrush(color), null);
											}
										} break;
									case 1:		// a
										{
											hyperlink		= null;
										} break;
								}
							}
						} break;
				}
			}
			reader.Close();
		}

		/// <summary>
		/// Returns a cached Style whose font, brush and pen are the same object references as the
		/// arguments, or creates and caches a new one. Matching is by reference, so reuse happens
		/// only when the managers return the same instances for equal requests.
		/// </summary>
		private Style GetStyle(Font font, Brush brush, Pen pen)
		{
			Style	style;
			int		size	= _styles.Size;
			for ( int i = 0; i < size; i++ )
			{
				style		= (Style) _styles[ i ];
				if ( style.Font == font && style.Brush == brush && style.Pen == pen )
				{
					return style;
				}
			}
			style			= new Style(font, brush, pen);
			_styles.Add(style);
			return style;
		}
		
		private Brush GetBrush(Color color)
		{
			return _brushManager.GetBrush(color);
		}

		private Font GetFont(string fontName, float fontSize, FontStyle fontStyle)
		{
			return _fontManager.GetFont(fontName, fontSize, fontStyle);
		}
	}
}
