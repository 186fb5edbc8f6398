/*
 * Defines a coloured tiling pattern whose single tile is one image. AddNotify fills in the image,
 * converter and compressor defaults and registers the image with the document. WriteBody then
 * writes the pattern dictionary, a resource dictionary naming that image, and a small content
 * stream that draws the image over the whole tile. AddNotify therefore has to run before
 * WriteBody, which reads the registered image.
 */
using System;
using System.Collections.Generic;

using Obmevel.Drawing.Imaging.Converters;
using Obmevel.Drawing.Imaging.Compressors;
using Obmevel.PDF.Operators;

namespace Obmevel.PDF
{
    public class TilingPattern : Pattern
    {
        private System.Drawing.Image _internalImage;
        private Obmevel.Drawing.Imaging.Converters.IConverter _converter;
        private Obmevel.Drawing.Imaging.Compressors.ICompressor _compressor;

        /// <summary>
        /// Document image object built from the source image in AddNotify; it is null until then.
        /// </summary>
        private Image _image;

        public TilingPattern(int index)
            : base(index)
        {
            this._internalImage = null;
            this._converter = null;
            this._compressor = null;
            this._image = null;
        }

        public System.Drawing.Image InternalImage
        {
            get { return _internalImage; }
            set { _internalImage = value; }
        }

        public Obmevel.Drawing.Imaging.Converters.IConverter Converter
        {
            get { return _converter; }
            set { _converter = value; }
        }

        public Obmevel.Drawing.Imaging.Compressors.ICompressor Compressor
        {
            get { return _compressor; }
            set { _compressor = value; }
        }

        /// <summary>
        /// Defaults are written back into the fields: a 1 by 1 bitmap, an RGB converter, and a
        /// Flate compressor over the document's compressor.
        /// </summary>
        public override void AddNotify()
        {
            if (_internalImage == null)
            {
                _internalImage = new System.Drawing.Bitmap(1, 1);
            }
            if (_converter == null)
            {
                _converter = new RGBConverter();
            }
            if (_compressor == null)
            {
                _compressor = new FlateCompressor(_document.Compressor);
            }

            // The document builds the image object from the source image, converter and
            // compressor; the pattern keeps it so it can name and reference it when written.
            _image = _document.GetImage(_internalImage, _converter, _compressor, true);
        }

        protected override void WriteBody(Writer writer)
        {
            Obmevel.PDF.Atoms.Dictionary dictionary = new PDF.Atoms.Dictionary();
            dictionary.WrapBound = 1;
            Obmevel.PDF.Atoms.Dictionary.EntryCollection entryCollection = dictionary.Content;

            entryCollection.Add(new PDF.Atoms.Name("Type"), new Obmevel.PDF.Atoms.Name("Pattern"));
            entryCollection.Add(new Obmevel.PDF.Atoms.Name("PatternType"), new Obmevel.PDF.Atoms.Integer(1));
            entryCollection.Add(new Obmevel.PDF.Atoms.Name("PaintType"), new Obmevel.PDF.Atoms.Integer(1));
            entryCollection.Add(new Obmevel.PDF.Atoms.Name("TilingType"), new Obmevel.PDF.Atoms.Integer(1));
            // The tile size equals the image size and the steps match it, so tiles sit edge to
            // edge; for example, a 16 by 16 image gives BBox [0 0 16 16] and XStep and YStep of
            // 16.
            entryCollection.Add(new Obmevel.PDF.Atoms.Name("BBox"), new Obmevel.PDF.Atoms.Rectangle(0, 0, this._internalImage.Width, this._internalImage.Height));
            entryCollection.Add(new Obmevel.PDF.Atoms.Name("XStep"), new Obmevel.PDF.Atoms.Real(this._internalImage.Width));
            entryCollection.Add(new Obmevel.PDF.Atoms.Name("YStep"), new Obmevel.PDF.Atoms.Real(this._internalImage.Height));

            // The pattern matrix comes from the inherited _matrix and is written as M11, M12, M21,
            // M22, Dx, Dy.
            Obmevel.PDF.Atoms.Array arrayMatrix = new PDF.Atoms.Array();
            arrayMatrix.Content.Add(new Obmevel.PDF.Atoms.Real(_matrix.M11));
            arrayMatrix.Content.Add(new Obmevel.PDF.Atoms.Real(_matrix.M12));
            arrayMatrix.Content.Add(new Obmevel.PDF.Atoms.Real(_matrix.M21));
            arrayMatrix.Content.Add(new Obmevel.PDF.Atoms.Real(_matrix.M22));
            arrayMatrix.Content.Add(new Obmevel.PDF.Atoms.Real(_matrix.Dx));
            arrayMatrix.Content.Add(new Obmevel.PDF.Atoms.Real(_matrix.Dy));
            entryCollection.Add(new PDF.Atoms.Name("Matrix"), arrayMatrix);

            Obmevel.PDF.Atoms.Dictionary dictionaryResource = new PDF.Atoms.Dictionary();
            dictionaryResource.WrapBound = 1;
            // The resources are fixed: ProcSet PDF and ImageC, plus one XObject entry for the
            // registered image.
            Obmevel.PDF.Atoms.Array procSetArray = new PDF.Atoms.Array();
            procSetArray.Content.Add(new Obmevel.PDF.Atoms.Name("PDF"));
            procSetArray.Content.Add(new Obmevel.PDF.Atoms.Name("ImageC"));
            dictionaryResource.Content.Add(new Obmevel.PDF.Atoms.Name("ProcSet"), procSetArray);
            Obmevel.PDF.Atoms.Dictionary dictionaryXObject = new PDF.Atoms.Dictionary();
            dictionaryXObject.Content.Add(new Obmevel.PDF.Atoms.Name(_image.ResourceName()), new Obmevel.PDF.Atoms.Reference(_image));
            dictionaryResource.Content.Add(new Obmevel.PDF.Atoms.Name("XObject"), dictionaryXObject);
            entryCollection.Add(new Obmevel.PDF.Atoms.Name("Resources"), dictionaryResource);

            // A new Stream is made on each call because Stream.Write empties its buffer; the
            // stream needs the document for its compression and encoding options.
            Stream stream = new PDF.Stream();
            stream.Document = _document;
            StateOperator stateOperator = new Obmevel.PDF.Operators.StateOperator();
            ImageOperator imageOperator = new Obmevel.PDF.Operators.ImageOperator();
            Semaphore semaphore = new Obmevel.PDF.Operators.Semaphore();
            semaphore.Stream = stream;
            // The operators write into the stream through the semaphore in this order: save state,
            // place the image at 0,0 sized to the tile, draw it, restore state, then select
            // nothing before the stream is written.
            semaphore.Select(stateOperator);
            stateOperator.Save();
            semaphore.Select(imageOperator);
            imageOperator.Position(0, 0);
            imageOperator.Size(_internalImage.Width, _internalImage.Height);
            imageOperator.OutImage(_image);
            semaphore.Select(stateOperator);
            stateOperator.Restore();
            semaphore.Select(null);
            stream.Write(writer, dictionary);
        }
    }
}
