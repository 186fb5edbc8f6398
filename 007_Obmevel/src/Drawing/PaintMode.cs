namespace Obmevel.Drawing
{
    /// <summary>
    /// How a path is painted. Stroke and FillStroke are the layout names of Outline and
    /// StrokeFill and carry the same values.
    /// </summary>
    public enum PaintMode
    {
        Outline,
        Fill,
        StrokeFill,
        Clip,
        Stroke = Outline,
        FillStroke = StrokeFill
    }
}
