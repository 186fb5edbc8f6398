using System;
using System.IO;
using Obmevel.Encryption;
using Obmevel.PDF.Atoms;

namespace Obmevel.PDF
{
	/// <summary>
	/// XML metadata stream. The bytes in Content are written as given, and this writer applies no
	/// encryption to them.
	/// </summary>
	public class Metadata : Object
	{
		// Attributes
		private MemoryStream _content;

		public Metadata()
		{
			// Member initialization
			_content = new MemoryStream();
		}

		
		// Properties
		public MemoryStream Content
		{
			get
			{
				return _content;
			}
		}
		
		
		// Members
		protected override void WriteBody(Writer writer)
		{
			// *** OBJECT DICTIONARY
			// Initializing dictionary
			Dictionary dictionary = new Dictionary();
			dictionary.WrapBound = 1;
			Dictionary.EntryCollection entries = dictionary.Content;

			// Adding object dictionary entries
			entries.Add(new Name("Type"), new Name("Metadata"));
			entries.Add(new Name("Subtype"), new Name("XML"));
			// The +1 counts the carriage return written after the content.
			entries.Add(new Name("Length"), new Long(_content.Length + 1));

			// Writing dictionary contents to pdf file
			dictionary.Write(writer);

			// Writing the document stream
			writer.Write(Obmevel.Utils.Constants.NewLineByte);
			writer.Write("stream");
			writer.Write((byte) 13);
			writer.Write(Obmevel.Utils.Constants.NewLineByte);

			// Writing stream contents
			writer.WriteUnchecked(_content.ToArray());
			writer.Write((byte) 13);
			
			// Ending the stream
			writer.Write("endstream");
			
			// The content is released after writing. Afterwards Content returns null, and a second
			// write would throw.
			_content = null;
		}
	}
}
