using System;

namespace Obmevel.PDF.Atoms
{
	/// <summary>
	/// Indirect reference written as object number, generation and R.
	/// </summary>
	public class Reference : Atom
	{
		Object _value;

		public Reference() : this(null)
		{

		}

		public Reference(Object value)
		{
			_value = value;
		}

		/// <summary>
		/// Внутреннее значение
		/// </summary>
		public Object Value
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
			// A null target writes nothing, which can leave an empty slot in the enclosing array
			// or dictionary.
			if(_value != null)
			{
				writer.Write(_value.Id);
				writer.Write(" ");
				writer.Write(_value.GenerationId);
				writer.Write(" R");
			}
		}
	}
}
