/*
 * Holds the state used while reading RTF: a Unicode character counter, the current text
 * destination, a changed flag, and document, section, paragraph and character property objects.
 * Reset sets all of these to defaults, and the copy constructor builds a State from another one.
 */
using Obmevel.RTF.Properties;

namespace Obmevel.RTF
{
	public class State
	{
		
		private int _unicodeCounter;			// Unicode character counter 
		private int _destination;				// Current destination of text
		private DocumentProperties _dp;			// Document properties
		private SectionProperties _sp;			// Section properties
		private ParagraphProperties _pp;		// Paragraph properties
		private CharacterProperties _cp;		// Character properties
		private bool _changed;					// State changed

		public State()
		{
			this.Reset();
		}

		/// <summary>
		/// Integers and the flag are copied as values, while each property object is a new instance
		/// built from the source's, so the two States do not share those objects. A null source
		/// acts like the parameterless constructor.
		/// </summary>
		public State(State value)
		{
			if(value != null)
			{
				_unicodeCounter				= value.UnicodeCounter;
				_destination				= value.Destination;
				_dp							= new DocumentProperties(value.DocumentProperties);
				_sp							= new SectionProperties(value.SectionProperties);
				_pp							= new ParagraphProperties(value.ParagraphProperties);
				_cp							= new CharacterProperties(value.CharacterProperties);
				_changed					= value.Changed;
			}
			else
			{
				this.Reset();
			}
		}

		/// <summary>
		/// Swaps in fresh property objects rather than clearing the old ones, so references taken
		/// earlier from the getters stop tracking this State.
		/// </summary>
		public void Reset()
		{
			_unicodeCounter				= 0;
			_destination				= 0;
			_dp							= new DocumentProperties();
			_sp							= new SectionProperties();
			_pp							= new ParagraphProperties();
			_cp							= new CharacterProperties();
			_changed					= false;
		}

		public int UnicodeCounter
		{
			get { return _unicodeCounter; }
			set { _unicodeCounter = value; }
		}

		public int Destination
		{
			get { return _destination; }
			set { _destination = value; }
		}

		/// <summary>
		/// Getter only: callers change the object in place, and only Reset or a constructor
		/// replaces it.
		/// </summary>
		public DocumentProperties DocumentProperties
		{
			get { return _dp; }
		}

		public SectionProperties SectionProperties
		{
			get { return _sp; }
		}

		public ParagraphProperties ParagraphProperties
		{
			get { return _pp; }
		}

		public CharacterProperties CharacterProperties
		{
			get { return _cp; }
		}

		public bool Changed
		{
			get { return _changed; }
			set { _changed = value; }
		}

	}
}
