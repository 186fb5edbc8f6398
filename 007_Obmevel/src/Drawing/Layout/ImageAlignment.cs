/*
 * Top, middle and bottom placements for an image, used by IText's image overloads.
 */
namespace Obmevel.Drawing.Layout
{
    public enum ImageAlignment
    {
        Top,
        Middle,
        Bottom
    }
}
