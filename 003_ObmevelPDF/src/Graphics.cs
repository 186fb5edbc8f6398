using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using Obmevel.Drawing;
using Obmevel.Drawing.Imaging.Converters;
using Obmevel.Drawing.Imaging.Compressors;
using Obmevel.Utils;
using Obmevel.PDF.Atoms;
using Obmevel.PDF.Operators;
using Matrix = System.Drawing.Drawing2D.Matrix;
using GraphicsState = Obmevel.Drawing.GraphicsState;

namespace Obmevel.PDF {
  /// <summary>
  /// Draws onto one Arena. Cached copies of fill, stroke and text state let the operators skip
  /// settings the output already holds. The _apply* flags force the next draw to write a setting
  /// again after a save, a restore or a state change.
  /// </summary>
  public class Graphics:IGraphics {
    /// <summary>
    /// Tells UpdateFillSettings whether the fill colour or pattern goes to the text operator or the
    /// path operator.
    /// </summary>
    private enum Target {
      Text=0,
      Path
    }

    //Basic operative entities
    private Arena _arena;
    //Current arena size
    private float _arenaWidth;
    private float _arenaHeight;
    //Current scrolling values
    private float _offsetX;
    private float _offsetY;
    //Current main matrix
    private Matrix _matrix;
    //Basic operators
    private TextOperator _textOperator;
    private PathOperator _pathOperator;
    private ImageOperator _imageOperator;
    private StateOperator _stateOperator;
    private TemplateOperator _templateOperator;
    private Semaphore _semaphore;
    //Parts of graphics state
    private System.Drawing.Font _internalFont;
    private LocalFont _localFont;
    // Current PDF-style font
    private Font _font;
    // Current PDF image
    private Image _image;
    // Current link
    private Action _action;
    //Highlevel geometry data
    private float _fontSize;
    private float _fontAscent;
    private float _fontDescent;
    private float _fontHeight;

    private Brush _internalBrush;
    private Pen _internalPen;
    private Color _brushColor;
    private Pattern _brushPattern;
    private float _brushOpacity;
    private Color _fillColor;
    private Pattern _fillPattern;
    private float _fillOpacity;
    private bool _applyFillColor;
    private bool _applyFillPattern;
    private Color _penColor;
    private float _penOpacity;
    private float _penWidth;
    private int _penCap;
    private float _penMiterLimit;
    private int _penJoin;
    private PenStyle _penPattern;
    private Color _strokeColor;
    private float _strokeOpacity;
    private float _strokeWidth;
    private int _strokeCap;
    private float _strokeMiterLimit;
    private int _strokeJoin;
    private PenStyle _strokePattern;
    private bool _applyStrokeColor;
    private bool _applyStrokeWidth;
    private bool _applyStrokeCap;
    private bool _applyStrokeMiterLimit;
    private bool _applyStrokeJoin;
    private bool _applyStrokePattern;

    bool _hyperlinkStarted;
    bool _hyperlinkPaused;
    bool _underlineStarted;
    float _underlineX;
    float _underlineY;
    bool _strikeoutStarted;
    float _strikeoutX;
    float _strikeoutY;

    float _posX;
    float _posY;
    float _charSpacing;
    bool _applyCharSpacing;
    float _wordSpacing;

    bool _alternateFill;

    bool _shapeStarted;
    PaintMode _shapePaintMode;

    #region Public interface

    /// <summary>
    /// Creation method for the instance of the Graphics class
    /// </summary>
    /// <param name="arena">Working arena object</param>
    public Graphics(Arena arena) {
      //
      _arena=arena;
      // The arena size is read once here. TranslateY and the Y flip in Transform both depend on
      // _arenaHeight, so a later resize of the arena is not seen by this instance.
      _arenaWidth=_arena.Width;
      _arenaHeight=_arena.Height;
      //Set a scrolling offset
      _offsetX=0.0f;
      _offsetY=0.0f;
      //Initialize the current matrix
      _matrix=new Matrix();
      //Initialize operators
      _textOperator=new TextOperator();
      _pathOperator=new PathOperator();
      _imageOperator=new ImageOperator();
      _stateOperator=new StateOperator();
      _templateOperator=new TemplateOperator();
      // The semaphore holds which operator is active. Every output goes through Select, which lets
      // one operator close before another starts writing to the same stream.
      _semaphore=new Semaphore();
      // Nothing is selected at first, so the first real Select starts from a known state.
      _semaphore.Select(null);
      // Forcing the font and the text matrix makes the first text output write both instead of
      // relying on defaults.
      _textOperator.ForceApplyFont();
      _textOperator.Matrix.Reset();
      _textOperator.ForceApplyMatrix();
      // The stream is attached only after the forced flags are set, so all later output goes to
      // the arena's stream.
      _semaphore.Stream=_arena.Stream;

      //initialize of graphics state
      _internalFont=null;
      _localFont=null;
      _internalBrush=null;
      _internalPen=null;

      _font=null;
      _image=null;
      _action=null;

      _fontSize=0;
      _fontAscent=0;
      _fontDescent=0;
      _fontHeight=0;

      // Transparent acts as "nothing set" throughout. Fill, outline and text drawing return early
      // while the brush or pen colour is still Transparent.
      _brushColor=Color.Transparent;
      _brushPattern=null;
      _brushOpacity=1;
      _fillColor=Color.Transparent;
      _fillPattern=null;
      _fillOpacity=1;
      // True so the first fill always writes a colour or pattern, even when it equals the cached
      // default.
      _applyFillColor=true;
      _applyFillPattern=true;
      _penColor=Color.Transparent;
      _penOpacity=1;
      _penWidth=0;
      _penCap=0;
      // 10 matches the default miter limit used by both the pen and the stroke cache, so an
      // untouched pen causes no change here.
      _penMiterLimit=10;
      _penJoin=0;
      _penPattern=PenStyle.Solid;
      _strokeColor=Color.Transparent;
      _strokeOpacity=1;
      _strokeWidth=0;
      _strokeCap=0;
      _strokeMiterLimit=10;
      _strokeJoin=0;
      _strokePattern=PenStyle.Solid;
      _applyStrokeColor=true;
      _applyStrokeWidth=true;
      _applyStrokeCap=true;
      _applyStrokeMiterLimit=true;
      _applyStrokeJoin=true;
      _applyStrokePattern=true;
      _hyperlinkStarted=false;
      _hyperlinkPaused=false;
      _underlineStarted=false;
      _underlineX=0;
      _underlineY=0;
      _strikeoutStarted=false;
      _strikeoutX=0;
      _strikeoutY=0;
      _posX=0;
      _posY=0;
      _charSpacing=0;
      _applyCharSpacing=false;
      _wordSpacing=0;
      // Even-odd filling is the default rule until AlternateFill is set to false.
      _alternateFill=true;

      _shapeStarted=false;
      _shapePaintMode=PaintMode.Outline;

      //Save basic clip in the bottem of graphics state stack
      SaveClip(0,0,_arenaWidth,_arenaHeight);
    }

    /// <summary>
    /// Property which gives working Arena object
    /// </summary>
    public Arena Arena {
      get { return _arena; }
    }

    /// <summary>
    /// Property to set horizontal offset
    /// </summary>
    public float OffsetX {
      get { return _offsetX; }
      set { _offsetX=value; }
    }

    /// <summary>
    /// Property to set vertical offset
    /// </summary>
    public float OffsetY {
      get { return _offsetY; }
      set { _offsetY=value; }
    }

    /// <summary>
    /// Method to save current media context
    /// </summary>
    /// <param name="left">Gets left coordinate of the clip rectangle</param>
    /// <param name="top">Gets top coordinate of the clip rectangle</param>
    /// <param name="width">Gets width of the clip rectangle</param>
    /// <param name="height">Gets height of the clip rectangle</param>
    public void SaveClip(float left,float top,float width,float height) {
      //Flush current graphics states at this moment
      _arena.State.Font=_internalFont;
      _arena.State.Brush=_internalBrush;
      _arena.State.Pen=_internalPen;
      // The pushed snapshot comes from the State getter, which clones the matrix, so later
      // transforms do not alter the saved copy.
      _arena.SaveState(State);
      //Save current state
      _semaphore.Select(_stateOperator);
      // The output-level save must pair with the _arena.SaveState push above. RestoreClip and
      // RestoreState pop both together.
      _stateOperator.Save();
      //Define a clip media rectangle
      _semaphore.Select(_pathOperator);
      float x1=left;
      float y1=top;
      float x2=x1+width;
      float y2=y1+height;
      // Corners go through TranslateX and TranslateY, so the clip is given in top-left page
      // coordinates with the scroll offset applied, like every other shape.
      x1=TranslateX(x1);
      y1=TranslateY(y1);
      x2=TranslateX(x2);
      y2=TranslateY(y2);
      _pathOperator.MoveTo(x1,y1);
      _pathOperator.LineTo(x2,y1);
      _pathOperator.LineTo(x2,y2);
      _pathOperator.LineTo(x1,y2);
      _pathOperator.ClosePath();
      // The clip flag makes OutPath use the rectangle only as a clip. The even-odd setting is
      // copied so the clip uses the same fill rule as shapes drawn later.
      _pathOperator.Clip=true;
      _pathOperator.Alternate=_alternateFill;
      _pathOperator.OutPath();
      _semaphore.Select(null);
      //Force apply visual state
      _applyFillColor=true;
      _applyFillPattern=true;
      _applyStrokeColor=true;
      _applyStrokeWidth=true;
      _applyStrokeCap=true;
      _applyStrokeMiterLimit=true;
      _applyStrokeJoin=true;
      _applyStrokePattern=true;
      _textOperator.ForceApplyFont();
      _textOperator.ForceApplyMatrix();
    }

    /// <summary>
    /// This method performs restoration the previous context of media
    /// </summary>
    public void RestoreClip() {
      //Restore state of graphics
      GraphicsState state=_arena.RestoreState();
      //End previous mark
      if(_underlineStarted)EndUnderline();
      if(_strikeoutStarted)EndStrikeout();
      //Restore saved state
      _semaphore.Select(_stateOperator);
      _stateOperator.Restore();
      _semaphore.Select(null);
      //Restore saved parameters
      State=state;
    }

    /// <summary>
    /// This method performs saving current graphics context without of global change a clip mask
    /// </summary>
    public void SaveState() {
      //Flush current graphics state at this moment
      _arena.State.Font=_internalFont;
      _arena.State.Brush=_internalBrush;
      _arena.State.Pen=_internalPen;
      _arena.SaveState(State);
      //Save current state
      _semaphore.Select(_stateOperator);
      _stateOperator.Save();
      // Releasing the selection right after the save keeps later output from being appended inside
      // the state operator.
      _semaphore.Select(null);
      //Force apply visual state
      _textOperator.ForceApplyFont();
      _textOperator.ForceApplyMatrix();
    }

    /// <summary>
    /// This method performs restoration the previous graphics context
    /// </summary>
    public void RestoreState() {
      //Restore state of graphics
      GraphicsState state=_arena.RestoreState();
      //End previous mark
      if(_underlineStarted)EndUnderline();
      if(_strikeoutStarted)EndStrikeout();
      //Restore saved state
      _semaphore.Select(_stateOperator);
      _stateOperator.Restore();
      _semaphore.Select(null);
      //Restore saved parameters
      State=state;
    }

    /// <summary>
    /// This method applies space transformation by specified matrix
    /// </summary>
    /// <param name="matrix">Transformation matrix</param>
    public void Transform(Matrix matrix) {
      //Null matrix
      if(matrix==null)return;
      //Multiply a temporary matrix to root matrix
      _matrix.Multiply(matrix,MatrixOrder.Prepend);
      //Create transformation matrix for shifting Y axis
      Matrix flip=new Matrix(1.0f,0,0,-1.0f,0,_arenaHeight);//Shifting Y axis
      flip.Multiply(matrix,MatrixOrder.Append);
      // The flip is its own inverse, so the same matrix serves as "flop" to undo it.
      Matrix flop=new Matrix(1.0f,0,0,-1.0f,0,_arenaHeight);//Inverse shifting
      flip.Multiply(flop,MatrixOrder.Append);
      //Create a PDF style matrix
      Obmevel.Drawing.Matrix local=new Obmevel.Drawing.Matrix();
      // Elements come in the order M11, M12, M21, M22, Dx, Dy, the order that
      // System.Drawing.Drawing2D.Matrix.Elements uses.
      local.M11=flip.Elements[0];
      local.M12=flip.Elements[1];
      local.M21=flip.Elements[2];
      local.M22=flip.Elements[3];
      local.Dx=flip.Elements[4];
      local.Dy=flip.Elements[5];
      //Update space in the current arena
      _semaphore.Select(_stateOperator);
      _stateOperator.Transform(local);
      _semaphore.Select(null);
    }

    /// <summary>
    /// This method gives transformation of Ox and Oy axes.
    /// </summary>
    /// <param name="xShift">The shift value for Ox axe</param>
    /// <param name="yShift">The shift value for Oy axe</param>
    public void TranslateAxes(float xShift,float yShift) {
      // The scroll offset is added here, so TranslateAxes(0,0) with OffsetX=20 shifts the axes by
      // 20.
      xShift+=_offsetX;
      yShift+=_offsetY;
      Matrix matrix=new Matrix();
      matrix.Translate(xShift,yShift,MatrixOrder.Prepend);
      this.Transform(matrix);
    }

    /// <summary>
    /// This method permorms spinning axes of system coordinates
    /// </summary>
    /// <param name="xCenter">X coordinate of the spinning center</param>
    /// <param name="yCenter">Y coordinate of the spinning center</param>
    /// <param name="angle">Rotating angle measured in degrees</param>
    public void RotateAxes(float xCenter,float yCenter,float angle) {
      // The centre includes the offset so that the rotation turns around the point as it appears
      // on the scrolled page.
      xCenter+=_offsetX;
      yCenter+=_offsetY;
      Matrix matrix=new Matrix();
      // With Prepend, the last prepended step acts first. Points are moved to the centre, rotated,
      // then moved back.
      matrix.Translate(xCenter,yCenter,MatrixOrder.Prepend);
      matrix.Rotate(angle,MatrixOrder.Prepend);
      matrix.Translate(-xCenter,-yCenter,MatrixOrder.Prepend);
      this.Transform(matrix);
    }

    /// <summary>
    /// This method performs scaling axes
    /// </summary>
    /// <param name="xScale">Scale factor for Ox axe</param>
    /// <param name="yScale">Scale factor for Oy axe</param>
    public void ScaleAxes(float xScale,float yScale) {
      Matrix matrix=new Matrix();
      // Scales are given in percent. For example, ScaleAxes(150,50) gives factors of 1.5 and 0.5,
      // and 100 leaves an axis unchanged.
      matrix.Scale(xScale/100,yScale/100,MatrixOrder.Prepend);
      this.Transform(matrix);
    }

    /// <summary>
    /// This method performs skewing axes
    /// </summary>
    /// <param name="angleAlpha">The skewing angle for Ox axe</param>
    /// <param name="angleBeta">The skewing angle for Oy axe</param>
    public void SkewAxes(float angleAlpha,float angleBeta) {
      Matrix matrix=new Matrix();
      PointF factor=Obmevel.Utils.Geometry.SkewFactor(angleAlpha,angleBeta);
      // The skew factors from SkewFactor become the off-diagonal entries M12 and M21. The diagonal
      // stays at 1.
      Matrix skb=new Matrix(1.0f,factor.X,factor.Y,1.0f,0.0f,0.0f);
      matrix.Multiply(skb,MatrixOrder.Prepend);
      this.Transform(matrix);
    }

