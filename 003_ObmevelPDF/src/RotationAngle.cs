namespace Obmevel.PDF
{
	// PDF > Rotation
	// Угол поворота страницы
	// Тип: Integer
	// [OPT, Default: 0]
	public enum RotationAngle {Angle0, Angle90, Angle180, Angle270}
}
