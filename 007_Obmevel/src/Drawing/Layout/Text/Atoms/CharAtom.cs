/*
 * Atom of kind Char carrying a single character with its style and an optional hyperlink.
 */
using System;

namespace Obmevel.Drawing.Layout.Text.Atoms
{
	public class CharAtom:Atom
	{
		/* Constructors */
		
		public CharAtom() : this(' ', null, null)
		{
			;
		}
		
		public CharAtom(char ch, Style style) : this(ch, style, null)
		{
			;
		}
		
		public CharAtom(char ch, Style style, Hyperlink hyperlink)
		{
			// All three constructors reach this one, so every CharAtom reports AtomType.Char; the
			// parameterless one gives a space with no style.
			_type = AtomType.Char;
			_ch = ch;
			_style = style;
			_hyperlink = hyperlink;
		}
		
		
		/* Properties */
		
		// char
		
		public char Char
		{
			get
			{
				return _ch;
			}
			set
			{
				_ch = value;
			}
		}
		
		
		// style
		
		public Style Style
		{
			get
			{
				return _style;
			}
			set
			{
				_style = value;
			}
		}
		
		
		/* Fields */
		
		private char _ch;
		private Style _style;
		
	}
}
