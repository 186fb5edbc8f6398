/*
 * Holds five viewer window flags, all false by default, and writes them as a PDF dictionary of
 * boolean entries. Every flag is written even when it is false.
 */
using System;

using Obmevel.PDF.Atoms;

namespace Obmevel.PDF
{
	// PDF > Viewer Preferences
	// Параметры окна просмотра
	// Тип: Dictionary
	// [OPT, PDF 1.2]
	public class ViewerPreferences:PDF.Object
	{
		private bool _hideToolbar;
		private bool _hideMenubar;
		private bool _hideWindowUI;
		private bool _fitWindow;
		private bool _centerWindow;

		public ViewerPreferences ()
		{
			_hideToolbar  = false;
			_hideMenubar  = false;
			_hideWindowUI = false;
			_fitWindow    = false;
			_centerWindow = false;
		}
		
		/// <summary>
		/// The setters only store values. Nothing is checked or written until WriteBody runs.
		/// </summary>
		public bool HideToolbar
		{
			get {return _hideToolbar;}
			set {_hideToolbar=value;}
		}
		
		public bool HideMenubar
		{
			get {return _hideMenubar;}
			set {_hideMenubar=value;}
		}

		public bool HideWindowUI
		{
			get {return _hideWindowUI;}
			set {_hideWindowUI=value;}
		}
		
		public bool FitWindow
		{
			get {return _fitWindow;}
			set {_fitWindow=value;}
		}
		
		public bool CenterWindow
		{
			get {return _centerWindow;}
			set {_centerWindow=value;}
		}
		
		protected override void WriteBody(Writer writer)
		{
			Dictionary dic = new Dictionary();
			dic.WrapBound = 1;
			Dictionary.EntryCollection entries = dic.Content;

			// Each flag goes under the PDF key of the same name in a fixed order, so toggling a
			// property changes only that entry's value and never which keys appear.
			entries.Add(new Name("HideToolbar"), new Atoms.Boolean(_hideToolbar));
			entries.Add(new Name("HideMenubar"), new Atoms.Boolean(_hideMenubar));
			entries.Add(new Name("HideWindowUI"),new Atoms.Boolean(_hideWindowUI));
			entries.Add(new Name("FitWindow"),   new Atoms.Boolean(_fitWindow));
			entries.Add(new Name("CenterWindow"),new Atoms.Boolean(_centerWindow));
			
			dic.Write(writer);
		}
	}
}
/*
 * Доступные параметры:
========
HideToolbar = true, false
HideMenubar = true, false
HideWindowUI = true, false
FitWindow = true, false
CenterWindow = true, false
========
* 
*/
