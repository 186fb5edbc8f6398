using System.Drawing.Drawing2D;

namespace Obmevel.PDF.Operators
{
	/// <summary>
	/// Writes graphics-state commands: save, restore, ExtGState and coordinate transforms.
	/// </summary>
	public class StateOperator : Operator
	{
		public StateOperator() : base()
		{

		}

		/// <summary>
		/// Процедура сохранения текущего графического состояния
		/// </summary>
		/// <returns>Нет</returns>
		public void Save()
		{
			if(_active)
			{
				// Every q must be matched by a later Q in the same content stream.
				_writer.Write("q ");
				_writer.Write(Obmevel.Utils.Constants.NewLineByte);
				_empty = false;
			}
		}

		/// <summary>
		/// Процедура восстановления графического состояния
		/// </summary>
		/// <returns>Нет</returns>
		public void Restore()
		{
			if(_active)
			{
				_writer.Write("Q ");
				_writer.Write(Obmevel.Utils.Constants.NewLineByte);
				_empty = false;
			}
		}

		/// <summary>
		/// Процедура установки параметров, Alpha-Transparency, Blend Mode и.т.д.
		/// </summary>
		/// <param name="state">Ссылка на объект ресурсов</param>
		/// <returns>Нет</returns>
		public void Apply(ExtGState state)
		{
			// A null state writes nothing.
			if(state == null)
			{
				return;
			}

			if(_active)
			{
				_writer.Write("/");
				// The resource name must be registered in the page ExtGState resources.
				_writer.Write(state.ResourceName());
				_writer.Write(" gs ");
				_writer.Write(Obmevel.Utils.Constants.NewLineByte);
				_empty = false;
			}
		}

		/// <summary>
		/// Процедура трансформации в текущей координатной сетке
		/// </summary>
		/// <param name="matrix">Ссылка на объект матрицы</param>
		/// <returns>Нет</returns>
		public void Transform(Obmevel.Drawing.Matrix matrix)
		{
			if(matrix == null)
			{
				return;
			}

			if(_active)
			{
				// The order a b c d e f matches the PDF cm matrix; later drawing is transformed by
				// it.
				_writer.Write(matrix.M11);
				_writer.Write(" ");
				_writer.Write(matrix.M12);
				_writer.Write(" ");
				_writer.Write(matrix.M21);
				_writer.Write(" ");
				_writer.Write(matrix.M22);
				_writer.Write(" ");
				_writer.Write(matrix.Dx);
				_writer.Write(" ");
				_writer.Write(matrix.Dy);
				_writer.Write(" cm ");
				_writer.Write(Obmevel.Utils.Constants.NewLineByte);
				_empty = false;
			}
		}
	}
}
