/*
 * Draws a single run of text at a point, using the style's font, brush and character spacing. Text
 * can be set outright through Content or appended through AddContent, which flattens line breaks
 * and tabs into blanks.
 */
using System;

namespace Obmevel.Drawing.Layout.Shape
{
  public class Label : Element
  {
    private float _x;
    private float _y;
    private string _content;

    public Label ()
    {
      this._x = 0;
      this._y = 0;
      this._content = null;
    }

    public Single X
    {
      get { return this._x; }
      set { this._x = value; }
    }

    public Single Y
    {
      get { return this._y; }
      set { this._y = value; }
    }

    public string Content
    {
      get { return this._content; }
      set { this._content = value; }
    }

    public void AddContent (string text) 
    {
      if (text == null)
        return;

      // replace \r\n, \n, \t with blank
      text = text.Replace("\r\n", " ");
      text = text.Replace("\n", " ");
      text = text.Replace("\t", " ");

      // add content
      if (this._content == null)
        this._content = text;
      else
        this._content += text;
    }

    public override Location Location
    {
      // A label reports zero size, so every rotation base in Shape.Draw resolves to the label's
      // anchor point.
      get { return new Location(this._x, this._y, 0, 0, this._rotationAngle, this._rotationBase); }
    }

    public override void Draw(IGraphics graphics)
    {
      // check if no contents
      if (this._content == null)
        return;

      // get style, if not set, use default value
      Style style = this._style;
      if (style == null)
        style = Text.Text.DefaultStyle;

      // set font
      LocalFont lf = style.LocalFont;
      System.Drawing.Font font = style.Font;
      // A local font, when the style has one, wins over the system font.
      if (lf != null)
        graphics.LocalFont = lf;
      else
        graphics.Font = font;

      // set other attributes
      graphics.Brush = style.Brush;
      graphics.CharSpacing = style.CharSpacing;

      // get offset
      System.Drawing.PointF offset = this._site.SiteToView(0, 0);
      float tx = offset.X;
      float ty = offset.Y;

      // draw content
      graphics.DrawString(this._x + tx, this._y + ty, this._content);
    }
  }
}
