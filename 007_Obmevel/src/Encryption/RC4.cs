/*
 * Encrypts or decrypts bytes with the RC4 stream cipher. The key first scrambles a 256-byte
 * permutation. Each input byte is then XORed with the next keystream byte, so running the output
 * through again with the same key restores the input.
 */
using System.IO;

namespace Obmevel.Encryption
{
	public class RC4
	{
		/// <summary>
		/// The permutation is kept on the instance, and each Encrypt call rebuilds it from the key.
		/// Two calls running at once on one instance would share it.
		/// </summary>
		private byte[] _box;
		public RC4()
		{
			this._box = new byte[256];
		}
		/// <summary>
		/// Each returned stream is left positioned at its end, so callers rewind it before reading.
		/// </summary>
		public MemoryStream Encrypt(byte[] buffer, byte[] key)
		{
			MemoryStream stream = new MemoryStream(buffer);
			MemoryStream stream2 = new MemoryStream();
			this.Encrypt(stream, stream2, key);
			return stream2;
		}
		public MemoryStream Encrypt(Stream stream, byte[] key)
		{
			MemoryStream stream2 = new MemoryStream();
			this.Encrypt(stream, stream2, key);
			return stream2;
		}
		public void Encrypt(Stream input, Stream output, byte[] key)
		{
			int keyLength = key.Length;
			for (int i = 0; i < 256; i++)
			{
				this._box[i] = (byte)i;
			}
			int index = 0;
			int swapIndex = 0;
			while (index < 256)
			{
				// An empty key makes the modulo throw before any output is written.
				swapIndex = (swapIndex + this._box[index] + key[index % keyLength]) & 0xff;
				byte temp = this._box[index];
				this._box[index] = this._box[swapIndex];
				this._box[swapIndex] = temp;
				index++;
			}
			index = 0;
			swapIndex = 0;
			while (true)
			{
				int value = input.ReadByte();
				if (value == -1)
				{
					break;
				}
				index = (index + 1) & 0xff;
				swapIndex = (swapIndex + this._box[index]) & 0xff;
				byte swapped = this._box[index];
				this._box[index] = this._box[swapIndex];
				this._box[swapIndex] = swapped;
				int keyByte = this._box[(this._box[index] + this._box[swapIndex]) & 0xff];
				output.WriteByte((byte)(value ^ keyByte));
			}
		}
	}
}
