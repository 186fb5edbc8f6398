/*
 * Vertical alignment choices: Top, Middle and Bottom.
 */
namespace Obmevel.Drawing.Layout
{
    public enum VerticalAlignment
    {
        Top,
        Middle,
        Bottom
    }
}