    /// <summary>
    /// Gets or sets a current font
    /// </summary>
    public System.Drawing.Font Font {
      get { return _internalFont; }
      set {
        // The setter does nothing when the same instance is assigned, so the font is not selected
        // again and underlines are not restarted.
        if(_internalFont!=value) {
          // Marks are closed with the old metrics before the font changes, because their Y and
          // thickness come from the font size.
          if(_underlineStarted)EndUnderline();
          if(_strikeoutStarted)EndStrikeout();

          _internalFont=value;
          // Only one of Font and LocalFont is active at a time. Setting one clears the other.
          _localFont=null;
          // Null ends here. _font and the cached metrics keep their old values, so CharWidth still
          // measures with the previous font.
          if(_internalFont==null) {
            return;
          }

          _semaphore.Select(_textOperator);

          bool loadFont=true;
          // When basic fonts are not embedded, a font whose lower-cased name is in the BasicFonts
          // list is requested without loading its data.
          if(!_arena.Document.Options.EmbedBasicFonts) {
            loadFont=!_arena.Document.BasicFonts.Contains(_internalFont.Name.ToLower());
          }
          _font=_arena.GetFont(_internalFont,loadFont);
          if(_font!=null) {
            _fontSize=_internalFont.SizeInPoints;
            int cellAscent=_internalFont.FontFamily.GetCellAscent(_internalFont.Style);
            int cellDescent=_internalFont.FontFamily.GetCellDescent(_internalFont.Style);
            int cellSize=cellAscent+cellDescent;
            int emSize=_internalFont.FontFamily.GetEmHeight(_internalFont.Style);
            // Metrics are scaled from font design units to points. For example, size 12 with cell
            // ascent 1854, cell descent 434 and em height 2048 gives ascent ≈10.86, descent ≈2.54
            // and height ≈13.41.
            _fontAscent=_fontSize*cellAscent/emSize;
            _fontDescent=_fontSize*cellDescent/emSize;
            _fontHeight=_fontSize*cellSize/emSize;
            _font.Name=_internalFont.Name;
            _font.Size=_fontSize;
            _font.Style=_internalFont.Style;
            // The font is written only when GetFont returned a font. The underline and strikeout
            // checks below are skipped when there is no font.
            _textOperator.Font(_font,_font.InternalStyle);
          }

          // The underline and strikeout style bits start marks here. The marks are drawn by the
          // End methods when the position moves or the font, state or graphics change.
          if(_font!=null&&(_font.Style&FontStyle.Underline)==FontStyle.Underline) {
            StartUnderline();
          }
          if(_font!=null&&(_font.Style&FontStyle.Strikeout)==FontStyle.Strikeout) {
            StartStrikeout();
          }
        }
      }
    }

    /// <summary>
    /// Gets or sets a current local font
    /// </summary>
    public LocalFont LocalFont {
      get { return _localFont; }
      set {
        // Mirrors the Font setter, but the font comes from a LocalFont, whose name, size and style
        // are used.
        if(_localFont!=value) {
          if(_underlineStarted)EndUnderline();
          if(_strikeoutStarted)EndStrikeout();

          _localFont=value;
          _internalFont=null;
          if(_localFont==null) {
            return;
          }

          _semaphore.Select(_textOperator);

          bool loadFont=true;
          if(!_arena.Document.Options.EmbedBasicFonts) {
            loadFont=!_arena.Document.BasicFonts.Contains(_localFont.Name.ToLower());
          }
          _font=_arena.GetFont(_localFont,loadFont);
          if(_font!=null) {
            _fontSize=_localFont.Size;
            // LocalFont metrics are per unit of size. For example, Size 10 and Ascent 0.8 give
            // _fontAscent 8.
            _fontAscent=_fontSize*_font.Ascent;
            _fontDescent=_fontSize*_font.Descent;
            _fontHeight=_fontSize*_font.Height;
            _font.Name=_localFont.Name;
            _font.Size=_fontSize;
            _font.Style=_localFont.Style;
            _textOperator.Font(_font,_font.InternalStyle);
          }

          if(_font!=null&&(_font.Style&FontStyle.Underline)==FontStyle.Underline) {
            StartUnderline();
          }
          if(_font!=null&&(_font.Style&FontStyle.Strikeout)==FontStyle.Strikeout) {
            StartStrikeout();
          }
        }
      }
    }

    /// <summary>
    /// Gets or sets a current brush
    /// </summary>
    public Brush Brush {
      get { return _internalBrush; }
      set {
        if(_internalBrush!=value) {
          // Changing the brush closes the mark drawn so far in its old colour and starts a new one
          // at the current position. Marks take their colour from _brushColor.
          if(_underlineStarted) {
            EndUnderline();
            StartUnderline();
          }
          if(_strikeoutStarted) {
            EndStrikeout();
            StartStrikeout();
          }

          _internalBrush=value;
          // Colour, pattern and opacity are reset first, so a null or new brush never keeps stale
          // values.
          _brushColor=System.Drawing.Color.Transparent;
          _brushPattern=null;
          _brushOpacity=1;
          if(_internalBrush!=null) {
            if(_internalBrush is SolidBrush) {
              // The pattern flag is set when a solid brush is chosen, and the colour flag when a
              // pattern brush is chosen. Switching kinds therefore makes the next fill write its
              // setting again, even when the cached value looks equal.
              _applyFillPattern=true;
              _brushColor=((SolidBrush)_internalBrush).Color;
              // Brush alpha becomes fill opacity. For example, A=128 gives ≈0.502.
              _brushOpacity=((float)_brushColor.A/255);
            } else {
              _applyFillColor=true;
              // Any brush that is not a SolidBrush is turned into a pattern by the arena. The
              // brush colour stays Transparent in that case.
              _brushPattern=_arena.Pattern(_internalBrush);
            }
          }
        }
      }
    }

    /// <summary>
    /// Gets or sets a current pen
    /// </summary>
    public Pen Pen {
      get { return _internalPen; }
      set {
        if(_internalPen!=value) {
          // Marks are drawn with a temporary pen, so they are split here to keep each drawn
          // segment consistent with the pen that was set.
          if(_underlineStarted) {
            EndUnderline();
            StartUnderline();
          }
          if(_strikeoutStarted) {
            EndStrikeout();
            StartStrikeout();
          }

          _internalPen=value;
          // Defaults first, so a null pen leaves a Transparent colour, and outlines and lines then
          // return without drawing.
          _penColor=System.Drawing.Color.Transparent;
          _penOpacity=1;
          _penWidth=0;
          _penCap=0;
          _penMiterLimit=10;
          _penJoin=0;
          _penPattern=PenStyle.Solid;
          if(_internalPen!=null) {
            _penColor=_internalPen.Color;
            _penOpacity=((float)_penColor.A/255);
            _penWidth=_internalPen.Width;
            // Caps map to codes 0 (flat), 1 (round) and 2 (square). Other caps such as Triangle
            // keep 0.
            switch(_internalPen.EndCap) {
              case System.Drawing.Drawing2D.LineCap.Flat:
                _penCap=0;
                break;
              case System.Drawing.Drawing2D.LineCap.Round:
                _penCap=1;
                break;
              case System.Drawing.Drawing2D.LineCap.Square:
                _penCap=2;
                break;
            }
            _penMiterLimit=_internalPen.MiterLimit;
            // Miter and MiterClipped share join code 0, Round is 1 and Bevel is 2.
            switch(_internalPen.LineJoin) {
              case System.Drawing.Drawing2D.LineJoin.Miter:
                _penJoin=0;
                break;
              case System.Drawing.Drawing2D.LineJoin.MiterClipped:
                _penJoin=0;
                break;
              case System.Drawing.Drawing2D.LineJoin.Round:
                _penJoin=1;
                break;
              case System.Drawing.Drawing2D.LineJoin.Bevel:
                _penJoin=2;
                break;
            }
            switch(_internalPen.DashStyle) {
              case System.Drawing.Drawing2D.DashStyle.Solid:
                _penPattern=PenStyle.Solid;
                break;
              case System.Drawing.Drawing2D.DashStyle.Dash:
                _penPattern=PenStyle.Dash;
                break;
              case System.Drawing.Drawing2D.DashStyle.DashDot:
                _penPattern=PenStyle.DashDot;
                break;
              case System.Drawing.Drawing2D.DashStyle.DashDotDot:
                _penPattern=PenStyle.DashDotDot;
                break;
              case System.Drawing.Drawing2D.DashStyle.Dot:
                _penPattern=PenStyle.Dot;
                break;
              case System.Drawing.Drawing2D.DashStyle.Custom:
                // A custom dash copies the pen's dash array and offset into a new PenStyle.
                _penPattern=new PenStyle(_internalPen.DashPattern,_internalPen.DashOffset);
                break;
            }
          }
        }
      }
    }

    /// <summary>
    /// Gets vertical font metrics
    /// </summary>
    public FontMetrics FontMetrics {
      // A new snapshot on each read. Values are in points and are 0 until a font has been set.
      get { return new FontMetrics(_fontAscent,_fontDescent,_fontHeight); }
    }

    /// <summary>
    /// Gets or sets a current charPos spacing
    /// </summary>
    public float CharSpacing {
      get { return _charSpacing; }
      set {
        // The flag is raised only on a real change, so DrawString writes the char spacing once per
        // change.
        if(_charSpacing!=value) {
          _charSpacing=value;
          _applyCharSpacing=true;
        }
      }
    }

    /// <summary>
    /// Gets or sets a current word spacking
    /// </summary>
    public float WordSpacing {
      get { return _wordSpacing; }
      // Word spacing is not written as a setting. When it is non-zero, DrawString positions each
      // word itself and StringWidth counts spaces as this width.
      set { _wordSpacing=value; }
    }

    /// <summary>
    /// Gets or sets the parameter of odd-even rule
    /// </summary>
    public bool AlternateFill {
      get { return _alternateFill; }
      set { _alternateFill=value; }
    }

    /// <summary>
    /// Gets or sets the hyperlink flag
    /// </summary>
    public bool HyperlinkStarted {
      get { return _hyperlinkStarted; }
      set { _hyperlinkStarted=value; }
    }

    /// <summary>
    /// Gets or sets the hyperlink updating flag
    /// </summary>
    public bool HyperlinkPaused {
      get { return _hyperlinkPaused; }
      set { _hyperlinkPaused=value; }
    }

    /// <summary>
    /// Gets or sets parameters of the graphics sate
    /// </summary>
    public GraphicsState State {
      // Returns a copy with a cloned matrix, so a saved state is not changed by later transforms.
      get {
        GraphicsState state=new GraphicsState();
        state.Font=_internalFont;
        state.Brush=_internalBrush;
        state.Pen=_internalPen;
        state.CharSpacing=_charSpacing;
        state.WordSpacing=_wordSpacing;
        state.FillOpacity=_fillOpacity;
        state.StrokeOpacity=_strokeOpacity;
        state.AlternateFill=_alternateFill;
        state.Matrix=_matrix.Clone();
        return state;
      }
      set {
        if(value!=null) {
          // Font, Brush, Pen and CharSpacing go through their setters, so marks are closed and the
          // changes are written. Opacity and the fill rule are copied directly.
          this.Font=value.Font;
          this.Brush=value.Brush;
          this.Pen=value.Pen;
          this.CharSpacing=value.CharSpacing;
          this.WordSpacing=value.WordSpacing;
          _fillOpacity=value.FillOpacity;
          _strokeOpacity=value.StrokeOpacity;
          _alternateFill=value.AlternateFill;
          // The matrix is taken by reference from the given state, not cloned.
          _matrix=value.Matrix;
          // All flags are forced because the output state after a restore is not known to the
          // caches.
          _applyFillColor=true;
          _applyFillPattern=true;
          _applyStrokeColor=true;
          _applyStrokeWidth=true;
          _applyStrokeCap=true;
          _applyStrokeMiterLimit=true;
          _applyStrokeJoin=true;
          _applyStrokePattern=true;
          _textOperator.ForceApplyFont();
          _textOperator.ForceApplyMatrix();
        }
      }
    }

    /// <summary>
    /// Flushe the graphics
    /// </summary>
    public void Flush() {
      //End previous marks
      if(_underlineStarted)EndUnderline();
      if(_strikeoutStarted)EndStrikeout();
      //Restore saved clip state
      this.RestoreClip();
      //Clear all state params
      this.Pen=null;
      this.Brush=null;
      this.Font=null;
    }

    /// <summary>
    /// Gets width of the character
    /// </summary>
    /// <param name="ch">ch</param>
    /// <returns>Width of the given char</returns>
    public float CharWidth(char ch) {
      float width=0;

      if(_font!=null) {
        // Glyph widths are in thousandths of the font size and include the text matrix's
        // horizontal scale. For example, size 10, M11=1 and glyph width 500 give 5, plus char
        // spacing.
        float fontWidth=_fontSize*_textOperator.Matrix.M11;
        width=fontWidth*_font.GlyphWidth(ch)/1000;
        width+=_charSpacing;
      }

      return width;
    }

    /// <summary>
    /// Gets width of the string
    /// </summary>
    /// <param name="text">text</param>
    /// <returns>Width of the scpecified string</returns>
    public float StringWidth(char[] text) {
      // Throws on a null array. Only the DrawString overloads check for null.
      return StringWidth(text,text.Length);
    }

    /// <summary>
    /// Gets width of the string
    /// </summary>
    /// <param name="text">text</param>
    /// <param name="count">count of characters</param>
    /// <returns>Width of the scpecified string</returns>
    public float StringWidth(char[] text,int count) {
      float width=0;
      int i=0,length=text.Length;
      // count caps the measured length. A count larger than the array measures the whole array.
      if(length>count) {
        length=count;
      }
      if(_wordSpacing==0) {
        while(i<length) {
          width+=CharWidth(text[i]);
          i++;
        }
      } else {
        while(i<length) {
          char ch=text[i];
          // With word spacing set, a space measures as _wordSpacing instead of its glyph width
          // plus char spacing, matching how DrawString advances between words.
          if(ch==' ') {
            width+=_wordSpacing;
          } else {
            width+=CharWidth(ch);
          }
          i++;
        }
      }
      return width;
    }

    /// <summary>
    /// Gets width of the string
    /// </summary>
    /// <param name="text">text</param>
    /// <returns>Width of the scpecified string</returns>
    public float StringWidth(string text) {
      // Same measuring rules as the char[] overload, over the whole string.
      float width=0f;
      int i=0,length=text.Length;
      if(_wordSpacing==0) {
        while(i<length) {
          width+=CharWidth(text[i]);
          i++;
        }
      } else {
        while(i<length) {
          char ch=text[i];
          if(ch==' ') {
            width+=_wordSpacing;
          } else {
            width+=CharWidth(ch);
          }
          i++;
        }
      }
      return width;
    }

    /// <summary>
    /// This method perfoms calculation of the left-top offset of one axis.
    /// </summary>
    /// <param name="value">Left offset without of transltion</param>
    /// <returns>Left offset after transltion</returns>
    public float TranslateX(float value) {
      // X only shifts by the scroll offset. For example, 100 with OffsetX 20 gives 120.
      return value+_offsetX;
    }

    /// <summary>
    /// This method perfoms calculation of the left-top offset of second axis.
    /// </summary>
    /// <param name="value">Top offset without of transltion</param>
    /// <returns>Top offset after transltion</returns>
    public float TranslateY(float value) {
      // Y is flipped to an upward axis measured from the arena bottom, then the offset is
      // subtracted. For example, height 842, y=100 and OffsetY 0 give 742.
      return _arenaHeight-value-_offsetY;
    }

    /// <summary>
    /// This method starts and out the hyperlink
    /// </summary>
    /// <param name="href">URI-like string without of the pair-quotes</param>
    public void StartHyperlink(string href) {
      // A null href leaves any running link as it was.
      if(href!=null) {
        _hyperlinkStarted=true;
        _action=_arena.Document.GetURI(href);
      }
    }

