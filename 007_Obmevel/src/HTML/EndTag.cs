/*
 * Element for a closing tag, holding only the tag name and tagged ElementType.EndTag by its
 * constructor.
 */
namespace Obmevel.HTML
{
	public class EndTag : Element
	{
		private string _name;
		public string Name
		{
			get
			{
				return this._name;
			}
			set
			{
				this._name = value;
			}
		}
		public EndTag() : this(null)
		{
		}
		public EndTag(string name)
		{
			this._type = ElementType.EndTag;
			this._name = name;
		}
	}
}
