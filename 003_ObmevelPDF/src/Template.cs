/*
 * Represents a reusable drawing surface that is written as a PDF form XObject. It takes its
 * drawing state from Arena and gets its own Graphics for drawing onto it. When written, it emits a
 * form dictionary with the bounding box, the transformation matrix and, if any were used, a
 * resource dictionary listing fonts, images, nested templates, graphics states and patterns, then
 * hands that dictionary to its content stream. AddNotify must run before writing so the stream can
 * read the document's options, and other content refers to the template by the name from
 * ResourceName.
 */
using System;
using System.Collections.Generic;

namespace Obmevel.PDF
{
    public class Template : Arena
    {
        /// <summary>
        /// Number that makes the resource name unique; it starts at 0 and is set from outside
        /// through Index.
        /// </summary>
        private int _index;
        /// <summary>
        /// Starts as the identity matrix and is written as the form's /Matrix entry.
        /// </summary>
        private Obmevel.Drawing.Matrix _matrix;

        public Template(float width, float height)
            : base()
        {
            this._width = width;
            this._height = height;
            this._graphics = new Graphics(this);
            this._index = 0;
            this._matrix = new Obmevel.Drawing.Matrix(1.0f, 0.0f, 0.0f, 1.0f, 0.0f, 0.0f);
        }

        public int Index
        {
            get { return _index; }
            set { this._index = value; }
        }

        public Obmevel.Drawing.Matrix Matrix
        {
            get
            {
                return _matrix;
            }
        }

        /// <summary>
        /// Builds the name from the index, so Index 3 gives "T3"; two templates with the same index
        /// get the same name.
        /// </summary>
        public string ResourceName()
        {
            return "T" + this._index;
        }

        /// <summary>
        /// Links the content stream to the owning document, because Stream.Write reads the
        /// compression and encoding options and the compressor from it.
        /// </summary>
        public override void AddNotify()
        {
            _stream.Document = _document;
        }

