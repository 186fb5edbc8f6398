/*
 * A separator whose subtype is set to Space on construction.
 */
namespace Obmevel.Drawing.Layout.Text.Blocks
{
    public class SpaceSeparator : Separator
    {
        public SpaceSeparator()
        {
            _subtype = SeparatorType.Space;
        }
    }
}
