/*
 * Writes single bytes, byte blocks and big-endian integers to the wrapped stream. Each call goes
 * straight to the stream, so the stream's own position tracks everything written and nothing is
 * buffered here.
 */
namespace Obmevel.TTF {
	using System.IO;
	
	public class Writer {
		Stream _stream;
		
		public Writer(Stream stream) {
			_stream =stream;
		}
		
		public Stream Stream {
			get {
				return _stream;
			}
		}
		
		public void WriteByte(byte b) {
			_stream.WriteByte(b);
		}
		public void WriteBlock(byte[] buffer) {
			_stream.Write(buffer,0,buffer.Length);
		}
		/// <summary>
		/// Writes the first size bytes of the buffer, starting at index 0.
		/// </summary>
		public void WriteBlock(byte[] buffer,int size) {
			_stream.Write(buffer,0,size);
		}
		public void WriteBlock(byte[] buffer,int offset,int size) {
			_stream.Write(buffer,offset,size);
		}
		
		/// <summary>
		/// The high byte goes first, so 0x1234 is written as 0x12 then 0x34.
		/// </summary>
		public void WriteUShort(ushort value) {
			byte hi =(byte) (value >>8);
			byte lo =(byte) (value & 0xFF);
			_stream.WriteByte(hi);
			_stream.WriteByte(lo);
		}
		/// <summary>
		/// Casting to byte keeps only the low 8 bits of the shifted value, so -2 (0xFFFE) is
		/// written as 0xFF then 0xFE, the same bytes as its unsigned form.
		/// </summary>
		public void WriteShort(short value) {
			byte hi =(byte) (value >> 8);
			byte lo =(byte) (value & 0xFF);
			_stream.WriteByte(hi);
			_stream.WriteByte(lo);
		}
		
		/// <summary>
		/// Writes four bytes, most significant first: 0x01020304 becomes 01 02 03 04.
		/// </summary>
		public void WriteUInt(uint value) {
			byte b0 =(byte) (value >>24);
			byte b1 =(byte) (value >>16);
			byte b2 =(byte) (value >> 8);
			byte b3 =(byte) (value & 0xFF);
			_stream.WriteByte(b0);
			_stream.WriteByte(b1);
			_stream.WriteByte(b2);
			_stream.WriteByte(b3);
		}
		
		public void WriteInt(int value) {
			byte b0 =(byte) (value >> 24);
			byte b1 =(byte) (value >> 16);
			byte b2 =(byte) (value >>  8);
			byte b3 =(byte) (value & 0xFF);
			_stream.WriteByte(b0);
			_stream.WriteByte(b1);
			_stream.WriteByte(b2);
			_stream.WriteByte(b3);
		}
	}
}
