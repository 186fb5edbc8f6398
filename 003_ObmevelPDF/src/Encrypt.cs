/*
 * Computes and writes the PDF Standard security handler dictionary, revision 3 with 128-bit keys.
 * CreateKeys pads both passwords and derives the owner entry from the owner password. It then
 * builds a master key from the user password, owner entry and permission flags, derives the user
 * entry from it, and stores all three on the Encryptor. WriteBody later writes the same permission
 * value plus the stored owner and user entries. CreateKeys must run on the writer's Encryptor
 * before WriteBody, and both methods read permissions from _document.
 */
using System;
using System.IO;
using System.Text;
using Obmevel.Encryption;
using Obmevel.PDF.Atoms;
using Math=System.Math;
using Array=System.Array;

namespace Obmevel.PDF
{
  public class Encrypt : Object
  {
    public Encrypt()
    {
      _owner = null;
      _user = null;
    }

    /// <summary>
    /// Gets or sets owner key.
    /// </summary>
    public string Owner
    {
      get { return _owner; }
      set { _owner = value; }
    }
    /// <summary>
    /// Gets or sets user key.
    /// </summary>
    public string User
    {
      get { return _user; }
      set { _user = value; }
    }

    /// <summary>
    /// Creates encryption keys.
    /// </summary>
    public void CreateKeys(Encryptor encryptor)
    {
      // A null encryptor leaves all keys untouched.
      if (encryptor != null)
      {
        System.Text.Encoding ascii = System.Text.Encoding.ASCII;
        byte[] userPasswordBytes = new byte[32];
        int passwordLength;
        if (_user != null)
        {
          passwordLength = _user.Length;
        }
        else
        {
          passwordLength = 0;
        }
        // Passwords are cut to 32 bytes or filled out to 32 with bytes from Padding; a null or
        // empty password becomes Padding itself.
        if (passwordLength > 0)
        {
          Array.Copy(ascii.GetBytes(_user), 0, userPasswordBytes, 0, Math.Min(passwordLength, 32));
          if (passwordLength < 32)
            Array.Copy(Padding, 0, userPasswordBytes, passwordLength, 32-passwordLength);
        }
        else
        {
          Array.Copy(Padding, 0, userPasswordBytes, 0, 32);
        }

        byte[] ownerPasswordBytes = new byte[32];
        if (_owner != null)
        {
          passwordLength = _owner.Length;
        }
        else
        {
          passwordLength = 0;
        }
        if (passwordLength > 0)
        {
          Array.Copy(ascii.GetBytes(_owner), 0, ownerPasswordBytes, 0, Math.Min(passwordLength, 32));
          if (passwordLength < 32)
            Array.Copy(Padding, 0, ownerPasswordBytes, passwordLength, 32-passwordLength);
        }
        else
        {
          Array.Copy(Padding, 0, ownerPasswordBytes, 0, 32);
        }

        MD5 md5 = encryptor.MD5;
        RC4 rc4 = encryptor.RC4;
        
        // The owner digest is MD5 of the padded owner password, hashed 50 more times.
        byte[] o = md5.ComputeHash(ownerPasswordBytes);
        for (int i=0; i<50; i++)
        {
          o = md5.ComputeHash(o);
        }
        // The padded user password is RC4-encrypted with that digest, then re-encrypted 19 more
        // times, each time with the digest XORed bytewise with the pass number (1 to 19).
        MemoryStream ostream = rc4.Encrypt(userPasswordBytes, o);
        for (int i=0; i<19; i++)
        {
          byte[] mask = new byte[16];
          for (int j=0; j<16; j++)
          {
            mask[j] = (byte)(o[j]^(i+1));
          }
          ostream.Position = 0;
          ostream = rc4.Encrypt(ostream, mask);
        }
        encryptor.OwnerKey = ostream.ToArray();

        // All bits from 0x40 upward start set, and each allowed permission adds its bits. For
        // example, every permission allowed gives 0xFFFFFFFC and none gives 0xFFFFFFC0.
        uint p = 0xFFFFFFC0;
        if (_document.Permissions.Print)
        {
          p |= 0x00000804; // пок. печати, низкокачественной 4+2048
        }
        if (_document.Permissions.Modify)
        {
          p |= 0x00000008; // пок. модификации
        }
        if (_document.Permissions.Copy)
        {
          p |= 0x00000010; // пок. копирования
        }
        if (_document.Permissions.Add)
        {
          p |= 0x00000020; // пок. добавления аннотаций
        }
        ostream = new MemoryStream();
        Writer authWriter = new Writer(ostream);
        authWriter.Write(userPasswordBytes);
        // OwnerKey must already be set here because it is part of the master key input.
        authWriter.Write(encryptor.OwnerKey);
        // The permission value is written low byte first.
        authWriter.Write((byte)(p));
        authWriter.Write((byte)(p >> 8));
        authWriter.Write((byte)(p >> 16));
        authWriter.Write((byte)(p >> 24));
        ostream.Position = 0;
        byte[] key = md5.ComputeHash(ostream);
        for (int i=0;i<50;i++)
        {
          key = md5.ComputeHash(key);
        }
        // MasterKey is the value Encryptor.UpdateKey later combines with each object and
        // generation number.
        encryptor.MasterKey = key;
        // The user entry starts from MD5 of Padding and is encrypted 20 times as above, this time
        // with masks derived from the master key.
        byte[] u = md5.ComputeHash(Padding);
        ostream = rc4.Encrypt(u, key);
        for (int i=0;i<19;i++)
        {
          byte[] mask = new byte[16];
          for (int j=0; j<16; j++)
          {
            mask[j] = (byte)(key[j]^(i+1));
          }
          ostream.Position = 0;
          ostream = rc4.Encrypt(ostream, mask);
        }
        // 16 random bytes follow the 16 encrypted bytes, giving a 32-byte UserKey.
        Random rnd = new Random();
        for (int i=0; i<16; i++)
        {
          ostream.WriteByte((byte)(rnd.Next(256)));
        }
        encryptor.UserKey = ostream.ToArray();
      }
    }

