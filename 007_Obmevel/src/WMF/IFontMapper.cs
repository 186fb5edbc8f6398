namespace Obmevel.WMF
{
    /// <summary>
    /// Replaces a font name found in a metafile by the name of a font to draw with.
    /// </summary>
    public interface IFontMapper
    {
        string MapFont(string name);
    }
}
