/*
 * Declares Annot, an annotation object carrying only the base Object's id, value and dictionary.
 */
namespace Obmevel.PDF
{
    public class Annot : Object
    {
        public Annot() : base()
        {
        }
    }
}
