/*
 * Declares a text element with settable Style, Alignment, Interval and Indents, a read-only Atoms
 * collection, and methods that append plain, rich, image and end-of-paragraph content.
 */
using System.Drawing;
using Obmevel.Drawing.Layout.Text.Atoms;

namespace Obmevel.Drawing.Layout.Text
{
    public interface IText
    {
        Style Style { get; set; }

        TextAlignment Alignment { get; set; }

        float Interval { get; set; }

        Indents Indents { get; set; }

        AtomCollection Atoms { get; }

        /// <summary>
        /// Characters come as a char, char array or string, each with four overloads: no extras, a
        /// Style, a Hyperlink, or both.
        /// </summary>
        void AddContent(char ch);

        void AddContent(char ch, Style style);

        void AddContent(char ch, Hyperlink hyperlink);

        void AddContent(char ch, Style style, Hyperlink hyperlink);

        void AddContent(char[] text);

        void AddContent(char[] text, Style style);

        void AddContent(char[] text, Hyperlink hyperlink);

        void AddContent(char[] text, Style style, Hyperlink hyperlink);

        void AddContent(string text);

        void AddContent(string text, Style style);

        void AddContent(string text, Hyperlink hyperlink);

        void AddContent(string text, Style style, Hyperlink hyperlink);

        /// <summary>
        /// Images may take a width and height and an ImageAlignment; only the five-argument form
        /// accepts a Hyperlink, and it requires the size and alignment as well.
        /// </summary>
        void AddContent(System.Drawing.Image image);

        void AddContent(System.Drawing.Image image, float width, float height);

        void AddContent(System.Drawing.Image image, ImageAlignment alignment);

        void AddContent(System.Drawing.Image image, float width, float height, ImageAlignment alignment);

        void AddContent(System.Drawing.Image image, float width, float height, ImageAlignment alignment, Hyperlink hyperlink);

        /// <summary>
        /// Rich content takes a char array or string, with or without a normalize flag.
        /// </summary>
        void AddRichContent(char[] text);

        void AddRichContent(string text);

        void AddRichContent(char[] text, bool normalize);

        void AddRichContent(string text, bool normalize);

        void AddEOP();
    }
}
