/*
 * Reads a numeric character reference such as "#65;" one character at a time, building its decimal
 * value. On ';' it sets Char to that code, here 'A'.
 */
using System;

namespace Obmevel.HTML
{
	public class NumberScanner : Scanner
	{
		private int _value;

		public NumberScanner()
		{
			this._value = 0;
		}

		public override void Process(char ch)
		{
			if (this._active)
			{
				this._active = false;
				this._accepted = false;
				if (this._position == 0 && ch == '#')
				{
					this._active = true;
				}
				if (char.IsDigit(ch))
				{
					this._value *= 10;
					this._value += Obmevel.Utils.Converter.ToDigit(ch, 10);
					this._active = true;
				}
				// The ';' is accepted only after at least two earlier characters. The int is then
				// cast to char, which keeps only its low 16 bits.
				if (this._position > 1 && ch == ';')
				{
					this._ch = (char)this._value;
					this._accepted = true;
				}
				this._position++;
			}
		}

		public override void Reset()
		{
			this._ch = ' ';
			this._value = 0;
			base.Reset();
		}
	}
}