    /// <summary>
    /// This method starts and out the goto ink
    /// </summary>
    /// <param name="pageNo">Number of target page in the document (0,1 ... N where N - is the last document page)</param>
    /// <param name="x">The x-offset for the goto page</param>
    /// <param name="y">The y-offset for the goto page</param>
    public void StartHyperlink(int pageNo,float x,float y) {
      //Cannot test a page size, because a target page may not be initialized at the moment
      //so right answer could be pre-test the page no by document page number
      int pageCount=_arena.Document.Pages.Content.Size;
      if(pageNo>=0&&pageNo<pageCount) {
        x=TranslateX(x);
        y=TranslateY(y);
        Page targetPage=_arena.Document.Pages.Content[pageNo];
        _hyperlinkStarted=true;
        _action=new GotoAction(new Destination(targetPage,x,y));
        // The goto action is added to the document here. A URI action is obtained from GetURI
        // instead.
        _arena.Document.Add(_action);

      }
    }

    /// <summary>
    /// Pauses apply hyperlinks
    /// </summary>
    public void PauseHyperlink() {
      // While paused, DrawString still writes text but adds no link areas, and the link action is
      // kept for ResumeHyperlink.
      _hyperlinkPaused=true;
    }

    /// <summary>
    /// Resumes apply hyperlinks
    /// </summary>
    public void ResumeHyperlink() {
      _hyperlinkPaused=false;
    }

    /// <summary>
    /// This method stops depicting the hyperlink
    /// </summary>
    public void EndHyperlink() {
      _hyperlinkStarted=false;
      _action=null;
    }

    /// <summary>
    /// This method adds a clicked area if a page is a current arena
    /// </summary>
    /// <param name="x">Coordinate of left corner of the rectangle</param>
    /// <param name="y">Coordinate of top corner of the rectangle</param>
    /// <param name="width">Width of the rectangle</param>
    /// <param name="height">Height of the rectangle</param>
    public void HyperlinkArea(float x,float y,float width,float height) {
      // Only pages take link annotations. On other arenas the call does nothing.
      if(_arena is Page) {
        Page page=(Page)_arena;
        x=TranslateX(x);
        y=TranslateY(y);
        LinkAnnot annot=new LinkAnnot();
        // y is the translated top edge, so the rectangle extends downward from it. For example,
        // top 742 and height 14 give a rectangle starting at 728.
        annot.Rect=new RectangleF(x,y-height,width,height);
        annot.Action=_action;
        page.Annots.Add(annot);
      }
    }

    /// <summary>
    /// This method adds a clicked area if a page is a current arena
    /// </summary>
    /// <param name="x">Coordinate of left corner of the rectangle</param>
    /// <param name="y">Coordinate of top corner of the rectangle</param>
    /// <param name="width">Width of the rectangle</param>
    /// <param name="height">Height of the rectangle</param>
    /// <param name="borderWidth">Width of border</param>
    /// <param name="color">Color of the border</param>
    public void HyperlinkArea(float x,float y,float width,float height,int borderWidth,Color color) {
      if(_arena is Page) {
        Page page=(Page)_arena;
        x=TranslateX(x);
        y=TranslateY(y);
        LinkAnnot annot=new LinkAnnot();
        annot.Rect=new RectangleF(x,y-height,width,height);
        annot.BorderWidth=borderWidth;
        annot.Color=color;
        annot.Action=_action;
        page.Annots.Add(annot);
      }
    }

    /// <summary>
    /// This method starts drawing an underline
    /// </summary>
    private void StartUnderline() {
      // A second start is ignored, so restarting an open mark keeps its original start X.
      if(!_underlineStarted) {
        _underlineStarted=true;
        _underlineX=_posX;
        // The underline sits one sixth of the font size below the ascent line. For example, size
        // 12 at posY 100 with ascent 10.86 gives Y ≈12.86+100=112.86.
        float scale=_fontSize*this._textOperator.Matrix.M11/6;
        _underlineY=_posY+_fontAscent+scale;
      }
    }

    /// <summary>
    /// This method ends drawing an underline
    /// </summary>
    private void EndUnderline() {
      if(_underlineStarted) {
        _underlineStarted=false;
        // Positions are compared in hundredths of a unit, so a mark shorter than about 0.005 is
        // dropped instead of drawn as a dot.
        int xx1=Convert.ToInt32(_underlineX*100);
        int xx2=Convert.ToInt32(_posX*100);
        if(xx1!=xx2) {
          //For a common parametrs call of this.DrawLine method
          Pen pen=_internalPen;
          // Line thickness is a tenth of the scaled font size, so 12 pt text gets a 1.2 line. The
          // colour is black unless a solid brush colour is set.
          float width=_fontSize*this._textOperator.Matrix.M11/10;
          Color color=Color.Black;
          if(_brushColor!=Color.Transparent)color=_brushColor;
          Pen penUnderline=new Pen(color,width);
          this.Pen=penUnderline;
          // Trailing char spacing is subtracted, because the width of the last character includes
          // it.
          this.DrawLine(_underlineX,_underlineY,_posX-_charSpacing,_underlineY);
          this.Pen=pen;
        }
        _underlineX=0;
        _underlineY=0;
      }
    }

    /// <summary>
    /// This method starts drawing a line through the string (strikeout)
    /// </summary>
    private void StartStrikeout() {
      if(!_strikeoutStarted) {
        _strikeoutStarted=true;
        _strikeoutX=_posX;
        // The strikeout sits a third of the font size above the ascent line, in downward
        // coordinates. For example, size 12 with ascent 10.86 gives posY+6.86.
        float scale=_fontSize*this._textOperator.Matrix.M11/3;
        _strikeoutY=(_posY+_fontAscent)-scale;
      }
    }

    /// <summary>
    /// This method ends drawing a line through the string (strikeout)
    /// </summary>
    private void EndStrikeout() {
      if(_strikeoutStarted) {
        _strikeoutStarted=false;
        int xx1=Convert.ToInt32(_strikeoutX*100);
        int xx2=Convert.ToInt32(_posX*100);
        if(xx1!=xx2) {
          //For a common parametrs call of this.DrawLine method
          Pen pen=_internalPen;
          float width=_fontSize*this._textOperator.Matrix.M11/10;
          Color color=Color.Black;
          if(_brushColor!=Color.Transparent)color=_brushColor;
          Pen penStrikeout=new Pen(color,width);
          this.Pen=penStrikeout;
          this.DrawLine(_strikeoutX,_strikeoutY,_posX-_charSpacing,_strikeoutY);
          this.Pen=pen;
        }
        _strikeoutX=0;
        _strikeoutY=0;
      }
    }

    /// <summary>
    /// This method performs shifting by the text coordinates for two axis
    /// </summary>
    /// <param name="shiftX">Shift Ox axis value</param>
    /// <param name="shiftY">Shift Oy axis value</param>
    public void ShiftTextPosition(float shiftX,float shiftY) {
      bool isUnderlineRestored=false;
      bool isStrikeoutRestored=false;
      // Marks are split only on vertical moves. A horizontal shift extends the open underline or
      // strikeout to cover the gap.
      if(shiftY!=0) {
        if(_underlineStarted) {
          isUnderlineRestored=true;
          EndUnderline();
        }
        if(_strikeoutStarted) {
          isStrikeoutRestored=true;
          EndStrikeout();
        }
      }
      _posX+=shiftX;
      _posY+=shiftY;
      // A restarted mark begins at the new position with the current font metrics.
      if(isUnderlineRestored)StartUnderline();
      if(isStrikeoutRestored)StartStrikeout();
    }

    /// <summary>
    /// This method put a text carriage in specified position
    /// </summary>
    /// <param name="x">Position for Ox axis</param>
    /// <param name="y">Position for Oy axis</param>
    public void TextPosition(float x,float y) {
      // Both positions are compared in hundredths, so a move smaller than that keeps the marks
      // running.
      int xx1=Convert.ToInt32(_posX*100);
      int xx2=Convert.ToInt32(x*100);
      int yy1=Convert.ToInt32(_posY*100);
      int yy2=Convert.ToInt32(y*100);
      if(xx1!=xx2||yy1!=yy2) {
        bool isUnderlineRestored=false;
        bool isStrikeoutRestored=false;
        if(_underlineStarted) {
          isUnderlineRestored=true;
          EndUnderline();
        }
        if(_strikeoutStarted) {
          isStrikeoutRestored=true;
          EndStrikeout();
        }
        _posX=x;
        _posY=y;
        if(isUnderlineRestored)StartUnderline();
        if(isStrikeoutRestored)StartStrikeout();
      }
    }

    /// <summary>
    /// This method outs a string to previosly selected position, current font and a needed fill
    /// </summary>
    /// <param name="text">text</param>
    public void DrawString(char[] text) {
      DrawString(_posX,_posY,text,text.Length);
    }

    /// <summary>
    /// This method outs a string to previosly selected position, current font and a needed fill
    /// </summary>
    /// <param name="text">text</param>
    /// <param name="count">Source string characters count</param>
    public void DrawString(char[] text,int count) {
      DrawString(_posX,_posY,text,count);
    }

    /// <summary>
    /// This method outs a string to a specified position, current font and a needed fill
    /// </summary>
    /// <param name="x">Position for Ox axis</param>
    /// <param name="y">Position for Oy axis</param>
    /// <param name="text">text</param>
    public void DrawString(float x,float y,char[] text) {
      DrawString(x,y,text,text.Length);
    }

    /// <summary>
    /// This method outs a string to a specified position, current font and a needed fill
    /// </summary>
    /// <param name="x">Position for Ox axis</param>
    /// <param name="y">Position for Oy axis</param>
    /// <param name="text">text</param>
    /// <param name="count">Source string characters count</param>
    public void DrawString(float x,float y,char[] text,int count) {
      //clean source string
      if(text==null) {
        return;
      }
      int length=text.Length;
      if(length>count) {
        length=count;
      }
      // An empty string, or one starting with a control character, draws nothing and leaves the
      // position where it was.
      if(length==0||text[0]<32) {
        return;
      }
      int pos;
      // Other control characters become spaces in place, so the caller's array is changed.
      for(pos=0;pos<length;pos++) {
        if(text[pos]<32) {
          text[pos]=(char)32;
        }
      }
      //move axis to a text position
      this.TextPosition(x,y);
      //fix this point
      float width=this.StringWidth(text,count);
      _posX=x+width;
      _posY=y;
      /*If the blink area is visible then create him*/
      if(_hyperlinkStarted&&!_hyperlinkPaused) {
        // With negative char spacing the link area is widened by that amount, to cover the last
        // glyph.
        if(this._charSpacing<0) {
          width-=this._charSpacing;
        }
        // The link area height is the full font height, measured down from the text's top.
        this.HyperlinkArea(x,y,width,this._fontHeight);
      }
      //Adjust y-offset for the rest of method
      x=TranslateX(x);
      y=TranslateY(y);
      //update the opacity settings
      UpdateOpacitySettings();
      //selection the needed operator
      _semaphore.Select(_textOperator);
      //line position
      _textOperator.Position(x,y-_fontAscent);
      //fill the path contours
      if(_brushColor!=Color.Transparent) {
        UpdateFillSettings(Target.Text);

        //Depicts each character with word spacing trying
        if(_applyCharSpacing) {
          _textOperator.CharSpacing(_charSpacing);
          _applyCharSpacing=false;
        }
        if(_wordSpacing==0f) {
          _textOperator.OutText(text,length);
        } else {
          // With word spacing set, text is sent in runs that each end with a space. Each run is
          // placed at its own X, with gaps of the measured run width plus _wordSpacing.
          int pos2=0;
          float sw=0;
          char[] chars=new char[length];
          float x2=x,y2=y-_fontAscent;
          for(pos=0;pos<length;pos++) {
            char ch=text[pos];
            chars[pos2]=ch;
            if(ch!=' ')sw+=CharWidth(ch);
            pos2++;
            if(ch==' ') {
              _textOperator.Position(x2,y2);
              _textOperator.OutText(chars,pos2);
              x2+=sw+_wordSpacing;
              sw=0;
              pos2=0;
            }
          }
          // A final run with no trailing space is written at the last computed position.
          if(pos2!=0) {
            _textOperator.Position(x2,y2);
            _textOperator.OutText(chars,pos2);
          }
        }
      }
    }

    /// <summary>
    /// This method outs a text to specified position, current font and a needed fill
    /// </summary>
    /// <param name="text">text</param>
    public void DrawString(string text) {
      // Throws on a null string, because ToCharArray is called before the null check.
      DrawString(_posX,_posY,text.ToCharArray(),text.Length);
    }

    /// <summary>
    /// This method outs a text to a specified position, current font and a needed fill
    /// </summary>
    /// <param name="x">Position for Ox axis</param>
    /// <param name="y">Position for Oy axis</param>
    /// <param name="text">text</param>
    public void DrawString(float x,float y,string text) {
      DrawString(x,y,text.ToCharArray(),text.Length);
    }

    /// <summary>
    /// This method outs a string with optionaly wrapping to left ordinate of the caret position
    /// </summary>
    /// <param name="text">text</param>
    /// <param name="wrap">Wrapping indicatior</param>
    public void DrawString(char[] text,bool wrap) {
      DrawString(_posX,_posY,text,text.Length,wrap);
    }

    /// <summary>
    /// This method outs a string with optionaly wrapping to left ordinate of the caret position
    /// </summary>
    /// <param name="text">text</param>
    /// <param name="count">Count of characters in the source string</param>
    /// <param name="wrap">Wrapping indicatior</param>
    public void DrawString(char[] text,int count,bool wrap) {
      DrawString(_posX,_posY,text,count,wrap);
    }

    /// <summary>
    /// This method outs a string with optionaly wrapping till the left ordinate of the specified position
    /// </summary>
    /// <param name="x">Left ordinate for out line</param>
    /// <param name="y">base line for depicting a string</param>
    /// <param name="text">text</param>
    /// <param name="wrap">Wrapping indicatior</param>
    public void DrawString(float x,float y,char[] text,bool wrap) {
      DrawString(x,y,text,text.Length,wrap);
    }

    /// <summary>
    /// This method outs a string with optionaly wrapping till the left ordinate of the specified position
    /// </summary>
    /// <param name="x">Left ordinate for out line</param>
    /// <param name="y">base line for depicting a string</param>
    /// <param name="text">text</param>
    /// <param name="count">Count of characters in the source string</param>
    /// <param name="wrap">Wrapping indicatior</param>
    public void DrawString(float x,float y,char[] text,int count,bool wrap) {
      //First test for wrapping
      if(text==null) {
        return;
      }
      if(wrap) {
        int length=text.Length;
        if(length>count) {
          length=count;
        }
        char[] chars=new char[length];
        int pos2=0;
        float x2=x,y2=y;
        for(int pos=0;pos<length;pos++) {
          char ch=text[pos];
          // Each CR and each LF moves one font height down without changing X, so a CRLF pair
          // advances two lines.
          if(ch==13||ch==10) {
            if(pos2>0) {
              DrawString(x2,y2,chars,pos2);
            }
            pos2=0;
            // The next line starts at the original x. Empty lines still move down.
            y2+=_fontHeight;
          } else {
            chars[pos2]=ch;
            pos2++;
          }
        }
        if(pos2>0) {
          DrawString(x2,y2,chars,pos2);
        }
      } else {
        DrawString(x,y,text,count);
      }
    }

