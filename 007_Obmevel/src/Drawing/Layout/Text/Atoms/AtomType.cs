/*
 * Text atom kinds, either Char or Image, plus Default.
 */
namespace Obmevel.Drawing.Layout.Text.Atoms
{
    public enum AtomType
    {
        Default,
        Char,
        Image
    }
}
