namespace Obmevel.RTF.Keywords
{
    /// <summary>RTF keyword target.</summary>
    public enum Target
    {
        /// <summary>Default target.</summary>
        Default,
        /// <summary>Format control keywords.</summary>
        Format,
        /// <summary>Symbol keywords.</summary>
        Symbol,
        /// <summary>Unicode keywords.</summary>
        Unicode,
        /// <summary>Font table keywords.</summary>
        FontTable,
        /// <summary>Color table keywords.</summary>
        ColorTable,
        /// <summary>Information group keywords.</summary>
        InfoGroup,
        /// <summary>Document properties keywords.</summary>
        DocumentProperties,
        /// <summary>Section properties keywords.</summary>
        SectionProperties,
        /// <summary>Paragraph properties keywords.</summary>
        ParagraphProperties,
        /// <summary>Table properties keywords.</summary>
        TableProperties,
        /// <summary>Character properties keywords.</summary>
        CharacterProperties,
        /// <summary>Field keywords.</summary>
        Field,
        /// <summary>Image keywords.</summary>
        Image,
        /// <summary>Skip keywords.</summary>
        Skip
    }
}
