/*
 * Maps each brush to its PDF pattern; adding a brush again replaces its pattern, and a null brush
 * is ignored on add and gives null on lookup.
 */
using System.Collections;
using System.Drawing;
using System.Drawing.Drawing2D;

namespace Obmevel.PDF.Resources
{
    public class PatternManager
    {
        private Hashtable _hash;

        public PatternManager()
        {
            _hash = new Hashtable();
        }

        public void AddPattern(Brush brush, Pattern pattern)
        {
            if (brush == null) return;

            if (!_hash.Contains(brush)) _hash.Add(brush, pattern);
            else _hash[brush] = pattern;
        }

        public Pattern GetPattern(Brush brush)
        {
            if (brush == null) return null;

            if (_hash.Contains(brush)) return (Pattern)_hash[brush];

            return null;
        }
    }
}