    /// <summary>
    /// Writes atom data to specified [Stream] object.
    /// </summary>
    protected override void WriteBody(Writer writer)
    {
      Dictionary dict = new Dictionary();
      dict.WrapBound = 1;
      Dictionary.EntryCollection ec = dict.Content;
      ec.Add(new Name("Filter"), new Name("Standard"));
      // Length, R and V describe the 128-bit revision-3 scheme that CreateKeys implements.
      ec.Add(new Name("Length"), new Integer(128));
      ec.Add(new Name("R"), new Integer(3));
      ec.Add(new Name("V"), new Integer(2));
      // Must agree with the value hashed in CreateKeys. There, Print also sets 0x800, but that bit
      // is already set in 0xFFFFFFC0, so both values are the same.
      uint p = 0xFFFFFFC0;
      if (_document.Permissions.Print)
      {
        p |= 0x00000004; // пок. печати
      }
      if (_document.Permissions.Modify)
      {
        p |= 0x00000008; // пок. модификации
      }
      if (_document.Permissions.Copy)
      {
        p |= 0x00000010; // пок. копирования
      }
      if (_document.Permissions.Add)
      {
        p |= 0x00000020; // пок. добавления аннотаций
      }
      // The cast keeps the bit pattern, so the value is written as a negative integer, for example
      // -4 when every permission is allowed.
      ec.Add(new Name("P"), new Integer((int)p));
      // O and U are written only when the writer has an Encryptor, whose keys CreateKeys must
      // already have filled.
      Encryptor encryptor = writer.Encryptor;
      if (encryptor != null)
      {
        ec.Add(new Name("O"), new Literal(encryptor.OwnerKey));
        ec.Add(new Name("U"), new Literal(encryptor.UserKey));
      }
      dict.Write(writer);
    }
    
    private static byte[] Padding = new byte[]{0x28, 0xBF, 0x4E, 0x5E, 0x4E, 0x75, 0x8A, 0x41, 0x64, 0x00, 0x4E, 0x56, 0xFF, 0xFA, 0x01, 0x08, 0x2E, 0x2E, 0x00, 0xB6, 0xD0, 0x68, 0x3E, 0x80, 0x2F, 0x0C, 0xA9, 0xFE, 0x64, 0x53, 0x69, 0x7A};

    private string _owner;
    private string _user;
  }
}
