namespace Obmevel.PDF.Atoms
{
	/// <summary>
	/// Raw bytes written as a PDF hex string, not encrypted here.
	/// </summary>
	public class Literal : Atom
	{
		byte[] _value;

		public Literal() : this(null)
		{

		}

		public Literal(byte[] value)
		{
			_value = value;
		}

		/// <summary>
		/// Внутреннее значение
		/// </summary>
		public byte[] Value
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
			writer.Write("<");
			// Hex format applies only to the payload, so the angle brackets stay literal; it is
			// reset before the closing one.
			writer.Format = StreamFormat.Hex;
			writer.Write(_value);
			writer.Format = StreamFormat.Default;
			writer.Write(">");
		}
	}
}
