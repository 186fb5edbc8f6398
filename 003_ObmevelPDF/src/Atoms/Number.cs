/*
 * Empty base shared by the numeric atoms; adds nothing to Atom.
 */
namespace Obmevel.PDF.Atoms
{
	public class Number : Atom
	{
		public Number()
		{

		}
	}
}
