/*
 * Horizontal alignment choices: Left, Center, Right and Justify.
 */
namespace Obmevel.Drawing.Layout
{
    public enum TextAlignment
    {
        Left,
        Center,
        Right,
        Justify
    }
}
