/*
 * Element holding a declaration's raw content string, tagged ElementType.Declaration by its
 * constructor; the default constructor leaves the content null.
 */
namespace Obmevel.HTML
{
	public class Declaration : Element
	{
		private string _content;
		public string Content
		{
			get
			{
				return this._content;
			}
			set
			{
				this._content = value;
			}
		}
		public Declaration() : this(null)
		{
		}
		public Declaration(string content)
		{
			this._type = ElementType.Declaration;
			this._content = content;
		}
	}
}
