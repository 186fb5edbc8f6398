/*
 * Serializes text as a PDF string and writes nothing when the value is null. Each character is
 * encoded both as its low byte and as a big-endian byte pair after an FE FF marker. The pair form
 * is used only when some character is above 255. Encrypted output is RC4-ciphered and written as
 * hex in angle brackets; otherwise it is written as an escaped literal in parentheses.
 */
using System;
using System.IO;

namespace Obmevel.PDF.Atoms
{
	public class String : Atom
	{
		string _value;

		public String() : this(null)
		{

		}

		public String(string value)
		{
			_value = value;
		}

		/// <summary>
		/// Внутреннее значение
		/// </summary>
		public string Value
		{
			get { return _value; }
			set { _value = value; }
		}

		/// <summary>
		/// Процедура сериализации объекта
		/// </summary>
		/// <param name="writer">Объект для формирования PDF</param>
		/// <returns>Нет</returns>
		public override void Write(Writer writer)
		{
			if(_value == null)
			{
				return;
			}

			Encryptor encryptor = writer.Encryptor;

			MemoryStream ordinaryStream = new MemoryStream();
			MemoryStream unicodeStream = new MemoryStream();

			unicodeStream.WriteByte(0xFE);
			unicodeStream.WriteByte(0xFF);

			int i = 0, l = _value.Length;
			bool unicode = false;

			for(; i < l; i++)
			{
				char ch = _value[i];
				// Codes 128 to 255 still fit in one byte, so only codes above 255 force the wide
				// form; for example, code 0x416 becomes the bytes 04 16.
				if(ch > 255)
				{
					unicode = true;
				}

				byte high = (byte)(ch >> 8);
				byte  low = (byte)ch;

				ordinaryStream.WriteByte(low);
				unicodeStream.WriteByte(high);
				unicodeStream.WriteByte(low);
			}

			MemoryStream btr = null;

			if(unicode)
			{
				btr = unicodeStream;
			}
			else
			{
				btr = ordinaryStream;
			}

			if(encryptor != null)
			{
				Obmevel.Encryption.RC4 rc4 = encryptor.RC4;

				btr.Position = 0;
				btr = rc4.Encrypt(btr, encryptor.Key);

				writer.Write("<");
				writer.Format = StreamFormat.Hex;

				if(unicode)
				{
					// The Unicode flag is set only around the wide write and cleared afterwards,
					// so later writes on the same writer are unaffected.
					writer.Unicode = true;
					btr.Position = 0;
					writer.Write(btr);
					writer.Unicode = false;
				}
				else
				{
					btr.Position = 0;
					writer.Write(btr);
				}

				writer.Format = StreamFormat.Default;
				writer.Write(">");
			}
			else
			{
				writer.Write("(");
				writer.Format = StreamFormat.Escape;

				if(unicode)
				{			
					writer.Unicode = true;
					btr.Position = 0;
					writer.Write(btr);
					writer.Unicode = false;
				}
				else
				{
					btr.Position = 0;
					writer.Write(btr);
				}

				writer.Format = StreamFormat.Default;

				writer.Write(")");
			}
		}
	}
}
