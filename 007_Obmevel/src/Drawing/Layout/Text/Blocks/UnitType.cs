/*
 * Text unit kinds: Word, Separator or Image, plus Default.
 */
namespace Obmevel.Drawing.Layout.Text.Blocks
{
    public enum UnitType
    {
        Default,
        Word,
        Separator,
        Image
    }
}
