namespace Obmevel.PDF.Atoms
{
	/// <summary>
	/// PDF name written with a leading slash.
	/// </summary>
	public class Name : Atom
	{
		string _value;

		public Name() : this("")
		{

		}

		public Name(string value)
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
			writer.Write("/");
			// An empty value is written as /NoName, so the output never holds a bare slash; a null
			// value throws.
			if(_value.Length > 0)
			{
				writer.Write(_value);
			}
			else
			{
				writer.Write("NoName");
			}
		}
	}
}
