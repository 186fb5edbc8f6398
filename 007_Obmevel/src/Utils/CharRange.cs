namespace Obmevel.Utils
{
	/// <summary>
	/// Диапазон символов.
	/// </summary>
	public class CharRange
	{
		/// <summary>
		/// Начало и конец диапазона.
		/// </summary>
		private char _start, _end;


		/// <summary>
		/// The default range is from '\0' to '\0' and holds only that one character when bounds are
		/// included.
		/// </summary>
		public CharRange() : this('\x0', '\x0')
		{


		}

		public CharRange(char start, char end)
		{
			this._start = start;
			this._end = end;

		}

		/// <summary>
		/// Доступ к началу диапазона.
		/// </summary>
		public char Start
		{
			get
			{
				return _start;
			}

			set
			{
				_start = value;
			}
		}

        /// <summary>
        /// Доступ к концу диапазона.
        /// </summary>
        public char End
		{
			get
			{
				return _end;
			}

			set
			{
				_end = value;
			}
		}

		/// <summary>
		/// Этот метод проверяет вхождение символа в диапазон. Границы диапазона могут 
		/// включаться или не включаться.
		/// </summary>
		/// <param name="ch">Проверяемый символ.</param>
		/// <param name="strong">Включать ли границы диапазона.</param>
		/// <returns>Вхождение или не вхождение символа в диапазон.</returns>
		public bool Contains(char ch, bool strong)
		{
			//если границы включены
			if (strong == true)
			{
				// Inclusive test: with Start 'a' and End 'z', both 'a' and 'z' are contained.
				if (ch >= _start && ch <= _end) return true;
				else return false;
			}
			//если границы не включены
			else
			{
				// Exclusive test: the bounds themselves are not contained, so a range with Start
				// equal to End contains nothing.
				if (ch > _start && ch < _end) return true;
				else return false;
			}
		}
	}
}
