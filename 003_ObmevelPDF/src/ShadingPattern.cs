/*
 * Describes a shading pattern, pattern type 2, written as a PDF dictionary with a six-number
 * transform and a reference to a separate shading object. The transform comes from the base class,
 * which starts it as the identity, so an untouched pattern writes the matrix 1 0 0 1 0 0. The
 * shading is only stored by its setter; AddNotify is where it gets its document and is registered,
 * so a shading assigned after that call is not registered by this class.
 */
using Obmevel.PDF.Atoms;

namespace Obmevel.PDF
{
    /// <summary>
    /// This atom indicates a shading pattern.
    /// </summary>
    public class ShadingPattern : Pattern
    {
        //--------------------------------------------------------------
        // プライベート変数
        //--------------------------------------------------------------
        private Shading _shading;                   // パターンで利用するシェーディングオブジェクト

        /// <summary>
        /// Instantiate a ShadingPattern object.
        /// </summary>
        public ShadingPattern(int index)
            : base(index)
        {
            // Null means no Shading entry will be written and nothing is registered in AddNotify.
            _shading = null;
        }

        /// <summary>
        /// Gets or sets the shading object (automatically registered).
        /// </summary>
        public Shading Shading
        {
            get
            {
                return _shading;
            }
            set
            {
                // Only stores the value; registration waits for AddNotify.
                _shading = value;
            }
        }

        //--------------------------------------------------------------
        // 子オブジェクト登録用プロシージャ
        //--------------------------------------------------------------
        /// <summary>
        /// Performs registering of sub-atom.
        /// </summary>
        public override void AddNotify()
        {
            if (_shading != null)
            {
                // The shading receives this pattern's document before being added, so it belongs
                // to the same document that writes the reference to it.
                _shading.Document = _document;
                _document.Add(_shading);
            }
        }

        //--------------------------------------------------------------
        // 直列化処理
        //--------------------------------------------------------------

        /// <summary>
        /// Writes out the body of this object.
        /// </summary>
        protected override void WriteBody(Writer writer)
        {
			Dictionary dic = new Dictionary();
			dic.WrapBound = 1;
			Dictionary.EntryCollection entries = dic.Content;
            entries.Add(new Name("Type"), new Name("Pattern"));
            entries.Add(new Name("PatternType"), new Integer(2));            // パターンタイプ: 2=シェーディングパターン
            Array matrix = new Array();		// 現在の空間で定義された変換行列
            // Elements go in the order M11, M12, M21, M22, Dx, Dy, which matches the a b c d e f
            // order of a PDF transformation matrix.
            matrix.Content.Add(new Real(_matrix.M11));
            matrix.Content.Add(new Real(_matrix.M12));
            matrix.Content.Add(new Real(_matrix.M21));
            matrix.Content.Add(new Real(_matrix.M22));
            matrix.Content.Add(new Real(_matrix.Dx));
            matrix.Content.Add(new Real(_matrix.Dy));
            entries.Add(new Name("Matrix"), matrix);
            // Without a shading the dictionary has only Type, PatternType and Matrix.
            if (_shading != null)
            {
                entries.Add(new Name("Shading"), new Reference(_shading));        // シェーディングオブジェクト
            }
            dic.Write(writer);
        }
    }
 }
