/*
 * Five rotation anchor points: the four corners plus Center.
 */
namespace Obmevel.Drawing.Layout
{
    public enum RotationBase
    {
        LeftBottom,
        LeftTop,
        Center,
        RightTop,
        RightBottom
    }
}