    /// <summary>
    /// This method outs a string with optionaly wrapping to left ordinate of the caret position
    /// </summary>
    /// <param name="text">text</param>
    /// <param name="wrap">Wrapping indicatior</param>
    public void DrawString(string text,bool wrap) {
      DrawString(_posX,_posY,text.ToCharArray(),text.Length,wrap);
    }

    /// <summary>
    /// This method outs a string with optionaly wrapping till the left ordinate of the specified position
    /// </summary>
    /// <param name="x">Left ordinate for out line</param>
    /// <param name="y">base line for depicting a string</param>
    /// <param name="text">text</param>
    /// <param name="wrap">Wrapping indicatior</param>
    public void DrawString(float x,float y,string text,bool wrap) {
      DrawString(x,y,text.ToCharArray(),text.Length,wrap);
    }

    /// <summary>
    /// This method performs updating tracing parameters for filling out a tracked objects to ideal states
    /// </summary>
    /// <param name="target">Enum-item about exactly object-target (stroke only, fill only or both)</param>
    private void UpdateFillSettings(Target target) {
      float r,g,b;
      // A pattern brush takes priority over a colour, and the colour branch is skipped while a
      // pattern is active.
      if(_brushPattern!=null) {
        // The pattern is compared by reference with the last one written.
        if(_applyFillPattern||_fillPattern!=_brushPattern) {
          switch(target) {
            case Target.Text:
              _textOperator.FillPattern(_brushPattern);
              break;
            case Target.Path:
              _pathOperator.FillPattern(_brushPattern);
              break;
          }
          _fillPattern=_brushPattern;
          _applyFillPattern=false;
        }
      } else if(_applyFillColor||_fillColor!=_brushColor) {
        // Channels are scaled to 0..1. For example, R=255 gives 1 and R=128 gives ≈0.502. Alpha is
        // handled separately as opacity.
        r=((float)_brushColor.R/255);
        g=((float)_brushColor.G/255);
        b=((float)_brushColor.B/255);
        switch(target) {
          case Target.Text:
            _textOperator.FillColor(r,g,b);
            break;
          case Target.Path:
            _pathOperator.FillColor(r,g,b);
            break;
        }
        _fillColor=_brushColor;
        _applyFillColor=false;
      }
      // The fill rule is written to the path operator even for text, ready for the next path.
      if(_alternateFill) {
        _pathOperator.Alternate=true;
      } else {
        _pathOperator.Alternate=false;
      }
    }

    /// <summary>
    /// This method performs updating tracing parameters for filling out a path objects to ideal states
    /// </summary>
    private void UpdateStrokeSettings() {
      float r,g,b;
      // Each stroke setting is written only if it differs from the cache or is marked to be
      // written again. The cache then takes the new value.
      if(_applyStrokeColor||_strokeColor!=_penColor) {
        r=((float)_penColor.R/255);
        g=((float)_penColor.G/255);
        b=((float)_penColor.B/255);
        _pathOperator.StrokeColor(r,g,b);
        _strokeColor=_penColor;
        _applyStrokeColor=false;
      }
      if(_applyStrokeWidth||_strokeWidth!=_penWidth) {
        _pathOperator.LineWidth(_penWidth);
        _strokeWidth=_penWidth;
        _applyStrokeWidth=false;
      }
      if(_applyStrokeCap||_strokeCap!=_penCap) {
        _pathOperator.LineCap(_penCap);
        _strokeCap=_penCap;
        _applyStrokeCap=false;
      }
      if(_applyStrokeMiterLimit||_strokeMiterLimit!=_penMiterLimit) {
        _pathOperator.LineMiterLimit(_penMiterLimit);
        _strokeMiterLimit=_penMiterLimit;
        _applyStrokeMiterLimit=false;
      }
      if(_applyStrokeJoin||_strokeJoin!=_penJoin) {
        _pathOperator.LineJoin(_penJoin);
        _strokeJoin=_penJoin;
        _applyStrokeJoin=false;
      }
      if(_applyStrokePattern||_strokePattern!=_penPattern) {
        _pathOperator.LinePattern(_penPattern);
        _strokePattern=_penPattern;
        _applyStrokePattern=false;
      }
    }

    /// <summary>
    /// This method performs updating opacitu parameters to ideal (warning - calling a standard operator Q causes Acrobat lost all swithed states)
    /// </summary>
    private void UpdateOpacitySettings() {
      if(_strokeOpacity!=_penOpacity||_fillOpacity!=_brushOpacity) {
        _strokeOpacity=_penOpacity;
        _fillOpacity=_brushOpacity;
        ExtGState extGState=_arena.GetExtGState(_strokeOpacity,_fillOpacity);
        if(extGState!=null) {
          _semaphore.Select(_stateOperator);
          _stateOperator.Apply(extGState);
          _semaphore.Select(null);
          // Applying the state object can disturb the font and text matrix, so both are forced to
          // be written again with the next text.
          _textOperator.ForceApplyFont();
          _textOperator.ForceApplyMatrix();
        }
      }
    }

    /// <summary>
    /// This method depicts a stroked rectangle
    /// </summary>
    /// <param name="x">Ox upper-left coordinate</param>
    /// <param name="y">Oy upper-left coordinate</param>
    /// <param name="width">Rectangle width</param>
    /// <param name="height">Rectangle height</param>
    public void DrawRectangle(float x,float y,float width,float height) {
      DrawRectangle(x,y,width,height,PaintMode.Outline);
    }

    /// <summary>
    /// This method depicts a stroked and filled rectangle
    /// </summary>
    /// <param name="x">Ox upper-left coordinate</param>
    /// <param name="y">Oy upper-left coordinate</param>
    /// <param name="width">Rectangle width</param>
    /// <param name="height">Rectangle height</param>
    public void FillRectangle(float x,float y,float width,float height) {
      DrawRectangle(x,y,width,height,PaintMode.Fill);
    }

    /// <summary>
    /// This method defines new clip rectangle
    /// </summary>
    /// <param name="x">Ox upper-left coordinate</param>
    /// <param name="y">Oy upper-left coordinate</param>
    /// <param name="width">Rectangle width</param>
    /// <param name="height">Rectangle height</param>
    public void ClipRectangle(float x,float y,float width,float height) {
      DrawRectangle(x,y,width,height,PaintMode.Clip);
    }

    /// <summary>
    /// This method depicts a rectangle by specified mode
    /// </summary>
    /// <param name="x">Ox upper-left coordinate</param>
    /// <param name="y">Oy upper-left coordinate</param>
    /// <param name="width">Rectangle width</param>
    /// <param name="height">Rectangle height</param>
    /// <param name="mode">Depicting mode (stroke, fill, both, clip)</param>
    public void DrawRectangle(float x,float y,float width,float height,PaintMode mode) {
      // Inside a StartShape block, settings were already applied and painting is left to EndShape,
      // so only the path is added here.
      if(!_shapeStarted) {
        switch(mode) {
          case PaintMode.Fill:
            // Fill needs either a solid colour or a pattern.
            if(_brushColor==Color.Transparent&&_brushPattern==null) {
              return;
            }
            UpdateOpacitySettings();
            _semaphore.Select(_pathOperator);
            UpdateFillSettings(Target.Path);
            break;
          case PaintMode.Outline:
            if(_penColor==Color.Transparent) {
              return;
            }
            UpdateOpacitySettings();
            _semaphore.Select(_pathOperator);
            UpdateStrokeSettings();
            break;
          case PaintMode.StrokeFill:
            // StrokeFill draws if either part is visible, and the part that is not visible is
            // skipped when painting below.
            if(_penColor==Color.Transparent&&_brushColor==Color.Transparent&&_brushPattern==null) {
              return;
            }
            UpdateOpacitySettings();
            _semaphore.Select(_pathOperator);
            UpdateFillSettings(Target.Path);
            UpdateStrokeSettings();
            break;
          case PaintMode.Clip:
            // Clip needs no colour, opacity or line settings.
            _semaphore.Select(_pathOperator);
            break;
        }
      }
      x=TranslateX(x);
      y=TranslateY(y);
      float x1=x;
      float y1=y;
      float x2=x1+width;
      // After the flip, the bottom edge lies height below the top in output units.
      float y2=y1-height;
      _pathOperator.MoveTo(x1,y1);
      _pathOperator.LineTo(x2,y1);
      _pathOperator.LineTo(x2,y2);
      _pathOperator.LineTo(x1,y2);
      _pathOperator.ClosePath();
      if(!_shapeStarted) {
        switch(mode) {
          case PaintMode.Fill:
            _pathOperator.Fill=true;
            break;
          case PaintMode.Outline:
            _pathOperator.Stroke=true;
            break;
          case PaintMode.StrokeFill:
            // These checks read the cached fill and stroke, already updated above, to pick the
            // paint operations.
            if(_fillColor!=Color.Transparent||_fillPattern!=null) {
              _pathOperator.Fill=true;
            }
            if(_strokeColor!=Color.Transparent) {
              _pathOperator.Stroke=true;
            }
            break;
          case PaintMode.Clip:
            _pathOperator.Clip=true;
            break;
        }
        _pathOperator.OutPath();
        _semaphore.Select(null);
        /*Not sure if this is the best way of fixing the border problem*/
        _textOperator.ForceApplyMatrix();
      }
    }

    /// <summary>
    /// This method depicts a stroked round-corners rectangle
    /// </summary>
    /// <param name="x">Ox upper-left coordinate</param>
    /// <param name="y">Oy upper-left coordinate</param>
    /// <param name="width">Rectangle width</param>
    /// <param name="height">Rectangle height</param>
    /// <param name="ew">Width of the elipse-shaped corners</param>
    /// <param name="eh">Height of the elipse-shaped corners</param>
    public void DrawRoundRect(float x,float y,float width,float height,float ew,float eh) {
      DrawRoundRect(x,y,width,height,ew,eh,PaintMode.Outline);
    }

    /// <summary>
    /// This method depicts a stroked and filled round-corners rectangle
    /// </summary>
    /// <param name="x">Ox upper-left coordinate</param>
    /// <param name="y">Oy upper-left coordinate</param>
    /// <param name="width">Rectangle width</param>
    /// <param name="height">Rectangle height</param>
    /// <param name="ew">Width of the elipse-shaped corners</param>
    /// <param name="eh">Height of the elipse-shaped corners</param>
    public void FillRoundRect(float x,float y,float width,float height,float ew,float eh) {
      DrawRoundRect(x,y,width,height,ew,eh,PaintMode.Fill);
    }

    /// <summary>
    /// This method defines new clip round-corners rectangle
    /// </summary>
    /// <param name="x">Ox upper-left coordinate</param>
    /// <param name="y">Oy upper-left coordinate</param>
    /// <param name="width">Rectangle width</param>
    /// <param name="height">Rectangle height</param>
    /// <param name="ew">Width of the elipse-shaped corners</param>
    /// <param name="eh">Height of the elipse-shaped corners</param>
    public void ClipRoundRect(float x,float y,float width,float height,float ew,float eh) {
      DrawRoundRect(x,y,width,height,ew,eh,PaintMode.Clip);
    }

    /// <summary>
    /// This method depicts a rectangle by specified mode
    /// </summary>
    /// <param name="x">Ox upper-left coordinate</param>
    /// <param name="y">Oy upper-left coordinate</param>
    /// <param name="width">Rectangle width</param>
    /// <param name="height">Rectangle height</param>
    /// <param name="ew">Width of the elipse-shaped corners</param>
    /// <param name="eh">Height of the elipse-shaped corners</param>
    /// <param name="mode">Depicting mode (stroke, fill, both, clip)</param>
    public void DrawRoundRect(float x,float y,float width,float height,float ew,float eh,PaintMode mode) {
      if(!_shapeStarted) {
        switch(mode) {
          case PaintMode.Fill:
            if(_brushColor==Color.Transparent&&_brushPattern==null) {
              return;
            }
            UpdateOpacitySettings();
            _semaphore.Select(_pathOperator);
            UpdateFillSettings(Target.Path);
            break;
          case PaintMode.Outline:
            if(_penColor==Color.Transparent) {
              return;
            }
            UpdateOpacitySettings();
            _semaphore.Select(_pathOperator);
            UpdateStrokeSettings();
            break;
          case PaintMode.StrokeFill:
            if(_penColor==Color.Transparent&&_brushColor==Color.Transparent&&_brushPattern==null) {
              return;
            }
            UpdateOpacitySettings();
            _semaphore.Select(_pathOperator);
            UpdateFillSettings(Target.Path);
            UpdateStrokeSettings();
            break;
          case PaintMode.Clip:
            _semaphore.Select(_pathOperator);
            break;
        }
      }
      x=TranslateX(x);
      y=TranslateY(y);
      // Corners use half the given ellipse size as their radii. For example, ew=20 rounds 10 units
      // in from each side.
      float hw=ew/2;
      float hh=eh/2;
      float X1=x+hw;
      float Y1=y;
      float X2=x+width-hw;
      float Y2=y;
      float X3=x+width;
      float Y3=y-hh;
      float X4=x+width;
      float Y4=y-height+hh;
      float X5=x+width-hw;
      float Y5=y-height;
      float X6=x+hw;
      float Y6=y-height;
      float X7=x;
      float Y7=y-height+hh;
      float X8=x;
      float Y8=y-hh;
      float c1x,c1y,a1x,a1y,c2x,c2y,a2x,a2y,c3x,c3y,a3x,a3y,c4x,c4y,a4x,a4y;
      //1 quarter
      float ang1=0;
      float ang2=(float)(Math.PI/2);
      float sin1=(float)Math.Sin(ang1);
      float cos1=(float)Math.Cos(ang1);
      float sin2=(float)Math.Sin(ang2);
      float cos2=(float)Math.Cos(ang2);
      // k = 4(1−cos(θ/2))/(3 sin(θ/2)) is the Bézier handle length for an arc of angle θ. For
      // θ=90° it is ≈0.5523.
      float k=4*(float)(1-Math.Cos((ang2-ang1)/2))/(float)(Math.Sin((ang2-ang1)/2))/3;
      c1x=hw*(cos2+k*sin2);
      c1y=hh*(sin2-k*cos2);
      a1x=hw*(cos1-k*sin1);
      a1y=hh*(sin1+k*cos1);
      // Each corner's control points are offsets from a corner centre, which is the inner point
      // where its straight edges meet.
      c1x=c1x+X2;
      c1y=c1y+Y3;
      a1x=a1x+X2;
      a1y=a1y+Y3;
      //2 quarter
      ang1=(float)(Math.PI*3/2);
      ang2=(float)(2*Math.PI);
      sin1=(float)Math.Sin(ang1);
      cos1=(float)Math.Cos(ang1);
      sin2=(float)Math.Sin(ang2);
      cos2=(float)Math.Cos(ang2);
      k=4*(float)(1-Math.Cos((ang2-ang1)/2))/(float)(Math.Sin((ang2-ang1)/2))/3;
      c2x=hw*(cos2+k*sin2);
      c2y=hh*(sin2-k*cos2);
      a2x=hw*(cos1-k*sin1);
      a2y=hh*(sin1+k*cos1);
      c2x=c2x+X5;
      c2y=c2y+Y4;
      a2x=a2x+X5;
      a2y=a2y+Y4;
      //3 quarter
      ang1=(float)Math.PI;
      ang2=(float)(Math.PI*3/2);
      sin1=(float)Math.Sin(ang1);
      cos1=(float)Math.Cos(ang1);
      sin2=(float)Math.Sin(ang2);
      cos2=(float)Math.Cos(ang2);
      k=4*(float)(1-Math.Cos((ang2-ang1)/2))/(float)(Math.Sin((ang2-ang1)/2))/3;
      c3x=hw*(cos2+k*sin2);
      c3y=hh*(sin2-k*cos2);
      a3x=hw*(cos1-k*sin1);
      a3y=hh*(sin1+k*cos1);
      c3x=c3x+X6;
      c3y=c3y+Y7;
      a3x=a3x+X6;
      a3y=a3y+Y7;
      //4 quarter
      ang1=(float)(Math.PI/2);
      ang2=(float)Math.PI;
      sin1=(float)Math.Sin(ang1);
      cos1=(float)Math.Cos(ang1);
      sin2=(float)Math.Sin(ang2);
      cos2=(float)Math.Cos(ang2);
      k=4*(float)(1-Math.Cos((ang2-ang1)/2))/(float)(Math.Sin((ang2-ang1)/2))/3;
      c4x=hw*(cos2+k*sin2);
      c4y=hh*(sin2-k*cos2);
      a4x=hw*(cos1-k*sin1);
      a4y=hh*(sin1+k*cos1);
      c4x=c4x+X1;
      c4y=c4y+Y8;
      a4x=a4x+X1;
      a4y=a4y+Y8;
      //Shape
      _pathOperator.MoveTo(X1,Y1);
      _pathOperator.LineTo(X2,Y2);
      _pathOperator.CurveTo(c1x,c1y,a1x,a1y,X3,Y3);
      _pathOperator.LineTo(X4,Y4);
      _pathOperator.CurveTo(c2x,c2y,a2x,a2y,X5,Y5);
      _pathOperator.LineTo(X6,Y6);
      _pathOperator.CurveTo(c3x,c3y,a3x,a3y,X7,Y7);
      _pathOperator.LineTo(X8,Y8);
      _pathOperator.CurveTo(c4x,c4y,a4x,a4y,X1,Y1);
      _pathOperator.ClosePath();
      if(!_shapeStarted) {
        //Rendering
        switch(mode) {
          case PaintMode.Fill:
            _pathOperator.Fill=true;
            break;
          case PaintMode.Outline:
            _pathOperator.Stroke=true;
            break;
          case PaintMode.StrokeFill:
            if(_fillColor!=Color.Transparent||_fillPattern!=null) {
              _pathOperator.Fill=true;
            }
            if(_strokeColor!=Color.Transparent) {
              _pathOperator.Stroke=true;
            }
            break;
          case PaintMode.Clip:
            _pathOperator.Clip=true;
            break;
        }
        _pathOperator.OutPath();
        _semaphore.Select(null);
        /*Not sure if this is the best way of fixing the border problem*/
        _textOperator.ForceApplyMatrix();
      }
    }

