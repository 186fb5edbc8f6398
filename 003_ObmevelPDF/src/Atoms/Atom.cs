/*
 * Base PDF value whose Write emits nothing unless a subclass overrides it.
 */
namespace Obmevel.PDF.Atoms
{
	public class Atom
	{
		public Atom()
		{

		}

		public virtual void Write(Writer writer)
		{

		}
	}
}
