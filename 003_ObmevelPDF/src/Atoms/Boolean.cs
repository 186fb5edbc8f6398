using System;

namespace Obmevel.PDF.Atoms
{
	/// <summary>
	/// PDF boolean; the writer decides the literal text for true and false.
	/// </summary>
	public class Boolean : Atom
	{
		bool _value;

		public Boolean() : this(false)
		{

		}

		public Boolean(bool value)
		{
			_value = value;
		}

		/// <summary>
		/// Внутреннее значение
		/// </summary>
		public bool Value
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
			writer.Write(_value);
		}
	}
}
