/*
 * HTML element kinds: tags, content, comments, declarations, instructions and whitespace, plus
 * Default.
 */
namespace Obmevel.HTML
{
    public enum ElementType
    {
        Default,
        StartTag,
        EndTag,
        Content,
        Comment,
        Declaration,
        Instruction,
        WhiteSpace
    }
}
