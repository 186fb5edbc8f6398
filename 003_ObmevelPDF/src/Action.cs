/*
 * Declares Action, a PDF object type that adds nothing to the base Object.
 */
namespace Obmevel.PDF
{
    public class Action : Object
    {
        public Action() : base()
        {
        }
    }
}