    /// <summary>
    /// This method depicts a line
    /// </summary>
    /// <param name="x1">Ox first point</param>
    /// <param name="y1">Oy first point</param>
    /// <param name="x2">Ox second point</param>
    /// <param name="y2">Oy second point</param>
    public void DrawLine(float x1,float y1,float x2,float y2) {
      if(!_shapeStarted) {
        if(_penColor==Color.Transparent) {
          return;
        }
        UpdateOpacitySettings();
        _semaphore.Select(_pathOperator);
        UpdateStrokeSettings();
      }
      x1=TranslateX(x1);
      y1=TranslateY(y1);
      x2=TranslateX(x2);
      y2=TranslateY(y2);
      float X1=x1;
      float Y1=y1;
      float X2=x2;
      float Y2=y2;
      _pathOperator.MoveTo(X1,Y1);
      _pathOperator.LineTo(X2,Y2);
      if(!_shapeStarted) {
        _pathOperator.Stroke=true;
        _pathOperator.OutPath();
        _semaphore.Select(null);
        /*Not sure if this is the best way of fixing the border problem*/
        _textOperator.ForceApplyMatrix();
      }
    }

    /// <summary>
    /// This method depicts polyline
    /// </summary>
    /// <param name="points">Array of points</param>
    public void DrawLines(PointF[] points) {
      if(points==null||points.Length<2) {
        return;
      }
      if(!_shapeStarted) {
        if(_penColor==Color.Transparent) {
          return;
        }
        UpdateOpacitySettings();
        _semaphore.Select(_pathOperator);
        UpdateStrokeSettings();
      }
      float newX=TranslateX(points[0].X);
      float newY=TranslateY(points[0].Y);
      // The first point moves the pen, and each further point adds a straight segment. The
      // polyline is never closed.
      _pathOperator.MoveTo(newX,newY);
      for(int pos=1,pos_max=points.Length;pos<pos_max;pos++) {
        newX=TranslateX(points[pos].X);
        newY=TranslateY(points[pos].Y);
        _pathOperator.LineTo(newX,newY);
      }
      if(!_shapeStarted) {
        _pathOperator.Stroke=true;
        _pathOperator.OutPath();
        _semaphore.Select(null);
        /*Not sure if this is the best way of fixing the border problem*/
        _textOperator.ForceApplyMatrix();
      }
    }

    /// <summary>
    /// This method depicts contour of a polygone
    /// </summary>
    /// <param name="points">Array of points</param>
    public void DrawPolygon(PointF[] points) {
      DrawPolygon(points,PaintMode.Outline);
    }

    /// <summary>
    /// This method depicts stroked and filled contour of a polygone
    /// </summary>
    /// <param name="points">Array of points</param>
    public void FillPolygon(PointF[] points) {
      DrawPolygon(points,PaintMode.Fill);
    }

    /// <summary>
    /// This method applies a polygon contour as clip region 
    /// </summary>
    /// <param name="points">Array of points</param>
    public void ClipPolygon(PointF[] points) {
      DrawPolygon(points,PaintMode.Clip);
    }

    /// <summary>
    /// This method depicts contour of a polygone
    /// </summary>
    /// <param name="points">Array of points</param>
    /// <param name="mode">Depicting mode (stroke, fill, both, clip)</param>
    public void DrawPolygon(PointF[] points,PaintMode mode) {
      // Fewer than three points cannot enclose an area, so nothing is drawn.
      if(points==null||points.Length<3) {
        return;
      }
      if(!_shapeStarted) {
        switch(mode) {
          case PaintMode.Fill:
            if(_brushColor==Color.Transparent&&_brushPattern==null) {
              return;
            }
            UpdateOpacitySettings();
            _semaphore.Select(_pathOperator);
            UpdateFillSettings(Target.Path);
            break;
          case PaintMode.Outline:
            if(_penColor==Color.Transparent) {
              return;
            }
            UpdateOpacitySettings();
            _semaphore.Select(_pathOperator);
            UpdateStrokeSettings();
            break;
          case PaintMode.StrokeFill:
            if(_penColor==Color.Transparent&&_brushColor==Color.Transparent&&_brushPattern==null) {
              return;
            }
            UpdateOpacitySettings();
            _semaphore.Select(_pathOperator);
            UpdateFillSettings(Target.Path);
            UpdateStrokeSettings();
            break;
          case PaintMode.Clip:
            _semaphore.Select(_pathOperator);
            break;
        }
      }
      float x1=TranslateX(points[0].X);
      float y1=TranslateY(points[0].Y);
      _pathOperator.MoveTo(x1,y1);
      for(int pos=1,pos_max=points.Length;pos<pos_max;pos++) {
        float x2=TranslateX(points[pos].X);
        float y2=TranslateY(points[pos].Y);
        _pathOperator.LineTo(x2,y2);
      }
      _pathOperator.ClosePath();
      if(!_shapeStarted) {
        switch(mode) {
          case PaintMode.Fill:
            _pathOperator.Fill=true;
            break;
          case PaintMode.Outline:
            _pathOperator.Stroke=true;
            break;
          case PaintMode.StrokeFill:
            if(_fillColor!=Color.Transparent||_fillPattern!=null) {
              _pathOperator.Fill=true;
            }
            if(_strokeColor!=Color.Transparent) {
              _pathOperator.Stroke=true;
            }
            break;
          case PaintMode.Clip:
            _pathOperator.Clip=true;
            break;
        }
        _pathOperator.OutPath();
        _semaphore.Select(null);
        /*Not sure if this is the best way of fixing the border problem*/
        _textOperator.ForceApplyMatrix();
      }
    }

    /// <summary>
    /// This method depicts stroked ellipse or circle
    /// </summary>
    /// <param name="x">Ox most-left point</param>
    /// <param name="y">Oy upper-left point</param>
    /// <param name="width">Ellipse width</param>
    /// <param name="height">Ellipse weight</param>
    public void DrawEllipse(float x,float y,float width,float height) {
      DrawEllipse(x,y,width,height,PaintMode.Outline);
    }

    /// <summary>
    /// This method depicts stroked and filled ellipse or circle
    /// </summary>
    /// <param name="x">Ox most-left point</param>
    /// <param name="y">Oy upper-left point</param>
    /// <param name="width">Ellipse width</param>
    /// <param name="height">Ellipse weight</param>
    public void FillEllipse(float x,float y,float width,float height) {
      DrawEllipse(x,y,width,height,PaintMode.Fill);
    }

    /// <summary>
    /// This method defines new clip elipse or circle
    /// </summary>
    /// <param name="x">Ox most-left point</param>
    /// <param name="y">Oy upper-left point</param>
    /// <param name="width">Ellipse width</param>
    /// <param name="height">Ellipse weight</param>
    public void ClipEllipse(float x,float y,float width,float height) {
      DrawEllipse(x,y,width,height,PaintMode.Clip);
    }

    /// <summary>
    /// This method depicts ellipse or circle by specified mode
    /// </summary>
    /// <param name="x">Ox most-left point</param>
    /// <param name="y">Oy upper-left point</param>
    /// <param name="width">Ellipse width</param>
    /// <param name="height">Ellipse weight</param>
    /// <param name="mode">Depicting mode (stroke, fill, both, clip)</param>
    public void DrawEllipse(float x,float y,float width,float height,PaintMode mode) {
      if(!_shapeStarted) {
        switch(mode) {
          case PaintMode.Fill:
            if(_brushColor==Color.Transparent&&_brushPattern==null) {
              return;
            }
            UpdateOpacitySettings();
            _semaphore.Select(_pathOperator);
            UpdateFillSettings(Target.Path);
            break;
          case PaintMode.Outline:
            if(_penColor==Color.Transparent) {
              return;
            }
            UpdateOpacitySettings();
            _semaphore.Select(_pathOperator);
            UpdateStrokeSettings();
            break;
          case PaintMode.StrokeFill:
            if(_penColor==Color.Transparent&&_brushColor==Color.Transparent&&_brushPattern==null) {
              return;
            }
            UpdateOpacitySettings();
            _semaphore.Select(_pathOperator);
            UpdateFillSettings(Target.Path);
            UpdateStrokeSettings();
            break;
          case PaintMode.Clip:
            _semaphore.Select(_pathOperator);
            break;
        }
      }
      x=TranslateX(x);
      y=TranslateY(y);
      float A=width/2;
      float B=height/2;
      // (C,D) is the centre in output coordinates, found from the top-left corner and the half
      // axes.
      float C=x+A;
      float D=y-B;
      float angle;
      float angle1;
      float angle2;
      bool isFirstPoint=true;
      // Four curves of 90° each approximate the ellipse. Angles increase counter-clockwise on the
      // upward output axis.
      for(angle=0;angle<360;angle+=90) {//four arc for four quarters of ellipse
        if(360-angle<90) {
          angle1=angle;
          angle2=360;
        } else {
          angle1=angle;
          angle2=angle1+90;
        }
        angle1=(float)(angle1*Math.PI/180);//Deg to Rad
        angle2=(float)(angle2*Math.PI/180);//Deg to Rad
        float sin1=(float)Math.Sin(angle1);
        float cos1=(float)Math.Cos(angle1);
        float sin2=(float)Math.Sin(angle2);
        float cos2=(float)Math.Cos(angle2);
        float k=4*(float)(1-Math.Cos((angle2-angle1)/2))/(float)(Math.Sin((angle2-angle1)/2))/3;
        // P1 and P4 are the arc ends. P2 and P3 are those ends pushed k times the radius along
        // their tangents.
        float P1X=A*cos1+C;
        float P1Y=B*sin1+D;
        float P2X=A*(cos1-k*sin1)+C;
        float P2Y=B*(sin1+k*cos1)+D;
        float P3X=A*(cos2+k*sin2)+C;
        float P3Y=B*(sin2-k*cos2)+D;
        float P4X=A*cos2+C;
        float P4Y=B*sin2+D;
        //1st or not
        if(isFirstPoint) {
          isFirstPoint=false;
          _pathOperator.MoveTo(P1X,P1Y);
        }
        //Draw
        _pathOperator.CurveTo(P2X,P2Y,P3X,P3Y,P4X,P4Y);
      }
      _pathOperator.ClosePath();
      if(!_shapeStarted) {
        switch(mode) {
          case PaintMode.Fill:
            _pathOperator.Fill=true;
            break;
          case PaintMode.Outline:
            _pathOperator.Stroke=true;
            break;
          case PaintMode.StrokeFill:
            if(_fillColor!=Color.Transparent||_fillPattern!=null) {
              _pathOperator.Fill=true;
            }
            if(_strokeColor!=Color.Transparent) {
              _pathOperator.Stroke=true;
            }
            break;
          case PaintMode.Clip:
            _pathOperator.Clip=true;
            break;
        }
        _pathOperator.OutPath();
        _semaphore.Select(null);
        /*Not sure if this is the best way of fixing the border problem*/
        _textOperator.ForceApplyMatrix();
      }
    }

    /// <summary>
    /// This method depicts a stroked arc
    /// </summary>
    /// <param name="x">X coordinate of arc center</param>
    /// <param name="y">Y coordinate of arc center</param>
    /// <param name="width">Width of arc</param>
    /// <param name="height">Height of arc</param>
    /// <param name="startAngle">Start sector angle</param>
    /// <param name="endAngle">Stop sector angle</param>
    public void DrawArc(float x,float y,float width,float height,float startAngle,float endAngle) {
      DrawArc(x,y,width,height,startAngle,endAngle,PaintMode.Outline);
    }

    /// <summary>
    /// This method depicts a stroked and filled arc
    /// </summary>
    /// <param name="x">X coordinate of arc center</param>
    /// <param name="y">Y coordinate of arc center</param>
    /// <param name="width">Width of arc</param>
    /// <param name="height">Height of arc</param>
    /// <param name="startAngle">Start sector angle</param>
    /// <param name="endAngle">Stop sector angle</param>
    public void FillArc(float x,float y,float width,float height,float startAngle,float endAngle) {
      DrawArc(x,y,width,height,startAngle,endAngle,PaintMode.Fill);
    }

    /// <summary>
    /// This method defines new clip arc
    /// </summary>
    /// <param name="x">X coordinate of arc center</param>
    /// <param name="y">Y coordinate of arc center</param>
    /// <param name="width">Width of arc</param>
    /// <param name="height">Height of arc</param>
    /// <param name="startAngle">Start sector angle</param>
    /// <param name="endAngle">Stop sector angle</param>
    public void ClipArc(float x,float y,float width,float height,float startAngle,float endAngle) {
      DrawArc(x,y,width,height,startAngle,endAngle,PaintMode.Clip);
    }

