/*
 * Holds two shared float constants used as font style factors.
 */
namespace Obmevel.PDF
{
    public class Defs
    {
        // Fonts Factors
        public const float BoldFactor=1.15f;
        public const float ItalicFactor=0.35f;
    }
}
