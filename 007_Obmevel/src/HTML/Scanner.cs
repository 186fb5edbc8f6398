/*
 * Base state machine for recognisers fed one character per Process call. Active stays true while
 * the input can still match, and Accepted turns true on a full match. Reset restores the start
 * state so the same instance can scan again.
 */
using System;

namespace Obmevel.HTML
{
	public class Scanner
	{
		protected bool _active;

		protected bool _accepted;

		protected int _position;

		/// <summary>
		/// Result character, read through Char after acceptance.
		/// </summary>
		protected char _ch;

		public bool Active
		{
			get
			{
				return this._active;
			}
		}

		public bool Accepted
		{
			get
			{
				return this._accepted;
			}
		}

		public char Char
		{
			get
			{
				return this._ch;
			}
			set
			{
				this._ch = value;
			}
		}

		public Scanner()
		{
			this._active = true;
			this._accepted = false;
			this._position = 0;
			this._ch = ' ';
		}

		public virtual void Process(char ch)
		{
		}

		public virtual void Reset()
		{
			this._active = true;
			this._accepted = false;
			this._position = 0;
		}
	}
}
