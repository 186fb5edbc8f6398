namespace Obmevel.PDF.Atoms
{
	/// <summary>
	/// Link target written as an XYZ destination array: page reference, left, top and zoom.
	/// </summary>
	public class Destination : Atom
	{
		Page  _page;
		float _left;
		float _top;
		float _zoom;

		public Destination() : this(null, 0, 0, 0)
		{

		}

		public Destination(Page page, float top) : this(page, 0, top, 0)
		{

		}

		public Destination(Page page, float left, float top) : this(page, left, top, 0)
		{

		}

		public Destination(Page page, float left, float top, float zoom)
		{
			_page = page;
			_left = left;
			_top  = top;
			_zoom = zoom;
		}

		/// <summary>
		/// Страница, к которой применяется действие
		/// </summary>
		public Page Page
		{
			get { return _page; }
			set { _page = value; }
		}

		/// <summary>
		/// Положение вывода левой границы страницы
		/// </summary>
		public float Left
		{
			get { return _left; }
			set { _left = value; }
		}

		/// <summary>
		/// Положение вывода верхней границы страницы
		/// </summary>
		public float Top
		{
			get { return _top; }
			set { _top = value; }
		}

		/// <summary>
		/// Масштаб вывода страницы
		/// </summary>
		public float Zoom
		{
			get { return _zoom; }
			set { _zoom = value; }
		}

		/// <summary>
		/// Процедура сериализации объекта
		/// </summary>
		/// <param name="writer">Объект для формирования PDF</param>
		/// <returns>Нет</returns>
		public override void Write(Writer writer)
		{
			writer.Write("[ ");

			// With no page the array holds no reference before /XYZ.
			if(_page != null)
			{
				Reference reference = new Reference(_page);
				reference.Write(writer);
			}

			writer.Write(" /XYZ ");
			writer.Write(_left);
			writer.Write(" ");
			writer.Write(_top);
			writer.Write(" ");
			// Zoom is kept as a percentage and written as a factor; 150 becomes 1.5, and 0 leaves
			// the zoom unchanged.
			writer.Write(_zoom/100.0f);
			writer.Write(" ]");
		}
	}
}
