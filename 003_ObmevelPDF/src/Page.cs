/*
 * Models one page and writes it out as a PDF page dictionary. Size, drawing stream, graphics
 * helper, document link and resource tables come from the base class. The constructor makes the
 * base stream the first content entry. AddNotify registers that stream with the document, and
 * WriteBody later refers to it from the Contents array. The three annotation helpers convert
 * caller coordinates through the page's graphics object and then hand the new annotation to the
 * annotation collection, which owns them. WriteBody reads every collection at write time, so
 * anything added before writing appears in the output.
 */
using System.Collections;
using System.Drawing;
using Obmevel.PDF.Atoms;
using Rectangle = Obmevel.PDF.Atoms.Rectangle;

namespace Obmevel.PDF
{
    /// <remarks>
    /// This atom indicates a document page.
    /// </remarks>
    public class Page : Arena
    {
        //--------------------------------------------------------------
        // プライベート変数
        //--------------------------------------------------------------
        private Pages _parent;               // 親Pagesオブジェクト
        /// <summary>
        /// Stored once by the constructor; only a getter exposes it, so a page's rotation cannot
        /// change after creation.
        /// </summary>
        private RotationAngle _angle;        // 回転角
        /// <summary>
        /// Optional; when null, WriteBody emits no Thumb entry.
        /// </summary>
        private Thumbnail _thumbnail;        // サムネイルイメージオブジェクト
        /// <summary>
        /// The collection is given this page as owner in the constructor, so annotations are
        /// attached through it rather than set directly.
        /// </summary>
        private AnnotCollection _annots;     // アノテーションコレクション
        /// <summary>
        /// Holds the objects referenced from the Contents array, starting with the page's own
        /// drawing stream.
        /// </summary>
        private ObjectCollection _contents;  // 内容データ群

        /// <summary>
        /// Instantiates a Page object (612 x 792, zero angle).
        /// </summary>
        public Page()
            : this(612, 792, RotationAngle.Angle0)
        {
        }

        /// <summary>
        /// Instantiates a Page object (specified with page width and height, zero angle).
        /// </summary>
        public Page(float width, float height)
            : this(width, height, RotationAngle.Angle0)
        {
        }

        /// <summary>
        /// Instantiates a Page object (specified by page width, height and rotation angle).
        /// </summary>
        public Page(float width, float height, RotationAngle angle)
        {
            // Width and height become the MediaBox, whose origin WriteBody always writes as 0,0.
            _width = width;
            _height = height;
            _angle = angle;
            _parent = null;
            _thumbnail = null;
            _annots = new AnnotCollection();
            _annots.Owner = this;
            _contents = new ObjectCollection();
            // The base stream goes in first, so it is index 0 of the Contents array unless the
            // collection is later rearranged.
            _contents.Add(_stream);
            // Created last, after the size fields are set, since it is given this page as it
            // stands.
            _graphics = new Graphics(this);
        }

        /// <summary>
        /// Gets or sets the Pages.
        /// </summary>
        public Pages Parent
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
        /// Gets the rotation angle.
        /// </summary>
        public RotationAngle RotationAngle
        {
            get
            {
                return _angle;
            }
        }

        /// <summary>
        /// Gets or sets the thumbnail of this page (automatically registered).
        /// </summary>
        public Thumbnail Thumbnail
        {
            get
            {
                return _thumbnail;
            }
            set
            {
                _thumbnail = value;
                // Assigning null only clears the field; nothing is removed from the document.
                if (_thumbnail != null)
                {
                    // Relies on this page already having its document, since the thumbnail is
                    // registered with it at once rather than in AddNotify.
                    _thumbnail.Document = _document;
                    _document.Add(_thumbnail);
                }
            }
        }

        /// <summary>
        /// Gets the collection of annotations.
        /// </summary>
        public AnnotCollection Annots
        {
            get
            {
                return _annots;
            }
        }

