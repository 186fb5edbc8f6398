using System.Drawing;

namespace Obmevel.Drawing.Layout 
{
	/// <summary>
	/// Block with no content of its own. It draws only its background and borders inside its own
	/// clip.
	/// </summary>
	public class Rule : Block
	{
		#region Конструктор.
		public Rule()
		{
		}
		#endregion

		#region Открытые методы класса.
		public override void Draw(IGraphics graphics)
		{
			// Сохраняем состояние графики.
			GraphicsState state = graphics.State;
			// Координаты отступа от "левого верха".
			System.Drawing.PointF offset = ClientToView(0, 0);
			// X и Y из левого верха.
			float left = offset.X;
			float top = offset.Y;
			// Устанавливаем границы области рисования.
			graphics.SaveClip(left, top, _width, _height);

			DrawBackground(graphics, left, top, _width, _height, _backColor);
			DrawBorders(graphics, left, top, _width, _height, _borders);

			// Clip is restored before the saved graphics state.
			graphics.RestoreClip();
			graphics.State = state;
		}
		#endregion
	}
}
