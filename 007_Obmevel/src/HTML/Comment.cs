/*
 * HTML comment node holding its text; the constructor sets Type to ElementType.Comment so callers
 * can tell it apart.
 */
namespace Obmevel.HTML
{
	public class Comment : Element
	{
		private string _text;
		public string Text
		{
			get
			{
				return this._text;
			}
			set
			{
				this._text = value;
			}
		}
		public Comment() : this(null)
		{
		}
		public Comment(string text)
		{
			this._type = ElementType.Comment;
			this._text = text;
		}
	}
}
