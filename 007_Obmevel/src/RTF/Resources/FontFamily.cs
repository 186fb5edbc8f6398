namespace Obmevel.RTF.Resources
{
    /// <summary>Font family name.</summary>
    public enum FontFamily
    {
        /// <summary>Unknown or default font.</summary>
        Default,

        /// <summary>Roman, proportionally spaced serif fonts.</summary>
        Roman,

        /// <summary>Swiss, proportionally spaced sans serif fonts.</summary>
        Swiss,

        /// <summary>Modern, fixed pitch serif and sans serif fonts.</summary>
        Modern,

        /// <summary>Script, cursive fonts.</summary>
        Script,

        /// <summary>Decor, old English, etc.</summary>
        Decor,

        /// <summary>Technical, symbol, mathematical symbol fonts.</summary>
        Tech,

        /// <summary>Arabic, Hebrew, or other bidirectional font.</summary>
        Bidi
    }
}
