using System;
using System.IO;
using System.Drawing;
using Obmevel.Encryption;
using Obmevel.PDF.Atoms;

namespace Obmevel.PDF
{
	/// <summary>
	/// Sampled (type 0) function holding 35 RGB samples over the domain 0..1, built from colour
	/// stops and their positions.
	/// </summary>
	public class LinearGradientFunction : Function
	{
		// Attributes
		private Color[] _colors;
		private float[] _positions;


		// Constructors
		public LinearGradientFunction()
		{
			// Attributes initialization
			_colors			= null;
			_positions		= null;
		}
		
		
		// Properies
		/// <summary>
		/// Gets or sets an array of System.Drawing.Color structures
		/// that contains the initial, final and intermediate colors
		/// of the gradient.
		/// </summary>
		public Color[]									Colors
		{
			get { return _colors; }
			set { _colors = value; }
		}

		/// <summary>
		/// Gets or sets a an array of float values
		/// that contains the ratios of each gradient color.
		/// </summary>
		public float[]									Positions
		{
			get { return _positions; }
			set { _positions = value; }
		}


		// Members
		private Color[] CreateGradient(int length)
		{
			// Checking for null values
			if(_positions == null || _positions.Length < 2)
			{
				// Fewer than two positions or colours falls back to black at 0 and white at 1. The
				// defaults are stored in the fields.
				_positions = new float[] {0f, 1f};
			}
			
			if(_colors == null || _colors.Length < 2)
			{
				_colors = new Color[] {Color.Black, Color.White};
			}

			// Initializing values to create function
			Color[] gradient = new Color[length];
			int start = 0;
			int stage = 0;

			// Only as many stops as both arrays cover are used. Extra colours or positions are
			// ignored.
			int l = _positions.Length;
			if(l > _colors.Length)
			{
				l = _colors.Length;
			}
			
			// Creating the color function gradient
			while(start < length)
			{
				// Check if it is the last color
				if(stage < l - 1)
				{
					// Take two colors from the gradient
					Color cs = _colors[stage];
					Color ce = _colors[stage + 1];

					// Calculate positions on the gradient lines. Position 1 is the last sample,
					// so a ramp ending there leaves that sample to the end colour below.
					int end = (int) (_positions[stage + 1] * (length - 1));
					int max = end - start;
					if(max == 0)
					{
						// Prevents a division by zero when two stops land on the same index.
						max = 1;
					}

					// Calculate colors for every step of the ramp
					float difr = (ce.R - cs.R) / (float) max;
					float difg = (ce.G - cs.G) / (float) max;
					float difb = (ce.B - cs.B) / (float) max;
					float r = cs.R;
					float g = cs.G;
					float b = cs.B;
					
					// Filling the ramp with the gradient of colors
					while(start < end)
					{
						gradient[start] = Color.FromArgb((int) r, (int) g, (int) b);
						r = r + difr;
						g = g + difg;
						b = b + difb;
						start++;
					}

					// Going to next gradient ramp
					stage++;
				}
				
				// Filling the ramp if there is only one color
				else
				{
					// After the last usable stop, the remaining samples repeat that stop's colour.
					Color c = _colors[stage];
					while(start < length)
					{
						gradient[start] = c;
						start++;
					}
				}
			}

			// Returning the created color gradient
			return gradient;
		}

		protected override void WriteBody(Writer writer)
		{
			// *** FUNCTION DICTIONARY
			// Initializing dictionary
			Dictionary dictionary = new Dictionary();
			dictionary.WrapBound = 1;
			Dictionary.EntryCollection entries = dictionary.Content;

			// Adding function dictionary entries
			entries.Add(new Name("FunctionType"), new Integer(0));
			entries.Add(new Name("BitsPerSample"), new Integer(8));

			Atoms.Array domain = new Atoms.Array();
			domain.Content.Add(new Integer(0));
			domain.Content.Add(new Integer(1));
			entries.Add(new Name("Domain"), domain);

			// Encode 0..34 maps the domain onto sample indices. Range gives three 0..1 outputs,
			// one for each RGB component.
			int size = 35;
			Color[] colors = CreateGradient(size);
			Atoms.Array s = new Atoms.Array();
			s.Content.Add(new Integer(size));
			entries.Add(new Name("Size"), s);
			
			Atoms.Array encode = new Atoms.Array();
			encode.Content.Add(new Integer(0));
			encode.Content.Add(new Integer(size - 1));
			entries.Add(new Name("Encode"), encode);
			Atoms.Array range = new Atoms.Array();
			range.Content.Add(new Integer(0));
			range.Content.Add(new Integer(1));
			range.Content.Add(new Integer(0));
			range.Content.Add(new Integer(1));
			range.Content.Add(new Integer(0));
			range.Content.Add(new Integer(1));
			entries.Add(new Name("Range"), range);

			MemoryStream stream = new MemoryStream();
			Color color;
			for(int i = 0 ; i < size ; i++)
			{
				color = colors[i];
				stream.WriteByte(color.R);
				stream.WriteByte(color.G);
				stream.WriteByte(color.B);
			}

			// The +1 counts the trailing carriage return written after the samples.
			entries.Add(new Name("Length"), new Long(stream.Length + 1));

			// Writing dictionary contents to pdf file
			dictionary.Write(writer);

			// Writing the document stream
			writer.Write(Obmevel.Utils.Constants.NewLineByte);
			writer.Write("stream");
			writer.Write((byte) 13);
			writer.Write(Obmevel.Utils.Constants.NewLineByte);

			// Writing stream contents
			Encryptor encryptor = writer.Encryptor;
			if(encryptor != null)
			{
				stream.WriteByte(13);

				RC4 rc4 = encryptor.RC4;
				stream.Position = 0;
				stream = rc4.Encrypt(stream, encryptor.Key);
				writer.WriteUnchecked(stream.ToArray());
			}
			else
			{
				writer.WriteUnchecked(stream.ToArray());
				writer.Write((byte) 13);
			}
			
			// Ending the stream
			writer.Write("endstream");
		}
	}
}
