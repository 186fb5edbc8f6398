/*
 * Serializes a RectangleF as a four-number PDF array of its left, top, right and bottom edges; the
 * constructor takes a width and height rather than the far edges.
 */
using System.Drawing;

namespace Obmevel.PDF.Atoms
{
	public class Rectangle : Atom
	{
		RectangleF _bounds;

		public Rectangle() : this(new RectangleF(0, 0, 0, 0))
		{

		}

		public Rectangle(float left, float top, float width, float height) : this(new RectangleF(left, top, width, height))
		{

		}

		public Rectangle(RectangleF bounds)
		{
			_bounds = bounds;
		}

		/// <summary>
		/// Координаты
		/// </summary>
		public RectangleF Bounds
		{
			get { return _bounds; }
			set { _bounds = value; }
		}

		/// <summary>
		/// Процедура сериализации объекта
		/// </summary>
		/// <param name="writer">Объект для формирования PDF</param>
		/// <returns>Нет</returns>
		public override void Write(Writer writer)
		{
			writer.Write("[ ");
			writer.Write(_bounds.Left);
			writer.Write(" ");
			writer.Write(_bounds.Top);
			writer.Write(" ");
			// Right and Bottom are derived values: left 10 with width 30 gives 40, and top 20 with
			// height 40 gives 60.
			writer.Write(_bounds.Right);
			writer.Write(" ");
			writer.Write(_bounds.Bottom);
			writer.Write(" ]");
		}
	}
}
