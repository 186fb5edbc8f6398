/*
 * Serializes a DateTime as a PDF date string, D:YYYYMMDDHHmmSS followed by a fixed zero-offset
 * suffix. When the writer carries an Encryptor, the text is built in a separate in-memory Writer,
 * RC4-encrypted with the encryptor's key and written as hex between angle brackets. Otherwise it
 * is written directly as a parenthesized literal. Both branches format the fields the same way.
 */
using System;
using System.IO;

namespace Obmevel.PDF.Atoms
{
	public class Date : Atom
	{
		DateTime _value;

		public Date() : this(DateTime.UtcNow)
		{

		}

		public Date(DateTime value)
		{
			_value = value;
		}

		/// <summary>
		/// Внутреннее значение
		/// </summary>
		public DateTime Value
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
			Encryptor encryptor = writer.Encryptor;

			if(encryptor != null)
			{
				writer.Write("<");
				// Hex format is switched on only after the opening bracket and reset before the
				// closing one, so both brackets are written as plain characters.
				writer.Format = StreamFormat.Hex;

				Obmevel.Encryption.RC4 rc4 = encryptor.RC4;

				MemoryStream btr = new MemoryStream();
				Writer wrt = new Writer(btr);
				wrt.Write("D:");

				string buffer;
				int year = _value.Year;
				// Fixed-width padding keeps every field a constant length; for example, month 3
				// becomes 03 and year 7 becomes 0007.
				buffer = year.ToString("0000");
				wrt.Write(buffer);

				int month = _value.Month;
				buffer = month.ToString("00");
				wrt.Write(buffer);

				int day = _value.Day;
				buffer = day.ToString("00");
				wrt.Write(buffer);

				int hour = _value.Hour;
				buffer = hour.ToString("00");
				wrt.Write(buffer);

				int minute = _value.Minute;
				buffer = minute.ToString("00");
				wrt.Write(buffer);

				int second = _value.Second;
				buffer = second.ToString("00");
				wrt.Write(buffer);

				wrt.Write("-00'00'");

				// Rewound so the encryption reads the whole date text from its first byte.
				btr.Position = 0;
				btr = rc4.Encrypt(btr, encryptor.Key);
				btr.Position = 0;

				writer.Write(btr);

				writer.Format = StreamFormat.Default;
				writer.Write(">");
			}
			else
			{
				writer.Write("(D:");

				string buffer;
				int year = _value.Year;
				buffer = year.ToString("0000");
				writer.Write(buffer);

				int month = _value.Month;
				buffer  = month.ToString("00");
				writer.Write(buffer);

				int day = _value.Day;
				buffer  = day.ToString("00");
				writer.Write(buffer);

				int hour = _value.Hour;
				buffer = hour.ToString("00");
				writer.Write(buffer);

				int minute = _value.Minute;
				buffer = minute.ToString("00");
				writer.Write(buffer);

				int second = _value.Second;
				buffer = second.ToString("00");
				writer.Write(buffer);

				writer.Write("-00'00'");

				writer.Write(")");
			}
		}
	}
}
