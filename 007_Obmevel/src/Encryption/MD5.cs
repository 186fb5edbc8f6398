using System.IO;

namespace Obmevel.Encryption
{
    /// <summary>
    /// MD5 digest (RFC 1321) of a byte array or of a stream from its position to its end.
    /// </summary>
    public class MD5
    {
        public byte[] ComputeHash(byte[] buffer)
        {
            using (System.Security.Cryptography.MD5 md5 = System.Security.Cryptography.MD5.Create())
                return md5.ComputeHash(buffer);
        }

        public byte[] ComputeHash(Stream stream)
        {
            using (System.Security.Cryptography.MD5 md5 = System.Security.Cryptography.MD5.Create())
                return md5.ComputeHash(stream);
        }
    }
}
