using System.IO;

namespace Obmevel.PDF.Operators
{
	/// <summary>
	/// Keeps one operator active at a time and flushes the previous one when another is selected,
	/// keeping commands in order.
	/// </summary>
	public class Semaphore
	{
		Operator _activeOperator;
		Stream   _stream;

		public Semaphore()
		{
			_activeOperator = null;
			_stream         = null;
		}

		/// <summary>
		/// Поток для вывода операторов
		/// </summary>
		public Stream Stream
		{
			get { return _stream; }
			set { _stream = value; }
		}

		/// <summary>
		/// Процедура выбора нового оператора, с закрытием предыдущего
		/// </summary>
		/// <param name="op">Ссылка на следующий оператор</param>
		/// <returns>Нет</returns>
		public void Select(Operator op)
		{
			// Selecting the operator already active does nothing, so its buffer keeps growing.
			if(_activeOperator != op)
			{
				if(_activeOperator != null && _activeOperator.Active)
				{
					// The previous operator is closed and its buffer written to the page content
					// before the new one opens.
					_activeOperator.Close();
					if(_stream != null)
					{		
						// A null page stream or content skips the flush, and the closed operator
						// keeps its buffered commands.
						System.IO.Stream stream = _stream.Content;
						if(stream != null)
						{
							_activeOperator.FlushWrite(new Writer(stream));
						}
					}
				}

				if(op != null && !op.Active)
				{
					op.Open();
				}

				_activeOperator = op;
			}
		}
	}
}
