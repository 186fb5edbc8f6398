/*
 * Reads one element per call to Next, choosing the kind by peeking at the next character without
 * consuming it. A '<' is consumed and handed to ReadTag. A white-space character starts a run that
 * is collapsed into one WhiteSpace element. Anything else starts a Content run that ends before
 * '<' or white space, and each '&' in it goes through ReadReference. The only state shared between
 * calls is the TextReader's position and the scanners that ReadReference resets before each
 * reference.
 */
using System.IO;
using System.Text;

namespace Obmevel.HTML
{
	/// <summary>
	/// Splits markup into elements: start and end tags, comments (&lt;!-- --&gt;), declarations
	/// (&lt;! &gt;), processing instructions (&lt;? &gt;), runs of white space, and content runs
	/// with character references (&amp;amp; &amp;#65; ...) decoded. Next gives null at the end.
	/// </summary>
	public class Reader
	{
		private readonly TextReader _reader;
		private readonly NameScanner[] _entities;
		private readonly NumberScanner _number;

		public Reader(TextReader reader)
		{
			this._reader = reader;
			// One scanner per named reference, each giving the character to return once its name
			// is accepted.
			this._entities = new NameScanner[] {
				new NameScanner("amp;", '&'), new NameScanner("lt;", '<'), new NameScanner("gt;", '>'),
				new NameScanner("quot;", '"'), new NameScanner("apos;", '\''), new NameScanner("nbsp;", '\u00A0') };
			this._number = new NumberScanner();
		}

		public Element Next()
		{
			int c = this._reader.Peek();
			if (c < 0) return null;
			if (c == '<')
			{
				this._reader.Read();
				return ReadTag();
			}
			if (char.IsWhiteSpace((char)c))
			{
				while (c >= 0 && char.IsWhiteSpace((char)c))
				{
					this._reader.Read();
					c = this._reader.Peek();
				}
				return new WhiteSpace();
			}
			StringBuilder text = new StringBuilder();
			// White space ends a Content run, so "a b" gives Content, WhiteSpace and Content.
			while (c >= 0 && c != '<' && !char.IsWhiteSpace((char)c))
			{
				this._reader.Read();
				if (c == '&') text.Append(ReadReference());
				else text.Append((char)c);
				c = this._reader.Peek();
			}
			return new Content(text.ToString());
		}

		/// <summary>
		/// Reads a character reference after '&amp;'; one that is not known stays as written.
		/// </summary>
		private string ReadReference()
		{
			StringBuilder raw = new StringBuilder("&");
			// The scanners keep state from the previous reference, so they must be reset before
			// the first character is fed.
			for (int i = 0; i < this._entities.Length; i++) this._entities[i].Reset();
			this._number.Reset();
			// The limit counts the leading '&', so at most 11 characters after it are consumed.
			while (raw.Length < 12)
			{
				int c = this._reader.Peek();
				// These characters are left unread, so a reference cut short by them stays in the
				// text as written and the next element starts with them.
				if (c < 0 || c == '<' || char.IsWhiteSpace((char)c)) break;
				this._reader.Read();
				raw.Append((char)c);
				bool active = false;
				for (int i = 0; i < this._entities.Length; i++)
				{
					this._entities[i].Process((char)c);
					if (this._entities[i].Accepted) return this._entities[i].Char.ToString();
					active |= this._entities[i].Active;
				}
				this._number.Process((char)c);
				if (this._number.Accepted) return this._number.Char.ToString();
				// When no scanner can still match, the characters read so far, including the one
				// that failed, are returned unchanged.
				if (!active && !this._number.Active) break;
			}
			return raw.ToString();
		}

		private Element ReadTag()
		{
			int c = this._reader.Peek();
			if (c == '!')
			{
				this._reader.Read();
				// A single dash already makes a comment, and the second dash is consumed only if
				// it is there.
				if (this._reader.Peek() == '-')
				{
					this._reader.Read();
					if (this._reader.Peek() == '-') this._reader.Read();
					return new Comment(ReadUntil("-->"));
				}
				return new Declaration(ReadUntil(">"));
			}
			if (c == '?')
			{
				this._reader.Read();
				return new Instruction(ReadUntil(">"));
			}
			if (c == '/')
			{
				this._reader.Read();
				return new EndTag(ReadUntil(">").Trim());
			}
			StartTag tag = new StartTag(ReadName());
			while (true)
			{
				// The attribute loop ends at '>' or at end of input, and a '/', as in "<br/>", is
				// skipped.
				SkipWhiteSpace();
				c = this._reader.Read();
				if (c < 0 || c == '>') break;
				if (c == '/') continue;
				// The first character of the name was already consumed by Read, so it is put back
				// in front of the rest.
				string name = ((char)c) + ReadName();
				string value = "";
				SkipWhiteSpace();
				if (this._reader.Peek() == '=')
				{
					this._reader.Read();
					SkipWhiteSpace();
					// Quoted values run to the matching quote and keep references undecoded.
					// Unquoted values run to '>' or white space, so "href=x/>" gives "x/".
					value = ReadValue();
				}
				tag.Attributes.Add(new Attribute(name, value));
			}
			// Called once, after the last attribute has been added.
			tag.Attributes.UpdateItems();
			return tag;
		}

		private string ReadName()
		{
			StringBuilder name = new StringBuilder();
			int c = this._reader.Peek();
			while (c >= 0 && c != '>' && c != '=' && c != '/' && !char.IsWhiteSpace((char)c))
			{
				name.Append((char)this._reader.Read());
				c = this._reader.Peek();
			}
			return name.ToString();
		}

		private string ReadValue()
		{
			int quote = this._reader.Peek();
			if (quote == '"' || quote == '\'')
			{
				this._reader.Read();
				return ReadUntil(((char)quote).ToString());
			}
			StringBuilder value = new StringBuilder();
			int c = this._reader.Peek();
			while (c >= 0 && c != '>' && !char.IsWhiteSpace((char)c))
			{
				value.Append((char)this._reader.Read());
				c = this._reader.Peek();
			}
			return value.ToString();
		}

		private void SkipWhiteSpace()
		{
			while (this._reader.Peek() >= 0 && char.IsWhiteSpace((char)this._reader.Peek())) this._reader.Read();
		}

		/// <summary>
		/// Reads up to the end mark, which is consumed and not returned.
		/// </summary>
		private string ReadUntil(string end)
		{
			StringBuilder text = new StringBuilder();
			int c;
			while ((c = this._reader.Read()) >= 0)
			{
				text.Append((char)c);
				// Only the tail of the text is compared after each character. When the mark never
				// appears, all the remaining input is returned.
				if (text.Length >= end.Length && text.ToString(text.Length - end.Length, end.Length) == end)
				{
					text.Length -= end.Length;
					break;
				}
			}
			return text.ToString();
		}
	}
}
