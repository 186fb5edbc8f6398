/*
 * Holds the MD5 and RC4 instances plus the owner, user and master keys that Encrypt.CreateKeys
 * fills. It also derives a separate key for each object from the master key.
 */
using System.IO;
using Obmevel.Encryption;

namespace Obmevel.PDF
{
  /// <summary>
  /// Encryptor class.
  /// Use for [PDF] object encrypting.
  /// </summary>
  public class Encryptor
  {
    public Encryptor()
    {
      _md5 = new MD5();
      _rc4 = new RC4();
      _ownerKey = null;
      _userKey = null;
      _masterKey = null;
      _key = null;
    }
    
    public MD5 MD5
    {
      get { return _md5; }
    }
    public RC4 RC4
    {
      get { return _rc4; }
    }
    public byte[] OwnerKey
    {
      get { return _ownerKey; }
      set { _ownerKey = value; }
    }
    public byte[] UserKey
    {
      get { return _userKey; }
      set { _userKey = value; }
    }
    public byte[] MasterKey
    {
      get { return _masterKey; }
      set { _masterKey = value; }
    }
    public byte[] Key
    {
      get { return _key; }
    }
    
    /// <summary>
    /// MasterKey must be set first. The object key is MD5 of the master key followed by the low
    /// three bytes of id and the low two of generationId, each low byte first; for example, id
    /// 0x012345 adds the bytes 45 23 01.
    /// </summary>
    public void UpdateKey(int id, int generationId)
    {
      MemoryStream stream = new MemoryStream();
      Writer writer = new Writer(stream);
      writer.Write(_masterKey);
      writer.Write((byte)id);
      writer.Write((byte)(id >> 8));
      writer.Write((byte)(id >> 16));
      writer.Write((byte)generationId);
      writer.Write((byte)(generationId >> 8));
      stream.Position = 0;
      _key = _md5.ComputeHash(stream);
    }

    private MD5 _md5;
    private RC4 _rc4;
    private byte[] _ownerKey;
    private byte[] _userKey;
    private byte[] _masterKey;
    private byte[] _key;
  }
}
