/*
 * Builds the text part of a PDF content stream through the inherited writer. Setters such as Font,
 * FillColor, FillPattern, CharSpacing and Position only record values and raise apply flags;
 * OutText later emits just the operators whose flags are up, then the text itself, so unchanged
 * state is not written again. Text belongs between Open, which writes BT, and Close, which writes
 * ET, and OutText writes nothing while inactive. The text matrix is written whole with Tm when
 * flagged; otherwise the move since the last OutText is written as a Td offset.
 */
using System;
using System.Drawing;

using Obmevel.Drawing;

namespace Obmevel.PDF.Operators
{
    public class TextOperator : Operator
    {
        private Font _font;
        private string _fontName;
        private float _fontSize;
        private Boolean _bold;
        private Boolean _italic;
        private Boolean _underline;
        /// <summary>
        /// -1 means no font has been applied yet, so any real reference index counts as a change.
        /// </summary>
        private int _referenceIndex;

        private Matrix _matrix;
        /// <summary>
        /// Matrix position at the last OutText, the base for the next relative Td.
        /// </summary>
        private float _oldXPos, _oldYPos;

        private float _fillRed, _fillGreen, _fillBlue;
        private Pattern _fillPattern;
        private float _charSpacing;

        /// <summary>
        /// Each flag marks a value changed since it was last written; OutText clears a flag as it
        /// writes that operator.
        /// </summary>
        private Boolean _applyFont;
        private Boolean _applyMatrix;
        private Boolean _applyFillColor;
        private Boolean _applyFillPattern;
        private Boolean _applyCharSpacing;

        public TextOperator()
        {
            _font = null;
            _fontName = null;
            _fontSize = 0;
            _bold = false;
            _italic = false;
            _underline = false;
            _referenceIndex = -1;

            _matrix = new Matrix();
            _oldXPos = 0;
            _oldYPos = 0;

            _fillRed = 0;
            _fillGreen = 0;
            _fillBlue = 0;
            _fillPattern = null;
            _charSpacing = 0;

            _applyFont = false;
            _applyMatrix = false;
            _applyFillColor = false;
            _applyFillPattern = false;
            _applyCharSpacing = false;
        }

        public Matrix Matrix
        {
            get { return _matrix; }
        }

        /// <summary>
        /// Compares the font's name, size, reference index and style flags with the cached values
        /// and raises _applyFont on any change. Bold and italic are also simulated through the
        /// matrix when the font style has them but xStyle does not: M11 becomes Defs.BoldFactor as
        /// a horizontal scale and M21 becomes Defs.ItalicFactor as a shear, and both return to 1
        /// and 0 otherwise.
        /// </summary>
        public void Font(Font font, System.Drawing.FontStyle xStyle)
        {
            if (font != null)
            {
                if (_fontName == null || !_fontName.Equals(font.Name))
                {
                    _fontName = font.Name;
                    _applyFont = true;
                }

                if (_fontSize != font.Size)
                {
                    _fontSize = font.Size;
                    _applyFont = true;
                }

                if (_referenceIndex != font.ReferenceIndex)
                {
                    _referenceIndex = font.ReferenceIndex;
                    _applyFont = true;
                }

                System.Drawing.FontStyle style = font.Style;
                Boolean bold = ((style & System.Drawing.FontStyle.Bold) == System.Drawing.FontStyle.Bold);
                Boolean italic = ((style & System.Drawing.FontStyle.Italic) == System.Drawing.FontStyle.Italic);
                Boolean underline = ((style & System.Drawing.FontStyle.Underline) == System.Drawing.FontStyle.Underline);

                Boolean isXBold = ((xStyle & System.Drawing.FontStyle.Bold) == System.Drawing.FontStyle.Bold);
                Boolean isXItalic = ((xStyle & System.Drawing.FontStyle.Italic) == System.Drawing.FontStyle.Italic);

                if (_bold != bold)
                {
                    _bold = bold;
                    _applyFont = true;
                }

                if (_bold && !isXBold)
                {
                    // Changing M11 only while it still holds 1 keeps repeated calls with the same
                    // font from raising _applyMatrix again.
                    if (_matrix.M11 == (Single)1.0)
                    {
                        _matrix.M11 = Defs.BoldFactor;
                        _applyMatrix = true;
                    }
                }
                if (_bold && isXBold)
                {
                    if (_matrix.M11 != (Single)1.0)
                    {
                        _matrix.M11 = (Single)1.0;
                        _applyMatrix = true;
                    }
                }
                if (!_bold)
                {
                    if (_matrix.M11 != (Single)1.0)
                    {
                        _matrix.M11 = (Single)1.0;
                        _applyMatrix = true;
                    }
                }

                if (_italic != italic)
                {
                    _italic = italic;
                    _applyFont = true;
                }

                if (_italic && !isXItalic)
                {
                    if (_matrix.M21 == (Single)0.0)
                    {
                        _matrix.M21 = Defs.ItalicFactor;
                        _applyMatrix = true;
                    }
                }
                if (_italic && isXItalic)
                {
                    if (_matrix.M21 != (Single)0.0)
                    {
                        _matrix.M21 = (Single)0.0;
                        _applyMatrix = true;
                    }
                }
                if (!_italic)
                {
                    if (_matrix.M21 != (Single)0.0)
                    {
                        _matrix.M21 = (Single)0.0;
                        _applyMatrix = true;
                    }
                }

                if (_underline != underline)
                {
                    _underline = underline;
                    _applyFont = true;
                }
            }
            else
            {
                // A null font clears the cache without raising _applyFont, so the next non-null
                // font differs and is reapplied; OutText writes nothing while the font is null.
                _fontName = null;
                _fontSize = 0;
                _bold = false;
                _italic = false;
                _underline = false;

                _referenceIndex = -1;
            }

            _font = font;
        }

