/*
 * Metafile object kinds: Font, Brush, Pen and Bitmap, plus Default.
 */
namespace Obmevel.WMF
{
    public enum MetaObjectType
    {
        Default,
        Font,
        Brush,
        Pen,
        Bitmap
    }
}
