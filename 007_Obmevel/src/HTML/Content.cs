/*
 * Element holding a run of text; its constructor tags it ElementType.Content so callers can branch
 * on Type.
 */
namespace Obmevel.HTML
{
	public class Content : Element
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
		public Content() : this(null)
		{
		}
		public Content(string text)
		{
			this._type = ElementType.Content;
			this._text = text;
		}
	}
}
