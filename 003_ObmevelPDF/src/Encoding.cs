/*
 * Builds a font encoding that gives each new character the next free code, first 65–90 and then
 * 97–122, so one encoding holds at most 52 characters. Add stores the character's glyph name in
 * the ordered Content array and maps the character to its Item in a private hash, which CharCode
 * and Contains look up. WriteBody writes the result as a Differences array over a WinAnsiEncoding
 * base. The code restart it writes before the 27th name must stay in step with the jump Add makes
 * after code 90.
 */
using Obmevel.PDF.Atoms;

namespace Obmevel.PDF
{
  /// <summary>
  /// Font encoding class.
  /// Represents [PDF/Encoding] data object.
  /// </summary>
  public class Encoding : Object
  {
    public Encoding()
    {
      _content = new Item[52];
      _size = 0;
      _hash = new Hash();
      // Codes start at 65, and _lastIndex starts one below that so the first Add returns 65.
      _firstIndex = 65;
      _lastIndex = _firstIndex-1;
    }

    public int FirstIndex
    {
      get { return _firstIndex; }
    }
    public int LastIndex
    {
      get { return _lastIndex; }
    }
    public Item[] Content
    {
      get { return _content; }
    }

    /// <summary>
    /// Gets number of items in collection.
    /// </summary>
    public int Count
    {
      get { return _size; }
    }
    
    /// <summary>
    /// Gets character code by specified character.
    /// </summary>
    public int CharCode(char ch)
    {
      Item item = _hash.Value(ch);
      if (item != null)
      {
        return item.Code;
      }
      else
      {
        // -1 means the character is not in this encoding yet; Font.CharCode uses this to decide
        // whether to add it.
        return -1;
      }
    }

    /// <summary>
    /// Callers must check Full first, because a 53rd Add would write past the 52-slot Content
    /// array. Adding a character that is already present appends a second Item and points the hash
    /// at the new one.
    /// </summary>
    public int Add(char ch, string name)
    {
      _lastIndex++;
      // After 26 codes (65–90) the counter reaches 91 and jumps to 97. For example, the 26th Add
      // returns 90, the 27th returns 97, and the 52nd returns 122.
      if (_lastIndex == 91)
      {
        _lastIndex += 6;
      }
      
      Item item = new Item(_lastIndex, name);
      _content[_size] = item;
      _size++;
      _hash.Add(ch, item);
      return _lastIndex;
    }
    public bool Contains(char ch)
    {
      return _hash.Contains(ch);
    }
    public bool Full
    { get
      {
        // 52 is both the Content capacity and the number of codes in the two 26-code ranges.
        if (_size >= 52)
        {
          return true;
        }
        else
        {
          return false;
        }
      }
    }

    /// <summary>
    /// Writes [PDF/Encoding] object to specified [Stream] object.
    /// </summary>
    protected override void WriteBody(Writer writer)
    {
      Dictionary dict = new Dictionary();
      dict.WrapBound = 1;
      Dictionary.EntryCollection ec = dict.Content;
      ec.Add(new Name("Type"), new Name("Encoding"));
      ec.Add(new Name("BaseEncoding"), new Name("WinAnsiEncoding"));
      
      if (_size > 0)
      {
        Array array = new Array();
        array.WrapBound = 16;
        // A Differences array begins with the code for the names that follow, so the first name
        // gets 65.
        array.Content.Add(new Integer(_firstIndex));
        for (int i=0; i<_size; i++)
        {
          // Before the 27th name, 97 restarts the numbering so that name maps to 97, matching the
          // jump in Add.
          if (i == 26)
          {
            array.Content.Add(new Integer(97));
          }
          
          Item item = _content[i];
          if (item != null)
          {
            array.Content.Add(new Name(item.Name));
          }
        }
        ec.Add(new Name("Differences"), array);
      }
      dict.Write(writer);
    }

    /// <summary>
    /// Encoding item class.
    /// Represents symbol code to name association.
    /// </summary>
    public class Item
    {
      public Item() : this(0, "")
      {
      }
      public Item(int code, string name)
      {
        _code = code;
        _name = name;
      }

      public int Code
      {
        get { return _code; }
        set { _code = value; }
      }
      public string Name
      {
        get { return _name; }
        set { _name = value; }
      }

      private int _code;
      private string _name;
    }

    /// <summary>
    /// Hash collection class.
    /// Internal service class uses for char code to item associations.
    /// </summary>
    private class Hash
    {
      /// <summary>
      /// Chain node for the hash; a bucket's head node with Key -1 is an empty placeholder that
      /// stays in the bucket.
      /// </summary>
      public class DataItem
      {
        public DataItem() : this(-1, null)
        {
        }
        public DataItem(int key, Item value)
        {
          _key = key;
          _value = value;
          _next = null;
        }

        public int Key
        {
          get { return _key; }
          set { _key = value; }
        }
        public Item Value
        {
          get { return _value; }
          set { _value = value; }
        }
        public DataItem Next
        {
          get { return _next; }
          set { _next = value; }
        }

        private int _key;
        private Item _value;
        private DataItem _next;
      }

      public Hash()
      {
        _buffer = new DataItem[64];
        _size = 0;
      }
      
      public Item Value(int key)
      {
        // There are 64 buckets, and the low six bits of the char pick one; for example, 'A' (65)
        // and 129 share bucket 1.
        int index = key & 63;
        DataItem item = _buffer[index];
        if (item == null)
        {
          return null;
        }
        
        // A head with a negative key holds no entry, so the lookup ends here; char keys are never
        // negative.
        if (item.Key >= 0)
        {
          for (; item != null; item = item.Next)
          {
            if (key == item.Key)
            {
              return item.Value;
            }
          }
        }
        return null;
      }
      public void Add(int key, Item value)
      {
        int index = key & 63;
        DataItem item = _buffer[index];
        if (item == null)
        {
          item = new DataItem();
          _buffer[index] = item;
        }
        
        DataItem preItem = null;
        // Walks the chain. An existing key has its value replaced; otherwise a node is appended
        // after the last one, which preItem holds when the loop ends.
        if (item.Key >= 0)
        {
          bool find = false;
          while (!find && item != null)
          {
            if (key == item.Key)
            {
              find = true;
            }
            else
            {
              preItem = item;
              item = item.Next;
            }
          }
          
          if (find)
          {
            item.Value = value;
          }
          else
          {
            DataItem nextItem = new DataItem(key, value);
            preItem.Next = nextItem;
            _size++;
          }
        }
        else
        {
          // Reuses the empty head node created above instead of adding to the chain.
          item.Key = key;
          item.Value = value;
        }
      }

      public bool Contains(int key)
      { int index = key & 63;
        DataItem item = _buffer[index];
        if (item == null)
        {
          return false;
        }
        
        if (item.Key >= 0)
        {
          for (; item != null; item = item.Next)
          {
            if (key == item.Key)
            {
              return true;
            }
          }
        }
        return false;
      }

      private DataItem[] _buffer;
      private int _size;
    }

    private Item[] _content;
    private int _size;
    private Hash _hash;
    private int _firstIndex;
    private int _lastIndex;
  }
}