        /// <summary>
        /// Gets the collection of contents.
        /// </summary>
        public ObjectCollection Contents
        {
            get
            {
                return _contents;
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
            // Puts the drawing stream into the document's object set so the Reference objects
            // written in Contents point to a registered object.
            _document.Add(_stream);
        }

        /// <summary>
        /// Adds a popup annotation to this page.
        /// </summary>
        /// <remarks>
        /// Coordinates specify the upper left corner of this annotation.
        /// </remarks>
        public PopupAnnot AddPopupAnnot(float x, float y, float width, float height, bool opened)
        {
            PopupAnnot annot = new PopupAnnot();
            // The annotation's corner is built from the translated x and from y + height, the
            // lower edge of a box whose top-left is (x, y). For x = 10, y = 20, height = 50 the y
            // value passed to TranslateY is 70; width and height are stored untranslated.
            annot.Rect = new RectangleF(_graphics.TranslateX(x), _graphics.TranslateY(y + height), width, height);
            annot.Opened = opened;
            _annots.Add(annot);
            return annot;
        }

        /// <summary>
        /// Adds a note annotation which is looked like as sticky note to this page.
        /// </summary>
        /// <remarks>
        /// Coordinates specify the upper left corner of this annotation.
        /// Width and height of this note are 32.
        /// </remarks>
        public TextAnnot AddTextAnnot(float x, float y, string title, string text, Color color)
        {
            TextAnnot annot = new TextAnnot();
            annot.Color = color;
            // The note is always 32 by 32, so its lower edge is y + 32; for y = 100 TranslateY
            // receives 132.
            annot.Rect = new RectangleF(_graphics.TranslateX(x), _graphics.TranslateY(y + 32), 32, 32);
            annot.Title = title;
            annot.Text = text;
            _annots.Add(annot);
            return annot;
        }

        /// <summary>
        /// Adds a free text annotation to this page.
        /// </summary>
        /// <remarks>
        /// Coordinates specify the upper left corner of this annotation.
        /// </remarks>
        public FreeTextAnnot AddFreeTextAnnot(float x, float y, float width, float height, float borderWidth, string text, Color backColor, Color textColor, float textSize)
        {
            FreeTextAnnot annot = new FreeTextAnnot();
            // Uses the same corner conversion as AddPopupAnnot: translated x and translated y +
            // height, with width and height unchanged.
            annot.Rect = new RectangleF(_graphics.TranslateX(x), _graphics.TranslateY(y + height), width, height);
            annot.Text = text;
            annot.BackColor = backColor;
            annot.TextColor = textColor;
            annot.TextSize = textSize;
            annot.BorderWidth = borderWidth;
            _annots.Add(annot);
            return annot;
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
			entries.Add(new Name("Type"), new Name("Page"));
            if (_parent != null)
            {
                entries.Add(new Name("Parent"), new Reference(_parent));
            }
            entries.Add(new Name("MediaBox"), new Rectangle(0, 0, _width, _height));
            // Each of the four known angles writes its degree value; a value outside these cases
            // writes no Rotate entry at all.
            switch (_angle)
            {
                case RotationAngle.Angle0:
                    entries.Add(new Name("Rotate"), new Integer(0));
                    break;
                case RotationAngle.Angle90:
                    entries.Add(new Name("Rotate"), new Integer(90));
                    break;
                case RotationAngle.Angle180:
                    entries.Add(new Name("Rotate"), new Integer(180));
                    break;
                case RotationAngle.Angle270:
                    entries.Add(new Name("Rotate"), new Integer(270));
                    break;
            }
            // The Resources dictionary is written only when at least one resource table holds
            // entries; a page with none of them gets no Resources entry, even if procedure-set
            // flags are set.
            if (_fonts.Count > 0 || _images.Count > 0
                || _templates.Count > 0 || _egStates.Count > 0 || _patterns.Count > 0)
            {
                Dictionary resources = new Dictionary();
				resources.WrapBound = 1;
                // ProcSet is always added inside Resources, and may be an empty array when no flag
                // is set.
                Array procset = new Array();
                if (_procset.Check(Procset.PDF))
                {
                    procset.Content.Add(new Name("PDF"));
                }
                if (_procset.Check(Procset.Text))
                {
                    procset.Content.Add(new Name("Text"));
                }
                if (_procset.Check(Procset.ImageB))
                {
                    procset.Content.Add(new Name("ImageB"));
                }
                if (_procset.Check(Procset.ImageC))
                {
                    procset.Content.Add(new Name("ImageC"));
                }
                if (_procset.Check(Procset.ImageI))
                {
                    procset.Content.Add(new Name("ImageI"));
                }
                resources.Content.Add(new Name("ProcSet"), procset);
                if (_fonts.Count > 0)
                {
                    Dictionary fonts = new Dictionary();
					fonts.WrapBound = 16;
                    // A font can hold several references, and each one gets its own resource name
                    // from ResourceName with its index, so one Font key can add several entries.
                    foreach (DictionaryEntry entry in _fonts)
                    {
                        Font font = (Font)entry.Key;
                        for (int i = 0, size = font.References.Size; i < size; i++)
                        {
                            FontReference reference = font.References[i];
                            fonts.Content.Add(new Name(font.ResourceName(i)), new Reference(reference));
                        }
                    }
                    resources.Content.Add(new Name("Font"), fonts);
                }
                // Images and templates share one XObject dictionary, so their resource names must
                // not collide.
                if (_images.Count > 0 || _templates.Count > 0)
                {
                    Dictionary xobjs = new Dictionary();
					xobjs.WrapBound = 16;
                    foreach (DictionaryEntry entry in _images)
                    {
                        Image image = (Image)entry.Key;
                        xobjs.Content.Add(new Name(image.ResourceName()), new Reference(image));
                    }
                    foreach (DictionaryEntry entry in _templates)
                    {
                        Template template = (Template)entry.Key;
                        xobjs.Content.Add(new Name(template.ResourceName()), new Reference(template));
                    }
                    resources.Content.Add(new Name("XObject"), xobjs);
                }
                if (_egStates.Count > 0)
                {
                    Dictionary states = new Dictionary();
					states.WrapBound = 16;
                    foreach (DictionaryEntry entry in _egStates)
                    {
                        ExtGState state = (ExtGState)entry.Key;
                        states.Content.Add(new Name(state.ResourceName()), new Reference(state));
                    }
                    resources.Content.Add(new Name("ExtGState"), states);
                }
                if (_patterns.Count > 0)
                {
                    Dictionary patterns = new Dictionary();
					patterns.WrapBound = 16;
                    foreach (DictionaryEntry entry in _patterns)
                    {
                        Pattern pattern = (Pattern)entry.Key;
                        patterns.Content.Add(new Name(pattern.ResourceName()), new Reference(pattern));
                    }
                    resources.Content.Add(new Name("Pattern"), patterns);
                }
                entries.Add(new Name("Resources"), resources);
            }
            // Every object in the contents collection, including the base stream, is written as a
            // reference; an empty collection drops the Contents entry.
            int num = _contents.Size;
            if (num > 0)
            {
                Array contents = new Array();
				contents.Shrink = true;
                for (int i = 0; i < num; i++)
                {
                    contents.Content.Add(new Reference(_contents[i]));
                }
                entries.Add(new Name("Contents"), contents);
            }
            if (_thumbnail != null)
            {
                entries.Add(new Name("Thumb"), new Reference(_thumbnail));
            }
            // Annots lists references to each annotation in collection order, and is omitted when
            // there are none.
            num = _annots.Size;
            if (num > 0)
            {
                Array annots = new Array();
                for (int i = 0; i < num; i++)
                {
                    annots.Content.Add(new Reference(_annots[i]));
                }
                entries.Add(new Name("Annots"), annots);
            }
            dic.Write(writer);
        }
    }
}
