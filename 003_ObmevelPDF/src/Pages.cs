using Obmevel.PDF.Atoms;

namespace Obmevel.PDF
{
    /// <remarks>
    /// This atom indicates a set of document page.
    /// </remarks>
    public class Pages : Object
    {
        //--------------------------------------------------------------
        // プライベート変数
        //--------------------------------------------------------------
        protected PageCollection _content;           // Pageオブジェクトコレクション

        /// <summary>
        /// Instantiates a Pages object.
        /// </summary>
        public Pages()
        {
            _content = new PageCollection();
            // Pages added through Content take this node as their Parent and join this node's
            // document.
            _content.Owner = this;
        }

        /// <summary>
        /// Gets the collection of page instance.
        /// </summary>
        public PageCollection Content
        {
            get
            {
                return _content;
            }
        }

        /// <summary>
        /// Adds a page to this document (612 x 792).
        /// </summary>
        public Page AddPage()
        {
            return AddPage(612, 792);
        }

        /// <summary>
        /// Adds a page to this document (specified width and height).
        /// </summary>
        public Page AddPage(float width, float height)
        {
            // The new page is registered through the collection's Add, so it gets Parent and
            // document registration.
            Page page = new Page(width, height);
            _content.Add(page);
            return page;
        }

        //--------------------------------------------------------------
        // 直列化処理
        //--------------------------------------------------------------

        /// <summary>
        /// Writes out the body of this object.
        /// </summary>
        protected override void WriteBody(Writer writer)
        {
			Dictionary newd = new Dictionary();
			newd.WrapBound = 1;
			Dictionary.EntryCollection e = newd.Content;
            e.Add(new Name("Type"), new Name("Pages"));
            // Extra entries already in _dictionary are copied in after Type. Nothing removes
            // duplicates of Kids or Count.
            int i = 0, j = _dictionary.Content.Size;
            while (i < j)
            {
                Dictionary.Entry entry = new Dictionary.Entry(_dictionary.Content[i]);
                e.Add(entry);
                i++;
            }
            Array kids = new Array();
			kids.WrapBound = 16;
            i = 0;
            j = _content.Size;
            while (i < j)
            {
                kids.Content.Add(new Reference(_content[i]));
                i++;
            }
            e.Add(new Name("Kids"), kids);
            // Count is the number of direct kids only. Nested Pages nodes are not expanded.
            e.Add(new Name("Count"), new Integer(j));
            newd.Write(writer);
        }
    }
}
