/*
 * A separator whose subtype is set to Tab on construction.
 */
namespace Obmevel.Drawing.Layout.Text.Blocks
{
    public class TabSeparator : Separator
    {
        public TabSeparator()
        {
            _subtype = SeparatorType.Tab;
        }
    }
}