    /// <summary>
    /// This method depicts an arc
    /// </summary>
    /// <param name="x">X coordinate of arc center</param>
    /// <param name="y">Y coordinate of arc center</param>
    /// <param name="width">Width of arc</param>
    /// <param name="height">Height of arc</param>
    /// <param name="startAngle">Start sector angle</param>
    /// <param name="endAngle">Stop sector angle</param>
    /// <param name="mode">Depicting mode (stroke, fill, both, clip)</param>
    public void DrawArc(float x,float y,float width,float height,float startAngle,float endAngle,PaintMode mode) {
      if(!_shapeStarted) {
        switch(mode) {
          case PaintMode.Fill:
            if(_brushColor==Color.Transparent&&_brushPattern==null) {
              return;
            }
            UpdateOpacitySettings();
            _semaphore.Select(_pathOperator);
            UpdateFillSettings(Target.Path);
            break;
          case PaintMode.Outline:
            if(_penColor==Color.Transparent) {
              return;
            }
            UpdateOpacitySettings();
            _semaphore.Select(_pathOperator);
            UpdateStrokeSettings();
            break;
          case PaintMode.StrokeFill:
            if(_penColor==Color.Transparent&&_brushColor==Color.Transparent&&_brushPattern==null) {
              return;
            }
            UpdateOpacitySettings();
            _semaphore.Select(_pathOperator);
            UpdateFillSettings(Target.Path);
            UpdateStrokeSettings();
            break;
          case PaintMode.Clip:
            _semaphore.Select(_pathOperator);
            break;
        }
      }
      //preprocessing
      while(endAngle<startAngle) {
        endAngle+=360;
      }
      // A zero sweep draws nothing. Settings may already have been written above.
      if(startAngle==endAngle) {
        return;
      }
      x=TranslateX(x);
      y=TranslateY(y);
      float A=width/2;
      float B=height/2;
      float C=x+A;
      float D=y-B;
      //move start
      if(mode!=PaintMode.Outline) {
        _pathOperator.MoveTo(C,D);
      }
      //bc, cd, de
      float angle;
      float angle1;
      float angle2;
      bool isFirstPoint=true;
      // The sweep is split into curves of at most 90°. For example, 0 to 200 gives 90, 90 and 20.
      for(angle=startAngle;angle<endAngle;angle+=90) {//four arc for four quarters of ellipse
        if(endAngle-angle<90) {
          angle1=angle;
          angle2=endAngle;
        } else {
          angle1=angle;
          angle2=angle1+90;
        }
        angle1=(float)(angle1*Math.PI/180);//Deg to Rad
        angle2=(float)(angle2*Math.PI/180);//Deg to Rad
        float sin1=(float)Math.Sin(angle1);
        float cos1=(float)Math.Cos(angle1);
        float sin2=(float)Math.Sin(angle2);
        float cos2=(float)Math.Cos(angle2);
        float k=4*(float)(1-Math.Cos((angle2-angle1)/2))/(float)(Math.Sin((angle2-angle1)/2))/3;
        float P1X=A*cos1+C;
        float P1Y=B*sin1+D;
        float P2X=A*(cos1-k*sin1)+C;
        float P2Y=B*(sin1+k*cos1)+D;
        float P3X=A*(cos2+k*sin2)+C;
        float P3Y=B*(sin2-k*cos2)+D;
        float P4X=A*cos2+C;
        float P4Y=B*sin2+D;
        //1st or not
        if(isFirstPoint) {
          isFirstPoint=false;
          if(mode==PaintMode.Outline) {
            _pathOperator.MoveTo(P1X,P1Y);
          } else {
            _pathOperator.LineTo(P1X,P1Y);
          }
        }
        //Draw
        _pathOperator.CurveTo(P2X,P2Y,P3X,P3Y,P4X,P4Y);
      }
      if(!_shapeStarted) {
        switch(mode) {
          case PaintMode.Fill:
            // Only closed modes add the closing segment. An outline arc stays open.
            _pathOperator.ClosePath();
            _pathOperator.Fill=true;
            break;
          case PaintMode.Outline:
            _pathOperator.Stroke=true;
            break;
          case PaintMode.StrokeFill:
            _pathOperator.ClosePath();
            if(_fillColor!=Color.Transparent||_fillPattern!=null) {
              _pathOperator.Fill=true;
            }
            if(_strokeColor!=Color.Transparent) {
              _pathOperator.Stroke=true;
            }
            break;
          case PaintMode.Clip:
            _pathOperator.ClosePath();
            _pathOperator.Clip=true;
            break;
        }
        _pathOperator.OutPath();
        _semaphore.Select(null);
        /*Not sure if this is the best way of fixing the border problem*/
        _textOperator.ForceApplyMatrix();
      }
    }

    /// <summary>
    /// This method depicts a stroked pie
    /// </summary>
    /// <param name="x">X coordinate of pie center</param>
    /// <param name="y">Y coordinate of pie center</param>
    /// <param name="width">Width of pie</param>
    /// <param name="height">Height of pie</param>
    /// <param name="startAngle">Start sector angle</param>
    /// <param name="endAngle">Stop sector angle</param>
    public void DrawPie(float x,float y,float width,float height,float startAngle,float endAngle) {
      DrawPie(x,y,width,height,startAngle,endAngle,PaintMode.Outline);
    }

    /// <summary>
    /// This method depicts a stroked and filled pie
    /// </summary>
    /// <param name="x">X coordinate of pie center</param>
    /// <param name="y">Y coordinate of pie center</param>
    /// <param name="width">Width of pie</param>
    /// <param name="height">Height of pie</param>
    /// <param name="startAngle">Start sector angle</param>
    /// <param name="endAngle">Stop sector angle</param>
    public void FillPie(float x,float y,float width,float height,float startAngle,float endAngle) {
      DrawPie(x,y,width,height,startAngle,endAngle,PaintMode.Fill);
    }

    /// <summary>
    /// This method defines new clip pie
    /// </summary>
    /// <param name="x">X coordinate of pie center</param>
    /// <param name="y">Y coordinate of pie center</param>
    /// <param name="width">Width of pie</param>
    /// <param name="height">Height of pie</param>
    /// <param name="startAngle">Start sector angle</param>
    /// <param name="endAngle">Stop sector angle</param>
    public void ClipPie(float x,float y,float width,float height,float startAngle,float endAngle) {
      DrawPie(x,y,width,height,startAngle,endAngle,PaintMode.Clip);
    }

    /// <summary>
    /// This method depicts a pie, specified by the center-based arc
    /// </summary>
    /// <param name="x">X coordinate of pie center</param>
    /// <param name="y">Y coordinate of pie center</param>
    /// <param name="width">Width of pie</param>
    /// <param name="height">Height of pie</param>
    /// <param name="startAngle">Start sector angle</param>
    /// <param name="endAngle">Stop sector angle</param>
    /// <param name="mode">Depicting mode (stroke, fill, both, clip)</param>
    public void DrawPie(float x,float y,float width,float height,float startAngle,float endAngle,PaintMode mode) {
      if(!_shapeStarted) {
        switch(mode) {
          case PaintMode.Fill:
            if(_brushColor==Color.Transparent&&_brushPattern==null) {
              return;
            }
            UpdateOpacitySettings();
            _semaphore.Select(_pathOperator);
            UpdateFillSettings(Target.Path);
            break;
          case PaintMode.Outline:
            if(_penColor==Color.Transparent) {
              return;
            }
            UpdateOpacitySettings();
            _semaphore.Select(_pathOperator);
            UpdateStrokeSettings();
            break;
          case PaintMode.StrokeFill:
            if(_penColor==Color.Transparent&&_brushColor==Color.Transparent&&_brushPattern==null) {
              return;
            }
            UpdateOpacitySettings();
            _semaphore.Select(_pathOperator);
            UpdateFillSettings(Target.Path);
            UpdateStrokeSettings();
            break;
          case PaintMode.Clip:
            _semaphore.Select(_pathOperator);
            break;
        }
      }
      //preprocessing
      while(endAngle<startAngle) {
        endAngle+=360;
      }
      if(startAngle==endAngle) {
        return;
      }
      x=TranslateX(x);
      y=TranslateY(y);
      float A=width/2;
      float B=height/2;
      float C=x+A;
      float D=y-B;
      //move start
      _pathOperator.MoveTo(C,D);
      //bc, cd, de
      float angle;
      float angle1;
      float angle2;
      bool isFirstPoint=true;
      for(angle=startAngle;angle<endAngle;angle+=90) {//four arc for four quarters of ellipse
        if(endAngle-angle<90) {
          angle1=angle;
          angle2=endAngle;
        } else {
          angle1=angle;
          angle2=angle1+90;
        }
        angle1=(float)(angle1*Math.PI/180);//Deg to Rad
        angle2=(float)(angle2*Math.PI/180);//Deg to Rad
        float sin1=(float)Math.Sin(angle1);
        float cos1=(float)Math.Cos(angle1);
        float sin2=(float)Math.Sin(angle2);
        float cos2=(float)Math.Cos(angle2);
        float k=4*(float)(1-Math.Cos((angle2-angle1)/2))/(float)(Math.Sin((angle2-angle1)/2))/3;
        float P1X=A*cos1+C;
        float P1Y=B*sin1+D;
        float P2X=A*(cos1-k*sin1)+C;
        float P2Y=B*(sin1+k*cos1)+D;
        float P3X=A*(cos2+k*sin2)+C;
        float P3Y=B*(sin2-k*cos2)+D;
        float P4X=A*cos2+C;
        float P4Y=B*sin2+D;
        //1st or not
        if(isFirstPoint) {
          isFirstPoint=false;
          _pathOperator.LineTo(P1X,P1Y);
        }
        //Draw
        _pathOperator.CurveTo(P2X,P2Y,P3X,P3Y,P4X,P4Y);
      }
      _pathOperator.ClosePath();
      if(!_shapeStarted) {
        switch(mode) {
          case PaintMode.Fill:
            _pathOperator.Fill=true;
            break;
          case PaintMode.Outline:
            _pathOperator.Stroke=true;
            break;
          case PaintMode.StrokeFill:
            if(_fillColor!=Color.Transparent||_fillPattern!=null) {
              _pathOperator.Fill=true;
            }
            if(_strokeColor!=Color.Transparent) {
              _pathOperator.Stroke=true;
            }
            break;
          case PaintMode.Clip:
            _pathOperator.Clip=true;
            break;
        }
        _pathOperator.OutPath();
        _semaphore.Select(null);
        /*Not sure if this is the best way of fixing the border problem*/
        _textOperator.ForceApplyMatrix();
      }
    }

    /// <summary>
    /// This method depicts a stroked arc, ending at the endpoints of the arc
    /// </summary>
    /// <param name="x">X coordinate of chord center</param>
    /// <param name="y">Y coordinate of chord center</param>
    /// <param name="width">Width of chord</param>
    /// <param name="height">Height of chord</param>
    /// <param name="startAngle">Start sector angle</param>
    /// <param name="endAngle">Stop sector angle</param>
    public void DrawChord(float x,float y,float width,float height,float startAngle,float endAngle) {
      DrawChord(x,y,width,height,startAngle,endAngle,PaintMode.Outline);
    }

    /// <summary>
    /// This method depicts a stroked and filled arc, ending at the endpoints of the arc
    /// </summary>
    /// <param name="x">X coordinate of chord center</param>
    /// <param name="y">Y coordinate of chord center</param>
    /// <param name="width">Width of chord</param>
    /// <param name="height">Height of chord</param>
    /// <param name="startAngle">Start sector angle</param>
    /// <param name="endAngle">Stop sector angle</param>
    public void FillChord(float x,float y,float width,float height,float startAngle,float endAngle) {
      DrawChord(x,y,width,height,startAngle,endAngle,PaintMode.Fill);
    }

    /// <summary>
    /// This method defines new clip chord
    /// </summary>
    /// <param name="x">X coordinate of chord center</param>
    /// <param name="y">Y coordinate of chord center</param>
    /// <param name="width">Width of chord</param>
    /// <param name="height">Height of chord</param>
    /// <param name="startAngle">Start sector angle</param>
    /// <param name="endAngle">Stop sector angle</param>
    public void ClipChord(float x,float y,float width,float height,float startAngle,float endAngle) {
      DrawChord(x,y,width,height,startAngle,endAngle,PaintMode.Clip);
    }

    /// <summary>
    /// This method depicts an arc, ending at the endpoints of the arc
    /// </summary>
    /// <param name="x">X coordinate of chord center</param>
    /// <param name="y">Y coordinate of chord center</param>
    /// <param name="width">Width of chord</param>
    /// <param name="height">Height of chord</param>
    /// <param name="startAngle">Start sector angle</param>
    /// <param name="endAngle">Stop sector angle</param>
    /// <param name="mode">Depicting mode (stroke, fill, both, clip)</param>
    public void DrawChord(float x,float y,float width,float height,float startAngle,float endAngle,PaintMode mode) {
      if(!_shapeStarted) {
        switch(mode) {
          case PaintMode.Fill:
            if(_brushColor==Color.Transparent&&_brushPattern==null) {
              return;
            }
            UpdateOpacitySettings();
            _semaphore.Select(_pathOperator);
            UpdateFillSettings(Target.Path);
            break;
          case PaintMode.Outline:
            if(_penColor==Color.Transparent) {
              return;
            }
            UpdateOpacitySettings();
            _semaphore.Select(_pathOperator);
            UpdateStrokeSettings();
            break;
          case PaintMode.StrokeFill:
            if(_penColor==Color.Transparent&&_brushColor==Color.Transparent&&_brushPattern==null) {
              return;
            }
            UpdateOpacitySettings();
            _semaphore.Select(_pathOperator);
            UpdateFillSettings(Target.Path);
            UpdateStrokeSettings();
            break;
          case PaintMode.Clip:
            _semaphore.Select(_pathOperator);
            break;
        }
      }
      //preprocessing
      while(endAngle<startAngle) {
        endAngle+=360;
      }
      if(startAngle==endAngle) {
        return;
      }
      x=TranslateX(x);
      y=TranslateY(y);
      float A=width/2;
      float B=height/2;
      float C=x+A;
      float D=y-B;
      //bc, cd, de
      float angle;
      float angle1;
      float angle2;
      bool isFirstPoint=true;
      // No centre point is used, so the close joins the two arc ends with a straight chord.
      for(angle=startAngle;angle<endAngle;angle+=90) {//four arc for four quarters of ellipse
        if(endAngle-angle<90) {
          angle1=angle;
          angle2=endAngle;
        } else {
          angle1=angle;
          angle2=angle1+90;
        }
        angle1=(float)(angle1*Math.PI/180);//Deg to Rad
        angle2=(float)(angle2*Math.PI/180);//Deg to Rad
        float sin1=(float)Math.Sin(angle1);
        float cos1=(float)Math.Cos(angle1);
        float sin2=(float)Math.Sin(angle2);
        float cos2=(float)Math.Cos(angle2);
        float k=4*(float)(1-Math.Cos((angle2-angle1)/2))/(float)(Math.Sin((angle2-angle1)/2))/3;
        float P1X=A*cos1+C;
        float P1Y=B*sin1+D;
        float P2X=A*(cos1-k*sin1)+C;
        float P2Y=B*(sin1+k*cos1)+D;
        float P3X=A*(cos2+k*sin2)+C;
        float P3Y=B*(sin2-k*cos2)+D;
        float P4X=A*cos2+C;
        float P4Y=B*sin2+D;
        //1st or not
        if(isFirstPoint) {
          isFirstPoint=false;
          _pathOperator.MoveTo(P1X,P1Y);
        }
        //Draw
        _pathOperator.CurveTo(P2X,P2Y,P3X,P3Y,P4X,P4Y);
      }
      _pathOperator.ClosePath();
      if(!_shapeStarted) {
        switch(mode) {
          case PaintMode.Fill:
            _pathOperator.Fill=true;
            break;
          case PaintMode.Outline:
            _pathOperator.Stroke=true;
            break;
          case PaintMode.StrokeFill:
            if(_fillColor!=Color.Transparent||_fillPattern!=null) {
              _pathOperator.Fill=true;
            }
            if(_strokeColor!=Color.Transparent) {
              _pathOperator.Stroke=true;
            }
            break;
          case PaintMode.Clip:
            _pathOperator.Clip=true;
            break;
        }
        _pathOperator.OutPath();
        _semaphore.Select(null);
        /*Not sure if this is the best way of fixing the border problem*/
        _textOperator.ForceApplyMatrix();
      }
    }

