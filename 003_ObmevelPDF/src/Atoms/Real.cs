namespace Obmevel.PDF.Atoms
{
	/// <summary>
	/// PDF real number held as a float; the writer sets its text form.
	/// </summary>
	public class Real : Number
	{
		float _value;

		public Real() : this(0)
		{

		}

		public Real(float value)
		{
			_value = value;
		}

		/// <summary>
		/// Внутреннее значение
		/// </summary>
		public float Value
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
			// Uses the float overload of the writer.
			writer.Write(_value);
		}
	}
}
