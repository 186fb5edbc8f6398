/*
 * Matches a fixed name one character per Process call and accepts once the last character matches.
 * Char holds the character given with the name in the constructor.
 */
namespace Obmevel.HTML
{
	public class NameScanner : Scanner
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
		public NameScanner() : this(null, ' ')
		{
		}

		public NameScanner(string name, char ch)
		{
			this._name = name;
			this._ch = ch;
		}
		public override void Process(char ch)
		{
			if (this._active)
			{
				// A single mismatch leaves the scanner inactive, so later characters are ignored
				// until Reset.
				this._active = false;
				this._accepted = false;
				char expected = this._name[this._position];
				this._position++;
				if (ch == expected)
				{
					if (this._position == this._name.Length)
					{
						this._accepted = true;
						return;
					}
					this._active = true;
				}
			}
		}
	}
}
