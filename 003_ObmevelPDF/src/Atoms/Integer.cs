namespace Obmevel.PDF.Atoms
{
	/// <summary>
	/// Signed 32-bit PDF integer; the writer formats the number.
	/// </summary>
	public class Integer : Number
	{
		int _value;

		public Integer() : this(0)
		{

		}

		public Integer(int value)
		{
			_value = value;
		}

		/// <summary>
		/// Внутреннее значение
		/// </summary>
		public int Value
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
			// Negative values are written with a sign as the writer formats them.
			writer.Write(_value);
		}
	}
}
