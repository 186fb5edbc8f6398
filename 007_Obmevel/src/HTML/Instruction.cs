/*
 * Element holding an instruction's raw content string, tagged ElementType.Instruction by its
 * constructor; the default constructor leaves the content null.
 */
namespace Obmevel.HTML
{
	public class Instruction : Element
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
		public Instruction() : this(null)
		{
		}
		public Instruction(string content)
		{
			this._type = ElementType.Instruction;
			this._content = content;
		}
	}
}
