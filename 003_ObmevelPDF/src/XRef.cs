/*
 * Holds one cross-reference entry and formats it as a fixed-width line: a ten-digit zero-padded
 * offset, a five-digit generation number, then a marker.
 */
namespace Obmevel.PDF
{
	// PDF > XRef Table
	public class XRef
	{
		private int _offset;
		private int _generationId;
		
		public XRef()
			: this(0,0)
		{}
		
		public XRef(int offset)
			:this(offset,0)
		{}
		
		public XRef(int offset, int generationId)
		{
			_offset       = offset;
			_generationId = generationId;
		}

		public int Offset
		{
			get {return _offset;}
			set {_offset=value;}
		}

		public int GenerationId
		{
			get {return _generationId;}
			set {_generationId=value;}
		}
		
		public string ResourceName()
		{
			string offsetText = _offset.ToString();
			string genText    = _generationId.ToString();
			string sequence   = new string('0',10-offsetText.Length)+offsetText+" "+new string('0',5-genText.Length)+genText;
			// Generation 65535 marks the entry free with "f", and any other value marks it "n".
			// For example, offset 1234 with generation 0 gives "0000001234 00000 n ".
			if (_generationId==65535)
			{sequence+=" f ";}
			else
			{sequence+=" n ";}

			return sequence;
		}
	}
}
