using System;
using Obmevel.Drawing.Imaging.Compressors;
using Obmevel.Drawing.Imaging.Converters;
using Obmevel.Encryption;
using Obmevel.PDF.Atoms;

namespace Obmevel.PDF
{
	/// <summary>
	/// Document information dictionary. Each string entry is written only when it is non-null and
	/// non-empty.
	/// </summary>
	public class Info : Object
	{
		// Attributes
		private string _author;
		private string _creator;
		private string _producer;
		private string _title;
		private string _subject;
		private string _keywords;
		private DateTime _created;
		private DateTime _modified;


		// Constructors
		public Info()
		{
			// Attributes initialization
			_author			= null;
			_creator		= null;
			_producer		= null;
			_title			= null;
			_subject		= null;
			_keywords		= null;
			_created		= DateTime.UtcNow;
			_modified		= DateTime.UtcNow;
		}


		// Properties
		/// <summary>
		/// Gets or sets a string value
		/// that contains the person name who created the document.
		/// </summary>
		public string Author
		{
			get { return _author; }
			set { _author = value; }
		}
		
		/// <summary>
		/// Gets or sets a string value
		/// that contains the software used to create the document.
		/// </summary>
		public string Creator
		{
			get { return _creator; }
			set { _creator = value; }
		}

		/// <summary>
		/// Gets or sets a string value
		/// that contains the software used to produce the document.
		/// </summary>
		public string Producer
		{
			get { return _producer; }
			set { _producer = value; }
		}

		/// <summary>
		/// Gets or sets a string value
		/// that identifies the title of the document.
		/// </summary>
		public string Title
		{
			get { return _title; }
			set { _title = value; }
		}

		/// <summary>
		/// Gets or sets a string value
		/// that identifies the subject of the document.
		/// </summary>
		public string Subject
		{
			get { return _subject; }
			set { _subject = value; }
		}

		/// <summary>
		/// Gets or sets a string value
		/// that contains a list of words
		/// relevant to the document.
		/// </summary>
		public string Keywords
		{
			get { return _keywords; }
			set { _keywords = value; }
		}

		/// <summary>
		/// Gets or sets a DateTime value
		/// that contains the date and time
		/// when the document was created.
		/// </summary>
		public DateTime Created
		{
			get { return _created; }
			set { _created = value; }
		}

		/// <summary>
		/// Gets or sets a DateTime value
		/// that contains the date and time
		/// when the document was modified.
		/// </summary>
		public DateTime Modified
		{
			get { return _modified; }
			set { _modified = value; }
		}
		
		
		// Members
		/// <summary>
		/// Adds a custom entry to the info dictionary.
		/// </summary>
		/// <param name="name">
		/// The name of the property.
		/// </param>
		/// <param name="value">
		/// the value of the property.
		/// </param>
		public void AddProperty(string name, string value)
		{
			// Custom entries are kept in the object's own dictionary and copied after the standard
			// entries at write time. A name equal to a standard entry is added again, not
			// replaced.
			_dictionary.Content.Add(new Name(name), new Atoms.String(value));
		}

		protected override void WriteBody(Writer writer)
		{
			// Initializing dictionary
			Dictionary dictionary = new Dictionary();
			dictionary.WrapBound = 1;
			Dictionary.EntryCollection entries = dictionary.Content;

			// Adding the values that are set
			if(_author != null && _author.Length > 0)
			{
				entries.Add(new Name("Author"), new Atoms.String(_author));
			}

			if(_creator != null && _creator.Length > 0)
			{
				entries.Add(new Name("Creator"), new Atoms.String(_creator));
			}

			if(_producer != null && _producer.Length > 0)
			{
				entries.Add(new Name("Producer"), new Atoms.String(_producer));
			}

			if(_title != null && _title.Length > 0)
			{
				entries.Add(new Name("Title"), new Atoms.String(_title));
			}

			if(_subject != null && _subject.Length > 0)
			{
				entries.Add(new Name("Subject"), new Atoms.String(_subject));
			}

			if(_keywords != null && _keywords.Length > 0)
			{
				entries.Add(new Name("Keywords"), new Atoms.String(_keywords));
			}

			entries.Add(new Name("CreationDate"), new Date(_created));

			// ModDate is written only when it is strictly later than CreationDate. Both default to
			// construction time, so by default only CreationDate appears.
			if(_modified.CompareTo(_created) > 0)
			{
				entries.Add(new Name("ModDate"), new Date(_modified));
			}

			// Adding all dictionary entries of the info dictionary
			for(int i = 0, l = _dictionary.Content.Size ; i < l ; i++)
			{
				// Each stored entry is wrapped in a new Entry for the output dictionary instead of
				// adding the stored instance.
				Dictionary.Entry e = new Dictionary.Entry(_dictionary.Content[i]);
				
				entries.Add(e);
			}

			dictionary.Write(writer);
		}
	}
}
