/*
 * Base type for text atoms: holds the atom kind, which only subclass constructors can set through
 * the protected field, and an optional hyperlink.
 */
using System;

namespace Obmevel.Drawing.Layout.Text.Atoms
{
	public class Atom
	{
		/* Constructors */
		
		public Atom()
		{
			_type = AtomType.Default;
			_hyperlink = null;
		}
		
		
		/* Properties */
		
		// type
		
		public AtomType Type
		{
			get
			{
				return _type;
			}
		}
		
		
		// hyperlink
		
		public Hyperlink Hyperlink
		{
			get
			{
				return _hyperlink;
			}
			set
			{
				_hyperlink = value;
			}
		}
		
		
		/* Fields */
		
		protected AtomType _type;
		protected Hyperlink _hyperlink;
		
	}
}
