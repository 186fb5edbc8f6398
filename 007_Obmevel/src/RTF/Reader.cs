namespace Obmevel.RTF
{
    // The rich-text reader, its \info group and its control words are named by ICallback only;
    // nothing in the libraries or the program reads RTF, so they hold no members.

    /// <summary>
    /// Rich-text reader that drives an ICallback.
    /// </summary>
    public class Reader
    {
    }

    /// <summary>
    /// The document's \info group.
    /// </summary>
    public class Info
    {
    }
}

namespace Obmevel.RTF.Keywords
{
    /// <summary>
    /// A control word with its parameter.
    /// </summary>
    public class Keyword
    {
    }
}
