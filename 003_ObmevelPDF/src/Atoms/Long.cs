namespace Obmevel.PDF.Atoms
{
	/// <summary>
	/// Signed 64-bit PDF integer for values beyond the int range.
	/// </summary>
	public class Long : Number
	{
		long _value;

		public Long() : this(0)
		{

		}

		public Long(long value)
		{
			_value = value;
		}

		/// <summary>
		/// Внутреннее значение
		/// </summary>
		public long Value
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
			// Uses the long overload of the writer.
			writer.Write(_value);
		}
	}
}
