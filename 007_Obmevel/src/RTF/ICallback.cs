/*
 * Receives a Reader's events: document start and end, info, keywords, single characters, and
 * images with integer width and height; every call also passes that Reader.
 */
using System.Drawing;
using Obmevel.RTF.Keywords;
using Obmevel.RTF.Resources;

namespace Obmevel.RTF
{
    public interface ICallback
    {
        void StartDocument(Reader reader);

        void EndDocument(Reader reader);

        void ProcessInfo(Reader reader, Info info);

        void ProcessKeyword(Reader reader, Keyword keyword);

        void ProcessChar(Reader reader, char ch);

        void ProcessImage(Reader reader, System.Drawing.Image image, int width, int height);
    }
}
