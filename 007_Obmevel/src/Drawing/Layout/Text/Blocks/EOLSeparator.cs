/*
 * Separator marked with the EOL subtype; it adds no other state.
 */
namespace Obmevel.Drawing.Layout.Text.Blocks
{
	public class EOLSeparator:Separator
	{
		/* Constructors */
		
		public EOLSeparator()
		{
			_subtype = SeparatorType.EOL;
		}
	}
}
