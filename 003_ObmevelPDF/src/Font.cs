/*
 * Wraps a parsed TrueType font and spreads requested characters over one or more PDF font
 * references, each with its own encoding, widths and optional Unicode map. CharCode returns the
 * code to write for a character and sets _referenceIndex, which ResourceName() uses to name the
 * reference holding that code. CharCode must therefore be called before ResourceName for the same
 * character. Embed writes the font program, subset when the document options ask, into a stream
 * that the shared FontDescriptor points to. A font whose data fails to parse is flagged Corrupted
 * and gets no descriptor.
 */
using System;
using Obmevel.PDF.Atoms;

namespace Obmevel.PDF
{
  /// <summary>
  /// Font class.
  /// Represents [PDF/Font] document object.
  /// Use for embedding True Type fonts into PDF.
  /// </summary>
  public class Font : Object
  {
    /// <summary>
    /// On a corrupted font the descriptor stays null and the metrics stay zero, so callers should
    /// check Corrupted before relying on them.
    /// </summary>
    public Font(int index, System.IO.Stream stream)
    {
      _fontDescriptor = null;
      _name = null;
      _internalName = null;
      _size = 0;
      _ascent = 0;
      _descent = 0;
      _height = 0;
      _style = System.Drawing.FontStyle.Regular;
      _internalStyle = System.Drawing.FontStyle.Regular;
      _index = index;
      _embeded = false;
      _references = new FontReferenceCollection();
      _referenceIndex = -1;
      _symbolic = false;
      _corrupted = false;
      
      _ttFont = new Obmevel.TTF.Font(stream);
      if (_ttFont.Corrupted)
      {
        _corrupted = true;
      }
      else
      {
        _fontDescriptor = new FontDescriptor();
        if (_ttFont.Name != null)
        {
          _internalName = _ttFont.Name;
        }
        else
        {
          // Fallback name when the font carries none; for example, index 3 gives "PDF_3".
          _internalName = "PDF_" + _index.ToString();
        }
        _fontDescriptor.FontName = _internalName;
        _fontDescriptor.FontAscent = _ttFont.Descriptor.FontAscent; 
        _fontDescriptor.FontDescent = _ttFont.Descriptor.FontDescent;
        _fontDescriptor.FontCapHeight = _ttFont.Descriptor.FontCapHeight;
        _fontDescriptor.FontStemVertical = _ttFont.Descriptor.FontStemVertical;
        _fontDescriptor.FontBBox = _ttFont.Descriptor.FontBBox;
        _fontDescriptor.FontItalicAngle = _ttFont.Descriptor.FontItalicAngle;
        _fontDescriptor.FontFlags = _ttFont.Descriptor.FontFlags; 
        _ascent = _ttFont.Ascent;
        _descent = _ttFont.Descent;
        _height = _ttFont.Height;
        _symbolic = _ttFont.Symbolic;
        _internalStyle = _ttFont.Style;
      }
    }

    public int Index
    {
      get { return _index; }
      set { _index = value; }
    }
    public string Name
    {
      get { return _name; }
      set { _name = value; }
    }
    public string InternalName
    {
      get { return _internalName; }
      set { _internalName = value; }
    }
    public float Size
    {
      get { return _size; }
      set { _size = value; }
    }
    public float Ascent
    {
      get { return _ascent; }
      set { _ascent = value; }
    }
    public float Descent
    {
      get { return _descent; }
      set { _descent = value; }
    }
    public float Height
    {
      get { return _height; }
      set { _height = value; }
    }
    public System.Drawing.FontStyle Style
    {
      get { return _style; }
      set { _style = value; }
    }
    public System.Drawing.FontStyle InternalStyle
    {
      get { return _internalStyle; }
      set { _internalStyle = value; }
    }
    public FontReferenceCollection References
    {
      get { return _references; }
    }
    public int ReferenceIndex
    {
      get { return _referenceIndex; }
      set { _referenceIndex = value; }
    }
    public bool Embeded
    {
      get { return _embeded; }
      set { _embeded = value; }
    }
    
    /// <summary>
    /// Does nothing for a corrupted font. Subsetting runs before the copy, so both the written
    /// bytes and the Length1 value come from the subset stream.
    /// </summary>
    public void Embed()
    {
      if (!_corrupted)
      {
        if (_document.Options.SubsetFonts)
        {
          _ttFont.Subset();
        }
        
        Stream stream = new Stream();
        Writer writer = new Writer(stream.Content);
        System.IO.Stream ttStream = _ttFont.Stream;
        ttStream.Position = 0;
        // A MemoryStream is copied through its byte array; any other stream is written from the
        // position it was rewound to just above.
        if (ttStream is System.IO.MemoryStream)
        {
          writer.WriteUnchecked(((System.IO.MemoryStream)ttStream).ToArray());
        }
        else
        {
          writer.WriteUnchecked(ttStream);
        }

        // Length1 is written as a separate indirect object holding the byte length of the font
        // program.
        Object obj = new Object();
        obj.Value = new Integer((int)_ttFont.Stream.Length);
        _document.Add(obj);
        
        Dictionary dict = stream.Dictionary;
        dict.Content.Add(new Name("Length1"), new Reference(obj));
        
        _fontDescriptor.FontFile2 = stream;
        _document.Add(stream);
      }
    }

    /// <summary>
    /// Gets True Type font char tables symbolic flag.
    /// </summary>
    public bool Symbolic
    {
      get { return _symbolic; }
    }
    
    /// <summary>
    /// Checks True Type font corrupted flag.
    /// If was something wrong while reading font internals it returns true value.
    /// </summary>
    public bool Corrupted
    {
      get { return _corrupted; }
    }

