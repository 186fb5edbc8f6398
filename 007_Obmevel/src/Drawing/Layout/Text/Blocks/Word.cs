/*
 * A unit of type Word built from bricks, runs of text that Area.Draw renders back to back, each
 * carrying its own style and hyperlink.
 */
namespace Obmevel.Drawing.Layout.Text.Blocks
{
    public class Word : Unit
    {
        //===================================================== Instance fields
        private BrickCollection _bricks;

        //======================================================== Constructors
        public Word()
            :base()
        {
            _type = UnitType.Word;
            _bricks = new BrickCollection();
        }

        //=========================================================== Properties
        public BrickCollection Bricks
        {
            get { return _bricks; }
        }
    }
}
