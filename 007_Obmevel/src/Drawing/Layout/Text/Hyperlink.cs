/*
 * Holds one link target string, empty by default and settable after construction.
 */
namespace Obmevel.Drawing.Layout.Text
{
	public class Hyperlink
	{
		private string	_href;
		
		public Hyperlink() : this("") {}
		
		public Hyperlink(string href) { _href = href;}
		
		public string HRef { get {return _href; } set { _href = value; }}
	}
}