    /// <summary>
    /// This method depicts a stroked open curve
    /// </summary>
    /// <param name="points">Array of points</param>
    /// <param name="tension">Dinamic tension of area</param>
    public void DrawCurve(PointF[] points,float tension) {
      //http://www.w3.org/TR/SVG/implnote.html#PathElementImplementationNotes
      if(points==null||points.Length<4) {
        return;
      }
      if(!_shapeStarted) {
        if(_penColor==Color.Transparent) {
          return;
        }
        UpdateOpacitySettings();
        _semaphore.Select(_pathOperator);
        UpdateStrokeSettings();
      }
      float newXb=TranslateX(points[0].X);
      float newYb=TranslateY(points[0].Y);
      float newXc=TranslateX(points[1].X);
      float newYc=TranslateY(points[1].Y);
      float newXd=TranslateX(points[2].X);
      float newYd=TranslateY(points[2].Y);
      float newXc1,newYc1,newXd1,newYd1,newXe1,newYe1;
      // The first segment's handles come from its neighbouring points, scaled by tension/2.
      // Tension 0 gives straight segments.
      float newXc2=newXb+tension*((newXc-newXb)/2);
      float newYc2=newYb+tension*((newYc-newYb)/2);
      float newXd2=newXc-tension*((newXd-newXb)/2);
      float newYd2=newYc-tension*((newYd-newYb)/2);
      _pathOperator.MoveTo(newXb,newYb);
      _pathOperator.CurveTo(newXc2,newYc2,newXd2,newYd2,newXc,newYc);
      // The inner segments use cardinal-spline handles, from the neighbours on each side of each
      // segment's ends.
      for(int pos=1,pos_max=points.Length;pos<pos_max-2;pos++) {
        newXb=TranslateX(points[pos-1].X);
        newYb=TranslateY(points[pos-1].Y);
        newXc=TranslateX(points[pos].X);
        newYc=TranslateY(points[pos].Y);
        newXd=TranslateX(points[pos+1].X);
        newYd=TranslateY(points[pos+1].Y);
        newXe1=TranslateX(points[pos+2].X);
        newYe1=TranslateY(points[pos+2].Y);
        newXc1=newXc+tension*((newXd-newXb)/2);
        newYc1=newYc+tension*((newYd-newYb)/2);
        newXd1=newXd-tension*((newXe1-newXc)/2);
        newYd1=newYd-tension*((newYe1-newYc)/2);
        _pathOperator.CurveTo(newXc1,newYc1,newXd1,newYd1,newXd,newYd);
      }
      int max=points.Length;
      newXc=TranslateX(points[max-3].X);
      newYc=TranslateY(points[max-3].Y);
      newXd=TranslateX(points[max-2].X);
      newYd=TranslateY(points[max-2].Y);
      newXe1=TranslateX(points[max-1].X);
      newYe1=TranslateY(points[max-1].Y);
      newXc1=newXd+tension*((newXe1-newXc)/2);
      newYc1=newYd+tension*((newYe1-newYc)/2);
      // The last segment's handles are built from the final three points.
      newXd1=newXe1-tension*((newXe1-newXd)/2);
      newYd1=newYe1-tension*((newYe1-newYd)/2);
      _pathOperator.CurveTo(newXc1,newYc1,newXd1,newYd1,newXe1,newYe1);
      if(!_shapeStarted) {
        _pathOperator.Stroke=true;
        _pathOperator.OutPath();
        _semaphore.Select(null);
        /*Not sure if this is the best way of fixing the border problem*/
        _textOperator.ForceApplyMatrix();
      }
    }

    /// <summary>
    /// This method depicts a stroked closed curve
    /// </summary>
    /// <param name="points">Array of points</param>
    /// <param name="tension">Dinamic tension of area</param>
    public void DrawClosedCurve(PointF[] points,float tension) {
      DrawClosedCurve(points,tension,PaintMode.Outline);
    }

    /// <summary>
    /// This method depicts a stroked and filled closed curve
    /// </summary>
    /// <param name="points">Array of points</param>
    /// <param name="tension">Dinamic tension of area</param>
    public void FillClosedCurve(PointF[] points,float tension) {
      DrawClosedCurve(points,tension,PaintMode.Fill);
    }

    /// <summary>
    /// This method applies a closed curve as clip region 
    /// </summary>
    /// <param name="points">Array of points</param>
    /// <param name="tension">Dinamic tension of area</param>
    public void ClipClosedCurve(PointF[] points,float tension) {
      DrawClosedCurve(points,tension,PaintMode.Clip);
    }

    /// <summary>
    /// This method depicts closed curve
    /// </summary>
    /// <param name="points">Array of points</param>
    /// <param name="tension">Dinamic tension of area</param>
    /// <param name="mode">Depicting mode (stroke, fill, both, clip)</param>
    public void DrawClosedCurve(PointF[] points,float tension,PaintMode mode) {
      if(points==null||points.Length<4) {
        return;
      }
      if(!_shapeStarted) {
        switch(mode) {
          case PaintMode.Fill:
            if(_brushColor==Color.Transparent&&_brushPattern==null) {
              return;
            }
            UpdateOpacitySettings();
            _semaphore.Select(_pathOperator);
            UpdateFillSettings(Target.Path);
            break;
          case PaintMode.Outline:
            if(_penColor==Color.Transparent) {
              return;
            }
            UpdateOpacitySettings();
            _semaphore.Select(_pathOperator);
            UpdateStrokeSettings();
            break;
          case PaintMode.StrokeFill:
            if(_penColor==Color.Transparent&&_brushColor==Color.Transparent&&_brushPattern==null) {
              return;
            }
            UpdateOpacitySettings();
            _semaphore.Select(_pathOperator);
            UpdateFillSettings(Target.Path);
            UpdateStrokeSettings();
            break;
          case PaintMode.Clip:
            _semaphore.Select(_pathOperator);
            break;
        }
      }
      float newX1,newY1,newX2,newY2,newX3,newY3,newX4,newY4,newXc1,newYc1,newXd1,newYd1;
      // Indices wrap around, so the point before the first is the last and the point after the
      // last is the first. This closes the curve smoothly without ClosePath.
      for(int pos=0,pos_max=points.Length;pos<pos_max;pos++) {
        if(pos==0) {
          newX1=TranslateX(points[pos_max-1].X);
          newY1=TranslateY(points[pos_max-1].Y);
        } else {
          newX1=TranslateX(points[pos-1].X);
          newY1=TranslateY(points[pos-1].Y);
        }
        newX2=TranslateX(points[pos].X);
        newY2=TranslateY(points[pos].Y);
        int pos_check=pos+1;
        int pos_check1=pos+2;
        // Near the end, the two points ahead wrap to indices 0 and 1.
        if(pos_check1>=pos_max)pos_check1=0;
        if(pos_check>=pos_max) {
          pos_check=0;
          pos_check1=1;
        }
        newX3=TranslateX(points[pos_check].X);
        newY3=TranslateY(points[pos_check].Y);
        newX4=TranslateX(points[pos_check1].X);
        newY4=TranslateY(points[pos_check1].Y);
        newXc1=newX2+tension*((newX3-newX1)/2);
        newYc1=newY2+tension*((newY3-newY1)/2);
        newXd1=newX3-tension*((newX4-newX2)/2);
        newYd1=newY3-tension*((newY4-newY2)/2);
        if(pos==0)_pathOperator.MoveTo(newX2,newY2);
        _pathOperator.CurveTo(newXc1,newYc1,newXd1,newYd1,newX3,newY3);
      }
      if(!_shapeStarted) {
        switch(mode) {
          case PaintMode.Fill:
            _pathOperator.Fill=true;
            break;
          case PaintMode.Outline:
            _pathOperator.Stroke=true;
            break;
          case PaintMode.StrokeFill:
            if(_fillColor!=Color.Transparent||_fillPattern!=null) {
              _pathOperator.Fill=true;
            }
            if(_strokeColor!=Color.Transparent) {
              _pathOperator.Stroke=true;
            }
            break;
          case PaintMode.Clip:
            _pathOperator.Clip=true;
            break;
        }
        _pathOperator.OutPath();
        _semaphore.Select(null);
        /*Not sure if this is the best way of fixing the border problem*/
        _textOperator.ForceApplyMatrix();
      }
    }

    /// <summary>
    /// This method depicts a simple bezier line
    /// </summary>
    /// <param name="x1">Ox start point coordinate</param> 
    /// <param name="y1">Oy start point coordinate</param> 
    /// <param name="x2">Ox first curvature point coordinate</param> 
    /// <param name="y2">Oy first curvature point coordinate</param> 
    /// <param name="x3">Ox second curvature point coordinate</param> 
    /// <param name="y3">Oy second curvature point coordinate</param> 
    /// <param name="x4">Ox finish point coordinate</param> 
    /// <param name="y4">Oy finish point coordinate</param> 
    public void DrawBezier(float x1,float y1,float x2,float y2,float x3,float y3,float x4,float y4) {
      //Repeate the all initialization actions for the simple PaintMode.Outline mode
      if(!_shapeStarted) {
        if(_penColor==Color.Transparent) {
          return;
        }
        UpdateOpacitySettings();
        _semaphore.Select(_pathOperator);
        UpdateStrokeSettings();
      }
      x1=TranslateX(x1);
      y1=TranslateY(y1);
      x2=TranslateX(x2);
      y2=TranslateY(y2);
      x3=TranslateX(x3);
      y3=TranslateY(y3);
      x4=TranslateX(x4);
      y4=TranslateY(y4);
      _pathOperator.MoveTo(x1,y1);
      _pathOperator.CurveTo(x2,y2,x3,y3,x4,y4);
      if(!_shapeStarted) {
        _pathOperator.Stroke=true;
        _pathOperator.OutPath();
        _semaphore.Select(null);
        /*Not sure if this is the best way of fixing the border problem*/
        _textOperator.ForceApplyMatrix();
      }
    }

    /// <summary>
    /// This method depicts array of a bezier lines
    /// </summary>
    /// <param name="points">Array of coordinates for all points</param>
    public void DrawBeziers(PointF[] points) {
      DrawBeziers(points,PaintMode.Outline);
    }

    /// <summary>
    /// This method depicts a stroked and filled bezier lines
    /// </summary>
    /// <param name="points">Array of coordinates for all points</param>
    public void FillBeziers(PointF[] points) {
      DrawBeziers(points,PaintMode.Fill);
    }

    /// <summary>
    /// This method applies a bezier contour as clip region 
    /// </summary>
    /// <param name="points">Array of coordinates for all points</param>
    public void ClipBeziers(PointF[] points) {
      DrawBeziers(points,PaintMode.Clip);
    }

    /// <summary>
    /// This method depicts a stroked and filled array of bezier lines
    /// </summary>
    /// <param name="points">Array of coordinates for all points</param>
    /// <param name="mode">Depicting mode (stroke, fill, both, clip)</param>
    public void DrawBeziers(PointF[] points,PaintMode mode) {
      if(points==null||points.Length<4) {
        return;
      }
      if(!_shapeStarted) {
        switch(mode) {
          case PaintMode.Fill:
            if(_brushColor==Color.Transparent&&_brushPattern==null) {
              return;
            }
            UpdateOpacitySettings();
            _semaphore.Select(_pathOperator);
            UpdateFillSettings(Target.Path);
            break;
          case PaintMode.Outline:
            if(_penColor==Color.Transparent) {
              return;
            }
            UpdateOpacitySettings();
            _semaphore.Select(_pathOperator);
            UpdateStrokeSettings();
            break;
          case PaintMode.StrokeFill:
            if(_penColor==Color.Transparent&&_brushColor==Color.Transparent&&_brushPattern==null) {
              return;
            }
            UpdateOpacitySettings();
            _semaphore.Select(_pathOperator);
            UpdateFillSettings(Target.Path);
            UpdateStrokeSettings();
            break;
          case PaintMode.Clip:
            _semaphore.Select(_pathOperator);
            break;
        }
      }
      float x1=TranslateX(points[0].X);
      float y1=TranslateY(points[0].Y);
      _pathOperator.MoveTo(x1,y1);
      float x2,y2,x3,y3,x4,y4;
      int pos=1,pos_max=points.Length;
      // Points after the start are taken in groups of three: two handles and an end. Leftovers
      // that do not fill a group are ignored, so 1+3n points use every point.
      while(pos+2<pos_max) {
        x2=TranslateX(points[pos].X);
        y2=TranslateY(points[pos].Y);
        x3=TranslateX(points[pos+1].X);
        y3=TranslateY(points[pos+1].Y);
        x4=TranslateX(points[pos+2].X);
        y4=TranslateY(points[pos+2].Y);
        pos+=3;
        _pathOperator.CurveTo(x2,y2,x3,y3,x4,y4);
      }
      if(!_shapeStarted) {
        switch(mode) {
          case PaintMode.Fill:
            _pathOperator.Fill=true;
            break;
          case PaintMode.Outline:
            _pathOperator.Stroke=true;
            break;
          case PaintMode.StrokeFill:
            if(_fillColor!=Color.Transparent||_fillPattern!=null) {
              _pathOperator.Fill=true;
            }
            if(_strokeColor!=Color.Transparent) {
              _pathOperator.Stroke=true;
            }
            break;
          case PaintMode.Clip:
            _pathOperator.Clip=true;
            break;
        }
        _pathOperator.OutPath();
        _semaphore.Select(null);
        /*Not sure if this is the best way of fixing the border problem*/
        _textOperator.ForceApplyMatrix();
      }
    }

    /// <summary>
    /// Start shape depicting
    /// </summary>
    /// <param name="mode">Depiction method</param>
    public void StartShape(PaintMode mode) {
      // Settings are applied once here. Later MoveTo, LineTo and CurveTo calls only add path
      // segments until EndShape paints them.
      if(!_shapeStarted) {
        switch(mode) {
          case PaintMode.Fill:
            if(_brushColor==Color.Transparent&&_brushPattern==null) {
              return;
            }
            UpdateOpacitySettings();
            _semaphore.Select(_pathOperator);
            UpdateFillSettings(Target.Path);
            break;
          case PaintMode.Outline:
            if(_penColor==Color.Transparent) {
              return;
            }
            UpdateOpacitySettings();
            _semaphore.Select(_pathOperator);
            UpdateStrokeSettings();
            break;
          case PaintMode.StrokeFill:
            if(_penColor==Color.Transparent&&_brushColor==Color.Transparent&&_brushPattern==null) {
              return;
            }
            UpdateOpacitySettings();
            _semaphore.Select(_pathOperator);
            UpdateFillSettings(Target.Path);
            UpdateStrokeSettings();
            break;
          case PaintMode.Clip:
            _semaphore.Select(_pathOperator);
            break;
        }
        // When the chosen mode has nothing visible, the method returns before this point. The
        // shape then never starts, and the path calls until EndShape do nothing.
        _shapeStarted=true;
        _shapePaintMode=mode;
      }
    }

    /// <summary>
    /// Moves cursor to specified position
    /// </summary>
    /// <param name="x">Ox point</param>
    /// <param name="y">Oy point</param>
    public void MoveTo(float x,float y) {
      // Outside a started shape, the path commands are ignored.
      if(_shapeStarted) {
        x=TranslateX(x);
        y=TranslateY(y);
        _pathOperator.MoveTo(x,y);
      }
    }

    /// <summary>
    /// Depict a line to specified position
    /// </summary>
    /// <param name="x">Ox point</param>
    /// <param name="y">Oy point</param>
    public void LineTo(float x,float y) {
      if(_shapeStarted) {
        x=TranslateX(x);
        y=TranslateY(y);
        _pathOperator.LineTo(x,y);
      }
    }

