/*
 * Separator marked with the EOP subtype; it adds no other state.
 */
namespace Obmevel.Drawing.Layout.Text.Blocks
{
	public class EOPSeparator:Separator
	{
		/* Constructors */

		public EOPSeparator()
		{
			_subtype = SeparatorType.EOP;
		}
	}
}
