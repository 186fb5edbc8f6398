using System;
using Obmevel.PDF.Atoms;

namespace Obmevel.PDF
{
    /// <summary>
    /// This atom indicates a pattern.
    /// </summary>
    public class Pattern : Object
    {
        //--------------------------------------------------------------
        // プライベート変数
        //--------------------------------------------------------------
        protected int _index;                       // ページ内リソース一意インデックス
        protected Obmevel.Drawing.Matrix _matrix;   // 変換行列

        /// <summary>
        /// Instantiate a Pattern object.
        /// </summary>
        public Pattern(int index)
        {
            // The index must be unique among the patterns of a page, because it forms the resource
            // name.
            _index = index;
            // The matrix starts as the identity, with no scaling, rotation or offset.
            _matrix = new Obmevel.Drawing.Matrix(1, 0, 0, 1, 0, 0);
        }

        /// <summary>
        /// Gets or sets an index in a page.
        /// </summary>
        public int Index
        {
            get
            {
                return _index;
            }
            set
            {
                _index = value;
            }
        }

        /// <summary>
        /// Gets the matrix.
        /// </summary>
        public Obmevel.Drawing.Matrix Matrix
        {
            get
            {
                return _matrix;
            }
        }

        /// <summary>
        /// Gets a name of resources in a page.
        /// </summary>
        public string ResourceName()
        {
            // Index 3 gives "P3". This name has to match the one used by the page's content
            // stream.
            return "P" + _index.ToString();
        }
    }
}
