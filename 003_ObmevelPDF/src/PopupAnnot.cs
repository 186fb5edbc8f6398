using System.Collections.Generic;
using System.Drawing;
using Obmevel.PDF.Atoms;
using Rectangle = Obmevel.PDF.Atoms.Rectangle;

namespace Obmevel.PDF
{
    /// <summary>
    /// This atom indicates a popup annotation contents.
    /// </summary>
    public class PopupAnnot : Annot
    {
        //--------------------------------------------------------------
        // プライベート変数
        //--------------------------------------------------------------

        Annot _parent;                     // 親アノテーションオブジェクト(親オブジェクトはページのアノテーションコレクションに存在している)
        RectangleF _rect;                  // 分布矩形
        bool _opened;                      // ポップアップ表示フラグ

        public PopupAnnot()
        {
            // A popup with no parent writes no Parent key. Its rectangle starts empty until Rect
            // is set.
            _parent = null;
            _rect = new RectangleF(0, 0, 0, 0);
            _opened = false;
        }

        /// <summary>
        /// Gets or sets the original annotation which is looked by this popup.
        /// </summary>
        public Annot Parent
        {
            get
            {
                return _parent;
            }
            set
            {
                _parent = value;
            }
        }

        /// <summary>
        /// Gets or sets the rectangle area of this annotation.
        /// </summary>
        public RectangleF Rect
        {
            get
            {
                return _rect;
            }
            set
            {
                _rect = value;
            }
        }

        /// <summary>
        /// Gets or sets the flag of display when document is opened.
        /// </summary>
        public bool Opened
        {
			get
			{
				return _opened;
			}
			set
			{
				_opened = value;
			}
		}

        //--------------------------------------------------------------
        // 直列化処理
        //--------------------------------------------------------------

        /// <summary>
        /// Writes out the body of this object.
        /// </summary>
		protected override void WriteBody (Writer writer)
		{
			Dictionary dic = new Dictionary();
			dic.WrapBound = 1;
			Dictionary.EntryCollection entries = dic.Content;
			entries.Add(new Name("Type"), new Name("Annot"));
			entries.Add(new Name("Subtype"), new Name("Popup"));
			// The flag value is 28, the sum of bits 4, 8 and 16.
			entries.Add(new Name("F"), new Integer(4 + 8 + 16));
			if (_parent != null)
			{
				// The parent annotation has to be registered elsewhere, because only a reference
				// is written here.
				entries.Add(new Name("Parent"), new Reference(_parent));
			}
			entries.Add(new Name("Rect"), new Rectangle(_rect));
			// Open is always written, even when it is false.
			entries.Add(new Name("Open"), new Boolean(_opened));
			dic.Write(writer);
		}
	}
}
