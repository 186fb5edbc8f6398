using System;

namespace Obmevel.PDF
{
  /// <summary>
  /// Font collection class.
  /// Contains a set of fonts.
  /// </summary>
  public class FontCollection
  {
    /// <summary>
    /// Starts with room for 10 fonts.
    /// </summary>
    public FontCollection() : this(10)
    {
    }
    public FontCollection(int capacity)
    {
      _capacity = capacity;
      _growCapacity = 0;
      _buffer = new Font[capacity];
      _size = 0;
    }
    
    public Font[] Buffer
    {
      get { return _buffer; }
    }
    /// <summary>
    /// Gets number of items in collection.
    /// </summary>
    public int Size
    {
      get { return _size; }
    }
    public int GrowCapacity
    {
      get { return _growCapacity; }
      set { _growCapacity = value; }
    }
    /// <summary>
    /// Gets or sets an item on the specified index.
    /// </summary>
    public Font this[int index]
    {
      get { return _buffer[index]; }
      set { _buffer[index] = value; }
    }

    private void Grow()
    {
      // A GrowCapacity of 0 doubles the capacity. Otherwise the capacity grows by that fixed step.
      if (_growCapacity == 0)
      {
        _capacity = _capacity > 0 ? _capacity * 2 : 1;
      }
      else
      {
        _capacity += _growCapacity;
      }
      Font[] newBuffer = new Font[_capacity];
      for (int i=0; i<_size; i++)
      {
        newBuffer[i] = _buffer[i];
      }
      _buffer = newBuffer;
    }
    
    /// <summary>
    /// Moves the items from index onward up by shift places and raises _size. The caller must make
    /// sure capacity is at least _size + shift first.
    /// </summary>
    private void ShiftRight(int index, int shift)
    {
      int position = 0;
      while (_size-position > index)
      {
        position++;

        _buffer[_size + shift - position] = _buffer[_size - position];
        _buffer[_size - position] = null;
      }
      _size += shift;
    }
    
    /// <summary>
    /// Moves the items from index onward down by shift places, overwriting the removed range.
    /// Copies that would fall outside 0.._size-1 are skipped, and _size is clamped at 0.
    /// </summary>
    private void ShiftLeft(int index, int shift)
    {
      int dest = index - shift;
      int src = index;
      int length = _size - dest;
      int size = 0;
      for (int i=0; i < length; i++)
      {
        if ((dest >= 0) && (dest < _size) && (src >= 0) && (src < _size))
        {
           _buffer[dest] = _buffer[src];
           size++;
        }
        dest++;
        src++;
      }
      // For example, with _size 5, Remove(1) calls ShiftLeft(2,1). Three items move down and _size
      // becomes 2-1+3=4.
      _size = index - shift + size;
      if (_size < 0)
      {
        _size = 0;
      }
    }
    
    /// <summary>
    /// Adds an item to the end of a list.
    /// </summary>
    public int Add(Font value)
    {
      if (_size >= _capacity)
      {
        Grow();
      }
      
      _buffer[_size] = value;
      _size++;

      // Returns the index of the new item.
      return _size - 1;
    }
    /// <summary>
    /// Adds an array of items to the end of a list, starting at position start.
    /// </summary>
    public void Add(Font[] buffer)
    {
      Add(buffer, 0, buffer.Length);
    }
    /// <summary>
    /// Adds an array of items to the end of a list, starting at position start.
    /// </summary>
    public void Add(Font[] buffer, int size)
    {
      Add(buffer, 0, size);
    }
    /// <summary>
    /// Adds an array of items to the end of a list, starting at position start.
    /// </summary>
    public void Add(Font[] buffer, int offset, int size)
    {
      int srcIndex = offset;
      int srcEnd = buffer.Length;
      // Copies at most size items, and never past the end of buffer.
      if (srcEnd > offset + size)
      {
        srcEnd = offset + size;
      }
      while (_size + srcEnd - srcIndex > _capacity)
      {
        Grow();
      }
      
      while (srcIndex < srcEnd)
      {
        _buffer[_size] = buffer[srcIndex];
        _size++;
        srcIndex++;
      }
    }
    
    /// <summary>
    /// Inserts a new item before the item at somewhere in the list.
    /// </summary>
    public void Insert(Font value, int index)
    {
      // An index at or past the end appends instead.
      if (index >= _size)
      {
        Add(value);
      }
      else
      {
        if (_size >= _capacity)
        {
          Grow();
        }
        
        ShiftRight(index, 1);
        _buffer[index] = value;
      }
    }
    /// <summary>
    /// Inserts an array of items into a list, beginning at somewhere.
    /// </summary>
    public void Insert(Font[] buffer, int index)
    {
      Insert(buffer, 0, buffer.Length, index);
    }
    /// <summary>
    /// Inserts an array of items into a list, beginning at somewhere.
    /// </summary>
    public void Insert(Font[] buffer, int size, int index)
    {
      Insert(buffer, 0, size, index);
    }
    /// <summary>
    /// Inserts an array of items into a list, beginning at somewhere.
    /// </summary>
    public void Insert(Font[] buffer, int offset, int size, int index)
    {
      if (index >= _size)
      {
        Add(buffer, offset, size);
      }
      else
      {
        int srcIndex = offset;
        int srcEnd = buffer.Length;
        if (srcEnd > offset + size)
        {
          srcEnd = offset + size;
        }
        while (_size + srcEnd - srcIndex > _capacity)
        {
          Grow();
        }
        ShiftRight(index, srcEnd - srcIndex);
        
        while (srcIndex < srcEnd)
        {
          _buffer[index] = buffer[srcIndex];
          index++;
          srcIndex++;
        }
      }
    }

    /// <summary>
    /// Removes one or more items from a list.
    /// </summary>
    public void Remove(int index)
    {
      ShiftLeft(index + 1, 1);
    }
    /// <summary>
    /// Removes one or more items from a list.
    /// </summary>
    public void Remove(int index, int count)
    {
      ShiftLeft(index + count, count);
    }
    
    /// <summary>
    /// Removes all items from a list.
    /// </summary>
    public void Clear()
    {
      for (int i=0; i<_size; i++)
      {
        _buffer[i] = null;
      }
      _size = 0;
    }

    private Font[] _buffer;
    private int _size;
    private int _capacity;
    private int _growCapacity;
  }
}
