using System;

namespace Obmevel.PDF.Atoms
{
	/// <summary>
	/// Unsigned integer value, used for bit-flag fields; written as a plain number.
	/// </summary>
	public class Flags : Number
	{
        ulong _value;

        public Flags() : this(0)
		{

		}

        public Flags(ulong value)
		{
			_value = value;
		}

        /// <summary>
        /// Внутреннее значение
        /// </summary>
        public ulong Value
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
			// Written through the ulong overload of the writer, so large bit values keep their
			// full range.
			writer.Write(_value);
		}
	}
}
