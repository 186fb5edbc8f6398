/*
 * Holds a PDF content stream's bytes in memory and writes them out as a stream object: the
 * dictionary, the "stream" keyword, the data, then "endstream". Write merges this object's own
 * dictionary entries into a dictionary the caller supplies. Following the document options, it may
 * deflate the buffer and then ASCII85-encode it, records Length and Filter, and encrypts the data
 * when the writer carries an encryptor. WriteBody passes a fresh dictionary; other objects call
 * Write with a dictionary they have already filled.
 */
using System;
using System.Collections.Generic;
using System.Text;

namespace Obmevel.PDF
{
    public class Stream : Object
    {
        private System.IO.MemoryStream _content;

        public Stream()
        {
            this._content = new System.IO.MemoryStream();
        }

        public System.IO.MemoryStream Content
        {
            get { return _content;  }
        }

        protected override void WriteBody(Writer writer)
        {
            Obmevel.PDF.Atoms.Dictionary dictionary = new PDF.Atoms.Dictionary();
            dictionary.WrapBound = 1;
            this.Write(writer, dictionary);
        }

        /// <summary>
        /// Write can be used once per buffer. It replaces _content with filtered copies and sets it
        /// to null at the end, so Content returns null afterwards and a second call has no buffer
        /// to write. _document must be set before the call.
        /// </summary>
        public void Write(Writer writer, Obmevel.PDF.Atoms.Dictionary dictionary)
        {
            Obmevel.PDF.Atoms.Dictionary.EntryCollection entryCollection = dictionary.Content;
            for (int i = 0, n = _dictionary.Content.Size; i < n; i++)
            {
                Obmevel.PDF.Atoms.Dictionary.Entry newEntry = new PDF.Atoms.Dictionary.Entry(_dictionary.Content[i]);
                entryCollection.Add(newEntry);
            }
            bool compress = false;
            bool encode = false;
            // Buffers under 50 bytes are never deflated; for example, a 30-byte stream is written
            // unfiltered even when Compress is on.
            if (_document.Options.Compress && _content.Length >= 50)
            {
                _content.Position = 0;
                _content = _document.Compressor.Deflate(_content);
                compress = true;
            }
            if (_document.Options.Encode)
            {
                _content.WriteByte(0x0D);
                _content.Position = 0;
                _content = _document.Encoder.Encode(_content);
                encode = true;
            }
            // The +1 counts the 0x0D byte that goes with the data. In plain output it is written
            // after the data; with an encryptor it is added to the buffer before encryption.
            entryCollection.Add(new Obmevel.PDF.Atoms.Name("Length"), new Obmevel.PDF.Atoms.Long(_content.Length + 1));
            if (compress || encode)
            {
                Obmevel.PDF.Atoms.Array filterArray = new PDF.Atoms.Array();
                filterArray.Shrink = true;
                // ASCII85Decode is listed first because encoding was applied after deflating, and
                // readers undo filters in the listed order.
                if (encode)
                {
                    filterArray.Content.Add(new Obmevel.PDF.Atoms.Name("ASCII85Decode"));
                }
                if (compress)
                {
                    filterArray.Content.Add(new Obmevel.PDF.Atoms.Name("FlateDecode"));
                }
                entryCollection.Add(new Obmevel.PDF.Atoms.Name("Filter"), filterArray);
            }
            dictionary.Write(writer);
            writer.Write(Obmevel.Utils.Constants.NewLineByte);
            writer.Write("stream");
            writer.Write((byte)0x0D);
            writer.Write(Obmevel.Utils.Constants.NewLineByte);
            Encryptor encryptor = writer.Encryptor;
            if (encryptor != null)
            {
                _content.WriteByte(0x0D);
                Obmevel.Encryption.RC4 rc4 = encryptor.RC4;
                _content.Position = 0;
                _content = rc4.Encrypt(_content, encryptor.Key);
                writer.WriteUnchecked(_content.ToArray());
            }
            else
            {
                writer.WriteUnchecked(_content.ToArray());
                writer.Write((byte)0x0D);
            }
            writer.Write("endstream");
            this._content = null;
        }
    }
}