        protected override void WriteBody(Writer writer)
        {
            Obmevel.PDF.Atoms.Dictionary dictionary = new PDF.Atoms.Dictionary();
            dictionary.WrapBound = 1;
            Obmevel.PDF.Atoms.Dictionary.EntryCollection entryCollection = dictionary.Content;
            entryCollection.Add(new PDF.Atoms.Name("Type"), new Obmevel.PDF.Atoms.Name("XObject"));
            entryCollection.Add(new PDF.Atoms.Name("Subtype"), new Obmevel.PDF.Atoms.Name("Form"));
            entryCollection.Add(new PDF.Atoms.Name("FormType"), new Obmevel.PDF.Atoms.Integer(1));
            // BBox spans the full template size from the origin; for example, a 200 by 100
            // template gives [0 0 200 100].
            entryCollection.Add(new PDF.Atoms.Name("BBox"), new Obmevel.PDF.Atoms.Rectangle(0.0f, 0.0f, this._width, this._height));
            // The matrix is written as six numbers in the order M11, M12, M21, M22, Dx, Dy.
            Obmevel.PDF.Atoms.Array arrayMatrix = new PDF.Atoms.Array();
            arrayMatrix.Content.Add(new Obmevel.PDF.Atoms.Real(_matrix.M11));
            arrayMatrix.Content.Add(new Obmevel.PDF.Atoms.Real(_matrix.M12));
            arrayMatrix.Content.Add(new Obmevel.PDF.Atoms.Real(_matrix.M21));
            arrayMatrix.Content.Add(new Obmevel.PDF.Atoms.Real(_matrix.M22));
            arrayMatrix.Content.Add(new Obmevel.PDF.Atoms.Real(_matrix.Dx));
            arrayMatrix.Content.Add(new Obmevel.PDF.Atoms.Real(_matrix.Dy));
            entryCollection.Add(new PDF.Atoms.Name("Matrix"), arrayMatrix);
            // The whole Resources entry is left out when all five collections are empty, so no
            // ProcSet is written in that case either.
            if (_fonts.Count > 0 || _images.Count > 0 || _templates.Count > 0 || _egStates.Count > 0 || _patterns.Count > 0)
            {
                Obmevel.PDF.Atoms.Dictionary dictionaryResource = new PDF.Atoms.Dictionary();
                dictionaryResource.WrapBound = 1;
                Obmevel.PDF.Atoms.Array procSetArray = new PDF.Atoms.Array();
                // Each Check value maps to one ProcSet name: 1 PDF, 2 Text, 4 ImageB, 8 ImageC, 16
                // ImageI. So checks passing for 1 and 2 give [/PDF /Text].
                if (this._procset.Check(1))
                {
                    procSetArray.Content.Add(new Obmevel.PDF.Atoms.Name("PDF"));
                }
                if (this._procset.Check(2))
                {
                    procSetArray.Content.Add(new Obmevel.PDF.Atoms.Name("Text"));
                }
                if (this._procset.Check(4))
                {
                    procSetArray.Content.Add(new Obmevel.PDF.Atoms.Name("ImageB"));
                }
                if (this._procset.Check(8))
                {
                    procSetArray.Content.Add(new Obmevel.PDF.Atoms.Name("ImageC"));
                }
                if (this._procset.Check(16))
                {
                    procSetArray.Content.Add(new Obmevel.PDF.Atoms.Name("ImageI"));
                }
                dictionaryResource.Content.Add(new Obmevel.PDF.Atoms.Name("ProcSet"), procSetArray);
                if (_fonts.Count > 0)
                {
                    Obmevel.PDF.Atoms.Dictionary dictionaryFont = new PDF.Atoms.Dictionary();
                    dictionaryFont.WrapBound = 16;
                    // The font table is enumerated as key/value entries keyed by Font, so the
                    // order of the names follows the collection's enumeration order.
                    System.Collections.IEnumerator enumerator = _fonts.GetEnumerator();
                    enumerator.Reset();
                    while (enumerator.MoveNext())
                    {
                        System.Collections.DictionaryEntry entry = (System.Collections.DictionaryEntry)enumerator.Current;
                        Obmevel.PDF.Font font = (Obmevel.PDF.Font)entry.Key;
                        // A font adds one entry per FontReference, each named by ResourceName(i);
                        // a font with two references yields two names pointing to two objects.
                        for (int i = 0, n = font.References.Size; i < n; i++)
                        {
                            Obmevel.PDF.FontReference fontReference = font.References[i];
                            dictionaryFont.Content.Add(new Obmevel.PDF.Atoms.Name(font.ResourceName(i)), new Obmevel.PDF.Atoms.Reference(fontReference));
                        }
                    }
                    dictionaryResource.Content.Add(new PDF.Atoms.Name("Font"), dictionaryFont);
                }
                // Images and nested templates share one XObject dictionary, with images added
                // first; each name comes from that object's own ResourceName.
                if (_images.Count > 0 || _templates.Count > 0)
                {
                    Obmevel.PDF.Atoms.Dictionary dictionaryXObject = new PDF.Atoms.Dictionary();
                    dictionaryXObject.WrapBound = 16;
                    System.Collections.IEnumerator enumerator = _images.GetEnumerator();
                    enumerator.Reset();
                    while (enumerator.MoveNext())
                    {
                        System.Collections.DictionaryEntry entry = (System.Collections.DictionaryEntry)enumerator.Current;
                        Obmevel.PDF.Image image = (Obmevel.PDF.Image)entry.Key;
                        dictionaryXObject.Content.Add(new Obmevel.PDF.Atoms.Name(image.ResourceName()), new Obmevel.PDF.Atoms.Reference(image));
                    }
                    enumerator = _templates.GetEnumerator();
                    enumerator.Reset();
                    while (enumerator.MoveNext())
                    {
                        System.Collections.DictionaryEntry entry = (System.Collections.DictionaryEntry)enumerator.Current;
                        Obmevel.PDF.Template template = (Obmevel.PDF.Template)entry.Key;
                        dictionaryXObject.Content.Add(new Obmevel.PDF.Atoms.Name(template.ResourceName()), new Obmevel.PDF.Atoms.Reference(template));
                    }
                    dictionaryResource.Content.Add(new PDF.Atoms.Name("XObject"), dictionaryXObject);
                }
                if (_egStates.Count > 0)
                {
                    Obmevel.PDF.Atoms.Dictionary dictionaryEGState = new PDF.Atoms.Dictionary();
                    dictionaryEGState.WrapBound = 16;
                    System.Collections.IEnumerator enumerator = _egStates.GetEnumerator();
                    enumerator.Reset();
                    while (enumerator.MoveNext())
                    {
                        System.Collections.DictionaryEntry entry = (System.Collections.DictionaryEntry)enumerator.Current;
                        Obmevel.PDF.ExtGState egState = (Obmevel.PDF.ExtGState)entry.Key;
                        dictionaryEGState.Content.Add(new Obmevel.PDF.Atoms.Name(egState.ResourceName()), new Obmevel.PDF.Atoms.Reference(egState));
                    }
                    dictionaryResource.Content.Add(new PDF.Atoms.Name("ExtGState"), dictionaryEGState);
                }
                // Patterns go under /Pattern, each referenced indirectly by its resource name.
                if (_patterns.Count > 0)
                {
                    Obmevel.PDF.Atoms.Dictionary dictionaryEGState = new PDF.Atoms.Dictionary();
                    dictionaryEGState.WrapBound = 16;
                    System.Collections.IEnumerator enumerator = _patterns.GetEnumerator();
                    enumerator.Reset();
                    while (enumerator.MoveNext())
                    {
                        Pattern pattern = (Pattern)((System.Collections.DictionaryEntry)enumerator.Current).Key;
                        dictionaryEGState.Content.Add(new Obmevel.PDF.Atoms.Name(pattern.ResourceName()), new Obmevel.PDF.Atoms.Reference(pattern));
                    }
                    dictionaryResource.Content.Add(new PDF.Atoms.Name("Pattern"), dictionaryEGState);
                }
                entryCollection.Add(new PDF.Atoms.Name("Resources"), dictionaryResource);
            }
            // The content stream adds its own entries, Length and any Filter, to this dictionary
            // and writes it together with the drawn content.
            this._stream.Write(writer, dictionary);
        }
    }
}