    /// <summary>
    /// Depict a definited line by the Bezier points
    /// </summary>
    /// <param name="x1">Ox first point</param>
    /// <param name="y1">Oy first point</param>
    /// <param name="x2">Ox second point</param>
    /// <param name="y2">Oy second point</param>
    /// <param name="x3">Ox third point</param>
    /// <param name="y3">Oy third point</param>
    public void CurveTo(float x1,float y1,float x2,float y2,float x3,float y3) {
      if(_shapeStarted) {
        x1=TranslateX(x1);
        y1=TranslateY(y1);
        x2=TranslateX(x2);
        y2=TranslateY(y2);
        x3=TranslateX(x3);
        y3=TranslateY(y3);
        _pathOperator.CurveTo(x1,y1,x2,y2,x3,y3);
      }
    }

    /// <summary>
    /// Joins end of path to initial point
    /// </summary>
    public void ClosePath() {
      if(_shapeStarted) {
        _pathOperator.ClosePath();
      }
    }

    /// <summary>
    /// End shape depicting
    /// </summary>
    public void EndShape() {
      if(_shapeStarted) {
        switch(_shapePaintMode) {
          case PaintMode.Fill:
            _pathOperator.Fill=true;
            break;
          case PaintMode.Outline:
            _pathOperator.Stroke=true;
            break;
          case PaintMode.StrokeFill:
            if(_fillColor!=Color.Transparent||_fillPattern!=null) {
              _pathOperator.Fill=true;
            }
            if(_strokeColor!=Color.Transparent) {
              _pathOperator.Stroke=true;
            }
            break;
          case PaintMode.Clip:
            _pathOperator.Clip=true;
            break;
        }
        _pathOperator.OutPath();
        _semaphore.Select(null);
        /*Not sure if this is the best way of fixing the border problem*/
        _textOperator.ForceApplyMatrix();
        // The flag is cleared last, so shape drawing calls made from here on paint on their own
        // again.
        _shapeStarted=false;
      }
    }

    /// <summary>
    /// Outs an image to the page conversing it to the PDF-image object as RGB data
    /// </summary>
    /// <param name="image">Image object</param>
    /// <param name="x">Start position for Ox axis</param>
    /// <param name="y">Start position for Oy axis</param>
    /// <param name="width">Width of the image in PDF-unit points</param>
    /// <param name="height">Width of the image in PDF-unit points</param>
    public void DrawImage(System.Drawing.Image image,float x,float y,float width,float height) {
      DrawImage(image,new RGBConverter(),new FlateCompressor(_arena.Document.Compressor),x,y,width,height,Color.Transparent,null);
    }

    /// <summary>
    /// Outs an image to the page conversing it to the PDF-image object as Jpeg data
    /// </summary>
    /// <param name="image">Image object</param>
    /// <param name="quality">Quality of Jpeg compressed data</param>
    /// <param name="x">Start position for Ox axis</param>
    /// <param name="y">Start position for Oy axis</param>
    /// <param name="width">Width of the image in PDF-unit points</param>
    /// <param name="height">Width of the image in PDF-unit points</param>
    public void DrawImage(System.Drawing.Image image,int quality,float x,float y,float width,float height) {
      DrawImage(image,new RGBConverter(),new JPEGCompressor(quality),x,y,width,height,Color.Transparent,null);
    }

    /// <summary>
    /// Outs an image to the page by the explicit conversion and compression conversing it to the PDF-image object
    /// </summary>
    /// <param name="image">Image object</param>
    /// <param name="converter">Converter for an image</param>
    /// <param name="compressor">Compressor for an image</param>
    /// <param name="x">Start position for Ox axis</param>
    /// <param name="y">Start position for Oy axis</param>
    /// <param name="width">Width of the image in PDF-unit points</param>
    /// <param name="height">Width of the image in PDF-unit points</param>
    public void DrawImage(System.Drawing.Image image,IConverter converter,ICompressor compressor,float x,float y,float width,float height) {
      DrawImage(image,converter,compressor,x,y,width,height,Color.Transparent,null);
    }

    /// <summary>
    /// Outs an image to the page as local nontrasparent PDF image conversing it to the PDF-image object as RGB data
    /// </summary>
    /// <param name="image">Image object</param>
    /// <param name="x">Start position for Ox axis</param>
    /// <param name="y">Start position for Oy axis</param>
    /// <param name="width">Width of the image in PDF-unit points</param>
    /// <param name="height">Width of the image in PDF-unit points</param>
    /// <param name="transparentColor">Transparent color of the image</param>
    public void DrawImage(System.Drawing.Image image,float x,float y,float width,float height,Color transparentColor) {
      DrawImage(image,new RGBConverter(),new FlateCompressor(_arena.Document.Compressor),x,y,width,height,transparentColor,null);
    }

    /// <summary>
    /// Outs an image to the page as local nontrasparent PDF image conversing it to the PDF-image object as Jpeg data
    /// </summary>
    /// <param name="image">Image object</param>
    /// <param name="quality">Quality of compressed Jpeg data</param>
    /// <param name="x">Start position for Ox axis</param>
    /// <param name="y">Start position for Oy axis</param>
    /// <param name="width">Width of the image in PDF-unit points</param>
    /// <param name="height">Width of the image in PDF-unit points</param>
    /// <param name="transparentColor">Transparent color of the image</param>
    public void DrawImage(System.Drawing.Image image,int quality,float x,float y,float width,float height,Color transparentColor) {
      DrawImage(image,new RGBConverter(),new JPEGCompressor(quality),x,y,width,height,transparentColor,null);
    }

    /// <summary>
    /// Outs an image to the page as local nontrasparent PDF image conversing it to the PDF-image object by the explicit conversion and compression
    /// </summary>
    /// <param name="image">Image object</param>
    /// <param name="converter">Converter for an image</param>
    /// <param name="compressor">Compressor for an image</param>
    /// <param name="x">Start position for Ox axis</param>
    /// <param name="y">Start position for Oy axis</param>
    /// <param name="width">Width of the image in PDF-unit points</param>
    /// <param name="height">Width of the image in PDF-unit points</param>
    /// <param name="transparentColor">Transparent color of the image</param>
    public void DrawImage(System.Drawing.Image image,IConverter converter,ICompressor compressor,float x,float y,float width,float height,Color transparentColor) {
      DrawImage(image,converter,compressor,x,y,width,height,transparentColor,null);
    }

    /// <summary>
    /// Outs an image to the page as global transparent PDF image conversing it to the PDF-image object as RGB data
    /// </summary>
    /// <param name="image">Image object</param>
    /// <param name="x">Start position for Ox axis</param>
    /// <param name="y">Start position for Oy axis</param>
    /// <param name="width">Width of the image in PDF-unit points</param>
    /// <param name="height">Width of the image in PDF-unit points</param>
    /// <param name="transparencyMask">Image mask with a transparency</param>
    public void DrawImage(System.Drawing.Image image,float x,float y,float width,float height,System.Drawing.Image transparencyMask) {
      DrawImage(image,new RGBConverter(),new FlateCompressor(_arena.Document.Compressor),x,y,width,height,Color.Transparent,transparencyMask);
    }

    /// <summary>
    /// Outs an image to the page as global transparent PDF image conversing it to the PDF-image object as Jpeg data
    /// </summary>
    /// <param name="image">Image object</param>
    /// <param name="quality">Quality of Jpeg compressed data</param>
    /// <param name="x">Start position for Ox axis</param>
    /// <param name="y">Start position for Oy axis</param>
    /// <param name="width">Width of the image in PDF-unit points</param>
    /// <param name="height">Width of the image in PDF-unit points</param>
    /// <param name="transparencyMask">Image mask with a transparency</param>
    public void DrawImage(System.Drawing.Image image,int quality,float x,float y,float width,float height,System.Drawing.Image transparencyMask) {
      DrawImage(image,new RGBConverter(),new JPEGCompressor(quality),x,y,width,height,Color.Transparent,transparencyMask);
    }

    /// <summary>
    /// Outs an image to the page as global transparent PDF image conversing it to the PDF-image object by the explicit conversion and compression
    /// </summary>
    /// <param name="image">Image object</param>
    /// <param name="converter">Converter for an image</param>
    /// <param name="compressor">Compressor for an image</param>
    /// <param name="x">Start position for Ox axis</param>
    /// <param name="y">Start position for Oy axis</param>
    /// <param name="width">Width of the image in PDF-unit points</param>
    /// <param name="height">Width of the image in PDF-unit points</param>
    /// <param name="transparencyMask">Image mask with a transparency</param>
    public void DrawImage(System.Drawing.Image image,IConverter converter,ICompressor compressor,float x,float y,float width,float height,System.Drawing.Image transparencyMask) {
      DrawImage(image,converter,compressor,x,y,width,height,Color.Transparent,transparencyMask);
    }

    /// <summary>
    /// Outs an image to the page as a PDF image conversing it to the PDF-image object by the explicit conversion and compression
    /// </summary>
    /// <param name="image">Image object</param>
    /// <param name="converter">Converter for an image</param>
    /// <param name="compressor">Compressor for an image</param>
    /// <param name="x">Start position for Ox axis</param>
    /// <param name="y">Start position for Oy axis</param>
    /// <param name="width">Width of the image in PDF-unit points</param>
    /// <param name="height">Width of the image in PDF-unit points</param>
    /// <param name="transparentColor">Transparent color of the image (if defined, the transparencyMask parameter will be avoided)</param>
    /// <param name="transparencyMask">Image mask with a transparency (if transparentColor was skipped or defined as Color.Transparent value)</param>
    public void DrawImage(System.Drawing.Image image,IConverter converter,ICompressor compressor,float x,float y,float width,float height,Color transparentColor,System.Drawing.Image transparencyMask) {
      if(image==null) {
        return;
      }
      // GetImage turns the bitmap into a document image using the converter and compressor. A null
      // result draws nothing.
      _image=_arena.GetImage(image,converter,compressor,true);
      if(_image==null) {
        return;
      }
      if(transparencyMask!=null) {
        // The mask is converted to black and white with threshold 120 and marked as a mask on the
        // image.
        Image maskImage=_arena.GetImage(transparencyMask,new BWConverter(120),new FlateCompressor(),true);
        if(maskImage!=null) {
          _image.Mask=maskImage;
          maskImage.IsMask=true;
        }
      } else {
        // The transparent colour applies only when no mask image is given.
        _image.TransparentColor=transparentColor;
      }
      x=TranslateX(x);
      y=TranslateY(y);
      // The image is drawn inside its own save and restore, so its position and size transform
      // does not affect later drawing.
      _semaphore.Select(_stateOperator);
      _stateOperator.Save();
      _semaphore.Select(_imageOperator);
      // Sizes below half a unit become 0.5, so the image still gets a non-zero size.
      if(width<.5) {
        width=.5f;
      }
      if(height<.5) {
        height=.5f;
      }
      // The image is placed by its bottom-left corner, found from the flipped top edge.
      _imageOperator.Position(x,y-height);
      _imageOperator.Size(width,height);
      _imageOperator.OutImage(_image);
      _semaphore.Select(_stateOperator);
      _stateOperator.Restore();
      _semaphore.Select(null);
      _textOperator.ForceApplyMatrix();
    }

    /// <summary>
    /// Outs an image to the page as stream PDF image conversing it to the PDF-image object as RGB data
    /// </summary>
    /// <param name="image">Image object</param>
    /// <param name="x">Start position for Ox axis</param>
    /// <param name="y">Start position for Oy axis</param>
    /// <param name="width">Width of the image in PDF-unit points</param>
    /// <param name="height">Width of the image in PDF-unit points</param>
    /// <param name="alpha">Opacity of the image</param>
    public void DrawImage(System.Drawing.Image image,float x,float y,float width,float height,float alpha) {
      DrawImage(image,new RGBConverter(),new FlateCompressor(_arena.Document.Compressor),x,y,width,height,alpha);
    }

    /// <summary>
    /// Outs an image to the page as stream PDF image conversing it to the PDF-image object as Jpeg data
    /// </summary>
    /// <param name="image">Image object</param>
    /// <param name="quality">Quality of Jpeg compressed data</param>
    /// <param name="x">Start position for Ox axis</param>
    /// <param name="y">Start position for Oy axis</param>
    /// <param name="width">Width of the image in PDF-unit points</param>
    /// <param name="height">Width of the image in PDF-unit points</param>
    /// <param name="alpha">Opacity of the image</param>
    public void DrawImage(System.Drawing.Image image,int quality,float x,float y,float width,float height,float alpha) {
      DrawImage(image,new RGBConverter(),new JPEGCompressor(quality),x,y,width,height,alpha);
    }

    /// <summary>
    /// Outs an image to the page as stream PDF image conversing it to the PDF-image object by the explicit conversion and compression
    /// </summary>
    /// <param name="image">Image object</param>
    /// <param name="converter">Converter for an image</param>
    /// <param name="compressor">Compressor for an image</param>
    /// <param name="x">Start position for Ox axis</param>
    /// <param name="y">Start position for Oy axis</param>
    /// <param name="width">Width of the image in PDF-unit points</param>
    /// <param name="height">Width of the image in PDF-unit points</param>
    /// <param name="alpha">Transparency level of the image</param>
    public void DrawImage(System.Drawing.Image image,IConverter converter,ICompressor compressor,float x,float y,float width,float height,float alpha) {
      if(image==null) {
        return;
      }
      // A zero alpha draws nothing. Values of 1 or above, and negative values, draw without
      // changing opacity.
      if(alpha==0) {
        return;
      }
      _image=_arena.GetImage(image,converter,compressor,true);
      if(_image==null) {
        return;
      }
      x=TranslateX(x);
      y=TranslateY(y);
      _semaphore.Select(_stateOperator);
      _stateOperator.Save();
      // The opacity values are swapped in only long enough to write the alpha setting inside the
      // save, then set back. The restore below removes that setting from the output.
      if(alpha>0&&alpha<1) {
        float strokeOpacity=this._penOpacity;
        float fillOpacity=this._brushOpacity;
        this._penOpacity=alpha;
        this._brushOpacity=alpha;
        this.UpdateOpacitySettings();
        this._penOpacity=strokeOpacity;
        this._brushOpacity=fillOpacity;
      }
      _semaphore.Select(_imageOperator);
      if(width<.5) {
        width=.5f;
      }
      if(height<.5) {
        height=.5f;
      }
      _imageOperator.Position(x,y-height);
      _imageOperator.Size(width,height);
      _imageOperator.OutImage(_image);
      _semaphore.Select(_stateOperator);
      _stateOperator.Restore();
      _semaphore.Select(null);
      _textOperator.ForceApplyMatrix();
    }

    /// <summary>
    /// Outs a template to the page as nontrasparent PDF back such as a full color image
    /// </summary>
    /// <param name="x">Start position for Ox axis</param>
    /// <param name="y">Start position for Oy axis</param>
    /// <param name="template">Template object</param>
    public void DrawTemplate(float x,float y,Template template) {
      if(template==null) {
        return;
      }
      // The template is registered with the arena before it is referenced, so the output can name
      // it.
      _arena.RegisterTemplate(template);
      x=TranslateX(x);
      y=TranslateY(y);
      float height=template.Height;
      _semaphore.Select(_stateOperator);
      _stateOperator.Save();
      _semaphore.Select(_templateOperator);
      // Like images, the template is placed by its bottom-left corner, using the template's own
      // height.
      _templateOperator.Position(x,y-height);
      _templateOperator.OutTemplate(template);
      _semaphore.Select(_stateOperator);
      _stateOperator.Restore();
      _semaphore.Select(null);
      _textOperator.ForceApplyMatrix();
    }

    #endregion
  }
}