    /// <summary>
    /// Gets width of the char in the font char tables.
    /// </summary>
    public int GlyphWidth(char ch)
    {
      return _ttFont.GlyphWidth(ch);
    }
    
    /// <summary>
    /// Gets glyph index in the font char tables for specified char.
    /// </summary>
    public int GlyphId(char ch)
    {
      return _ttFont.GlyphId(ch);
    }
    
    /// <summary>
    /// Gets char code for specified char (or find or create if isn't).
    /// </summary>
    public int CharCode(char ch)
    {
      // Every request records the glyph id in ActiveGlyphs, even when the character is already
      // encoded.
      int glyphId = _ttFont.GlyphId(ch);
      _ttFont.ActiveGlyphs.Add(glyphId, glyphId);
      FontReference fontReference = null;
      Encoding encoding = null;
      Widths widths = null;
      UnicodeMap unicode = null;
      int charCode = 0;
      string aglName = "";
      int width = 0;
      int c = _references.Size;
      
      // Symbolic fonts use character values as codes directly. The first call creates a single
      // reference whose widths cover codes 0 to 255, and every call returns the character itself
      // without changing _referenceIndex or using an encoding.
      if (_symbolic)
      {
        if (c == 0)
        {
          fontReference = new FontReference(_referenceIndex + 1);
          _references.Add(fontReference);
          fontReference.Font = this;
          fontReference.FontDescriptor = _fontDescriptor;
          widths = new Widths();
          widths.Solid = true;
          fontReference.Widths = widths;
          
          for (int i=char.MinValue; i<=0xFF; i++)
          {
            width = GlyphWidth((char)i);
            widths.Add(width);
          }
          _document.Add(_fontDescriptor);
          _document.Add(fontReference);
          _document.Add(widths);
        }
        return ch;
      }
      
      // Searches each reference's encoding for the character; a match makes that reference
      // current.
      bool find = false;
      for (int i=0; !find && i<c; i++)
      {
        fontReference = _references[i];
        encoding = fontReference.Encoding;
        if (encoding != null)
        {
          charCode = encoding.CharCode(ch);
          if (charCode >= 0)
          {
            find = true;
            _referenceIndex = i;
          }
        }
      }
      
      if (!find)
      {
        bool added = false;
        
        // A new character goes into the last reference while its encoding still has room.
        if (c > 0)
        {
          fontReference = _references[c-1];
          encoding = fontReference.Encoding;
          if ((encoding != null) && (!encoding.Full))
          {
            aglName = _ttFont.AGLName(ch);
            charCode = encoding.Add(ch, aglName);
            if (_document.Options.AddUnicodeMap)
            {
              unicode = fontReference.UnicodeMap;
              if (unicode != null)
              {
                unicode.Add(ch, charCode);
              }
            }
            added = true;
            _referenceIndex = c-1;
            // Widths are appended in the same order the encoding hands out codes, so the two lists
            // stay aligned.
            widths = fontReference.Widths;
            if (widths != null)
            {
              width = GlyphWidth(ch);
              widths.Add(width);
            }
          }
        }
        else
        {
          // This is the first reference for the font, so the shared descriptor is registered with
          // the document only now.
          _document.Add(_fontDescriptor);
        }
        
        // The last encoding is full, or none exists, so a new reference starts with a fresh
        // encoding and its first character gets code 65. For example, the 53rd distinct character
        // finds reference 0's 52 codes used, lands in reference 1 with code 65, and sets
        // _referenceIndex to 1.
        if (!added)
        {
          _referenceIndex = c;
          // _referenceIndex was just set to c, so the argument is c + 1.
          fontReference = new FontReference(_referenceIndex + 1);
          _references.Add(fontReference);
          fontReference.Font = this;
          fontReference.FontDescriptor = _fontDescriptor;
          encoding = new Encoding();
          fontReference.Encoding = encoding;
          widths = new Widths();
          fontReference.Widths = widths;
          aglName = _ttFont.AGLName(ch);
          charCode = encoding.Add(ch, aglName);
          width = GlyphWidth(ch);
          widths.Add(width);
          _document.Add(fontReference);
          _document.Add(encoding);
          _document.Add(widths);
          
          if (_document.Options.AddUnicodeMap)
          {
            unicode = new UnicodeMap();
            unicode.FontReference = fontReference;
            fontReference.UnicodeMap = unicode;
            unicode.Add(ch, charCode);
            _document.Add(unicode);
          }
        }
      }
      return charCode;
    }
    
    /// <summary>
    /// Get Resource name for current font.
    /// Uses for setting font in content stream.
    /// </summary>
    public string ResourceName()
    {
      return ResourceName(_referenceIndex);
    }
    
    /// <summary>
    /// Get Resource name for font with specified index.
    /// Uses for setting font in content stream.
    /// </summary>
    public string ResourceName(int index)
    {
      // Reference 0, and the starting value -1, use the bare "F" plus the font index. Later
      // references append their own resource name; for example, reference 1 on font 2 gives "F2"
      // followed by references[1].ResourceName().
      if (index > 0)
      {
        return "F" + _index.ToString() + _references[index].ResourceName();
      }
      else
      {
        return "F" + _index.ToString();
      }
    }
    
    private Obmevel.TTF.Font _ttFont;
    private FontDescriptor _fontDescriptor;
    private string _name;
    private string _internalName;
    private float _size;
    private float _ascent;
    private float _descent;
    private float _height;
    private System.Drawing.FontStyle _style;
    private System.Drawing.FontStyle _internalStyle;
    private int _index;
    private bool _embeded;
    private FontReferenceCollection _references;
    private int _referenceIndex;
    private bool _symbolic;
    private bool _corrupted;
  }
}
