using System;

namespace Obmevel.PDF.Atoms
{
	/// <summary>
	/// PDF array of atoms, written between square brackets with optional line wrapping.
	/// </summary>
	public class Array : Atom
	{
		AtomCollection _content;
		int            _wrapBound;
		bool           _shrink;

		public Array()
		{
			_content   = new AtomCollection();
			_wrapBound = 0;
			_shrink    = false;
		}

		/// <summary>
		/// Список ссылок массива (AtomCollection)
		/// </summary>
		public AtomCollection Content
		{
			get { return _content; }
		}

		/// <summary>
		/// Количество записей на строку при сериализации
		/// </summary>
		public int WrapBound
		{
			get { return _wrapBound; }
			set { _wrapBound = value; }
		}

		/// <summary>
		/// Сжимать ли массив из одного элемента
		/// </summary>
		public bool Shrink
		{
			get { return _shrink; }
			set { _shrink = value; }
		}

		/// <summary>
		/// Процедура сериализации объекта
		/// </summary>
		/// <param name="writer">Объект для формирования PDF</param>
		/// <returns>Нет</returns>
		public override void Write(Writer writer)
		{
			// With Shrink set, a one-element array is written as its bare element, with no
			// brackets.
			if(_content.Size == 1 && _shrink)
			{
				Atom at = _content[0];
				at.Write(writer);
				return;
			}

			// A wrap bound of 1 puts every element on its own line, so the brackets drop their
			// inner spaces.
			if(_wrapBound == 1)
			{
				writer.Write("[");
				writer.Write(Obmevel.Utils.Constants.NewLineByte);
			}
			else
			{
				writer.Write("[ ");
			}

			for(int i = 0, l = _content.Size; i < l; i++)
			{
				Atom at = _content[i];
				at.Write(writer);

				if(_wrapBound > 0)
				{
					if(i < l-1)
					{
						// Breaks the line after every WrapBound elements; for a bound of 3 and 7
						// items, newlines follow items 3 and 6.
						if((i+1)%_wrapBound == 0)
						{
							writer.Write(Obmevel.Utils.Constants.NewLineByte);
						}
						else
						{
							writer.Write(" ");
						}
					}
				}
				else
				{
					if(i < l-1)
					{
						writer.Write(" ");
					}
				}
			}

			if(_wrapBound == 1)
			{
				writer.Write("]");
			}
			else
			{
				writer.Write(" ]");
			}
		}
	}
}
