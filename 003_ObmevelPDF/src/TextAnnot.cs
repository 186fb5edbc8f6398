/*
 * Describes a text (note) annotation and writes it as an annotation dictionary. All properties are
 * plain setters except Popup, which also points the popup back at this annotation. WriteBody emits
 * the optional entries only when they were given a value.
 */
using System;
using System.Collections.Generic;
using System.Drawing;

namespace Obmevel.PDF
{
    public class TextAnnot : Annot
    {
        /// <summary>
        /// Color.Transparent is the "no colour" default; while it is set, no /C entry is written.
        /// </summary>
        private Color _color;
        private RectangleF _rect;
        private string _title;
        private string _text;

        /// <summary>
        /// Written as the /M value exactly as supplied; no formatting happens here.
        /// </summary>
        private Obmevel.PDF.Atoms.Date _date;

        private PopupAnnot _popup;

        public TextAnnot()
            : base()
        {
            this._color = Color.Transparent;
            this._rect = new RectangleF(0, 0, 0, 0);
            this._title = null;
            this._text = null;
            this._date = null;
            this._popup = null;
        }

        public Color Color
        {
            get { return _color;  }
            set { this._color = value;  }
        }

        public RectangleF Rect
        {
            get { return _rect; }
            set { this._rect = value;  }
        }

        public string Title
        {
            get { return _title; }
            set { this._title = value; }
        }

        public string Text
        {
            get { return _text; }
            set { this._text = value; }
        }

        public Obmevel.PDF.Atoms.Date Date
        {
            get { return _date; }
            set { this._date = value; }
        }

        public PopupAnnot Popup
        {
            get { return this._popup; }
            // Setting a popup makes this annotation its Parent. Assigning null just drops the link
            // and leaves the old popup's Parent untouched.
            set
            {
                this._popup = value;
                if (this._popup != null)
                {
                    this._popup.Parent = this;
                }
            }
        }

        protected override void WriteBody(Writer writer)
        {
            Obmevel.PDF.Atoms.Dictionary dictionaryAnnot = new Obmevel.PDF.Atoms.Dictionary();
            dictionaryAnnot.WrapBound = 1;
            Obmevel.PDF.Atoms.Dictionary.EntryCollection entryCollection = dictionaryAnnot.Content;

            entryCollection.Add(new Obmevel.PDF.Atoms.Name("Type"), new Obmevel.PDF.Atoms.Name("Annot"));
            entryCollection.Add(new Obmevel.PDF.Atoms.Name("Subtype"), new Obmevel.PDF.Atoms.Name("Text"));
            entryCollection.Add(new Obmevel.PDF.Atoms.Name("F"), new Obmevel.PDF.Atoms.Integer(28));

            // Only red, green and blue are written, each scaled to 0..1, so alpha is lost; for
            // example, R 255, G 128, B 0 gives [1 0.502 0].
            if (_color != Color.Transparent)
            {
                Obmevel.PDF.Atoms.Array array = new Obmevel.PDF.Atoms.Array();
                float red = this._color.R / 255.0f;
                float green = this._color.G / 255.0f;
                float blue = this._color.B / 255.0f;
                array.Content.Add(new Obmevel.PDF.Atoms.Real(red));
                array.Content.Add(new Obmevel.PDF.Atoms.Real(green));
                array.Content.Add(new Obmevel.PDF.Atoms.Real(blue));
                entryCollection.Add(new Obmevel.PDF.Atoms.Name("C"), array);
            }

            // Rect is always written, even at its default of all zeros.
            entryCollection.Add(new Obmevel.PDF.Atoms.Name("Rect"), new Obmevel.PDF.Atoms.Rectangle(this._rect));

            // A null title and an empty title are treated alike and omit /T; the same rule applies
            // to /Contents below.
            if (this._title != null && this._title.Length > 0)
            {
                entryCollection.Add(new Obmevel.PDF.Atoms.Name("T"), new Obmevel.PDF.Atoms.String(this._title));
            }

            if (this._text != null && this._text.Length > 0)
            {
                entryCollection.Add(new Obmevel.PDF.Atoms.Name("Contents"), new Obmevel.PDF.Atoms.String(this._text));
            }

            if (this._date != null)
            {
                entryCollection.Add(new Obmevel.PDF.Atoms.Name("M"), this._date);
            }

            // The popup goes in as a reference to its own object rather than inline.
            if (this._popup != null)
            {
                entryCollection.Add(new Obmevel.PDF.Atoms.Name("Popup"), new Obmevel.PDF.Atoms.Reference(this._popup));
            }

            dictionaryAnnot.Write(writer);
        }
    }
}
