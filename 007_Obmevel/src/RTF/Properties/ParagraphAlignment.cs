/*
 * Paragraph alignment options: left, centered, right, justified and distributed.
 */
namespace Obmevel.RTF.Properties
{
    public enum ParagraphAlignment
    {
        LeftAligned,
        Centered,
        RightAligned,
        Justified,
        Distributed
    }
}