        /// <summary>
        /// A null pattern is ignored and keeps the previous fill. Choosing a pattern cancels any
        /// pending color, and FillColor does the reverse, so only the last fill chosen is written.
        /// </summary>
        public void FillPattern(Pattern value)
        {
            if (value == null) return;

            _fillPattern = value;
            _applyFillPattern = true;
            _applyFillColor = false;
        }

        public void FillColor(Single red, Single green, Single blue)
        {
            _fillRed = red;
            _fillGreen = green;
            _fillBlue = blue;
            _applyFillColor = true;
            _applyFillPattern = false;
        }

        public void CharSpacing(Single value)
        {
            _charSpacing = value;
            _applyCharSpacing = true;
        }

        /// <summary>
        /// Rounds the position to three decimals before storing it, e.g. x 10.12345 gives 10123 and
        /// Dx 10.123.
        /// </summary>
        public void Position(float x, float y)
        {
            int xInt = Convert.ToInt32(x * 1000);
            int yInt = Convert.ToInt32(y * 1000);
            _matrix.Dx = (float)xInt / 1000;
            _matrix.Dy = (float)yInt / 1000;
        }

        public void OutText(char[] text)
        {
            OutText(text, text.Length);
        }

        /// <summary>
        /// Writes at most count characters as one or more Tj strings, preceded by any pending fill,
        /// spacing, matrix and font operators.
        /// </summary>
        public void OutText(char[] text, int count)
        {
            if (_active && _font != null)
            {
                int textLength = text.Length;

                // count caps the length; a count above the array length leaves the whole array.
                if (textLength > count) textLength = count;

                if (textLength > 0)
                {
                    // A lone space or control character is dropped, and since this return comes
                    // before any writing, pending flags and the old position stay as they were.
                    if (textLength == 1 && (text[0] <= ' ')) return;

                    #region Apply font pattern
                    // Fill, spacing and matrix are written before the first string because they
                    // must be in effect when the text is shown.
                    if (_applyFillPattern)
                    {
                        // Selects the Pattern color space with cs, then the pattern by its
                        // resource name with scn.
                        _writer.Write("/Pattern cs ");
                        _writer.Write("/");
                        _writer.Write(_fillPattern.ResourceName());
                        _writer.Write(" scn ");
                        _applyFillPattern = false;
                    }
                    #endregion

                    #region Apply font color
                    if (_applyFillColor)
                    {
                        // Writes the RGB fill as r g b rg, using the components given to
                        // FillColor.
                        _writer.Write(_fillRed);
                        _writer.Write(" ");
                        _writer.Write(_fillGreen);
                        _writer.Write(" ");
                        _writer.Write(_fillBlue);
                        _writer.Write(" rg ");
                        _applyFillColor = false;
                    }
                    #endregion

                    #region Apply char spacing
                    if (_applyCharSpacing)
                    {
                        _writer.Write(_charSpacing);
                        _writer.Write(" Tc ");
                        _applyCharSpacing = false;
                    }
                    #endregion

                    #region Apply matrix
                    float shiftX, shiftY;
                    // A flagged matrix is written whole with Tm, which also sets the position, so
                    // no Td follows.
                    if (_applyMatrix)
                    {
                        _writer.Write(_matrix.M11);
                        _writer.Write(" ");
                        _writer.Write(_matrix.M12);
                        _writer.Write(" ");
                        _writer.Write(_matrix.M21);
                        _writer.Write(" ");
                        _writer.Write(_matrix.M22);
                        _writer.Write(" ");
                        _writer.Write(_matrix.Dx);
                        _writer.Write(" ");
                        _writer.Write(_matrix.Dy);
                        _writer.Write(" Tm ");
                        _applyMatrix = false;
                    }
                    else
                    {
                        // Td works in text space, so the device offset is corrected for the italic
                        // shear and then divided by the scale. For example, with M11 1.15 a shift
                        // of 11.5 becomes 10.
                        shiftX = _matrix.Dx - _oldXPos;
                        shiftY = _matrix.Dy - _oldYPos;

                        // Example: a Dy move of 6 with M22 2 gives shiftY 3; with M21 0.2 that
                        // takes 0.6 off shiftX before the M11 division.
                        if (_matrix.M22 != 0.0) shiftY = shiftY / _matrix.M22;

                        shiftX = shiftX - (shiftY * _matrix.M21);

                        if (_matrix.M11 != 0.0) shiftX = shiftX / _matrix.M11;

                        // Offsets are rounded to three decimals, as in Position.
                        int xInt = Convert.ToInt32(shiftX * 1000);
                        int yInt = Convert.ToInt32(shiftY * 1000);

                        shiftX = (float)xInt / 1000;
                        shiftY = (float)yInt / 1000;

                        _writer.Write(shiftX);
                        _writer.Write(" ");
                        _writer.Write(shiftY);
                        _writer.Write(" Td ");
                    }

                    // Recorded after either branch, so the next Td is measured from this position.
                    _oldXPos = _matrix.Dx;
                    _oldYPos = _matrix.Dy;
                    

                    bool isBracket = false;
                    for (int i = 0; i < textLength; i++)
                    {
                        char textChar = text[i];
                        // Any character above 255 marks the font to be embedded.
                        if (textChar > 255) _font.Embeded = true;
                        int charCode = _font.CharCode(textChar);

                        // The font is written when flagged or when its reference index no longer
                        // matches the cached one; this is checked after each CharCode call, so a
                        // change between characters switches fonts mid-run.
                        if (_applyFont || _referenceIndex != _font.ReferenceIndex)
                        {
                            _applyFont = false;
                            _referenceIndex = _font.ReferenceIndex;
                            // Tf cannot appear inside a string, so an open string is closed with
                            // Tj first.
                            if(isBracket)
                            {
                                _writer.Write(") Tj ");
                                isBracket = false;
                            }
                            _writer.Write("/");
                            _writer.Write(_font.ResourceName());
                            _writer.Write(" ");
                            // Tf uses the size cached by Font, not one read from _font here.
                            _writer.Write(_fontSize);
                            _writer.Write(" Tf ");
                        }
 
                        // Consecutive characters with the same font share one parenthesised
                        // string.
                        if (!isBracket)
                        {
                            _writer.Write("(");
                            isBracket = true;
                        }
                            
                        // Symbolic fonts get octal escapes. Other codes are written raw: the
                        // encoding gives them 65..90 and 97..122 only, so none is a parenthesis or
                        // backslash that would need escaping.
                        if(_font.Symbolic)
                            _writer.Write(@"\" + Obmevel.Utils.Converter.ToOctal(charCode));                            
                        else 
                            _writer.Write((char)charCode);
                    }

                    // Closes the last open string with Tj.
                    if(isBracket)
                    {
                        _writer.Write(") Tj ");
                        isBracket = false;
                    }
                    #endregion

                    // Marks that this operator has written text.
                    _empty = false;                    
                }
            }
        }

        /// <summary>
        /// Writes BT only when inactive, so a second Open without a Close adds nothing.
        /// </summary>
        public override void Open()
        {
            if (!_active)
            {
                _writer.Write(Obmevel.Utils.Constants.NewLineByte);
                _writer.Write("BT");
                _writer.Write(Obmevel.Utils.Constants.NewLineByte);
                _active = true;
            }
        }

        public override void Close()
        {
            if (_active)
            {
                _writer.Write(Obmevel.Utils.Constants.NewLineByte);
                _writer.Write("ET");
                _writer.Write(Obmevel.Utils.Constants.NewLineByte);
                _active = false;
            }
        }

        /// <summary>
        /// Makes the next OutText write Tf even if the font is unchanged.
        /// </summary>
        public void ForceApplyFont()
        {
            _applyFont = true;
        }

        /// <summary>
        /// Makes the next OutText write the whole matrix with Tm instead of a Td offset.
        /// </summary>
        public void ForceApplyMatrix()
        {
            _applyMatrix = true;
        }
    }
}
