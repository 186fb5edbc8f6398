/*
 * Separator kinds: Space, Tab, EOL and EOP, plus Default.
 */
namespace Obmevel.Drawing.Layout.Text.Blocks
{
    public enum SeparatorType
    {
        Default,
        Space,
        Tab,
        EOL,
        EOP
    }
}
