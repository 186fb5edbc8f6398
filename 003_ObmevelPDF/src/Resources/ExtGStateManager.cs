/*
 * Caches ExtGState objects by stroke and fill opacity in two levels: the outer Hashtable maps
 * stroke opacity to an inner Hashtable that maps fill opacity to the state.
 */
using System.Collections;

namespace Obmevel.PDF.Resources
{
    public class ExtGStateManager
    {
        private Hashtable _hash;

        public ExtGStateManager()
        {
            _hash = new Hashtable();
        }

        public void AddExtGState(ExtGState egState)
        {
            // A null state is ignored; the inner table only gains a state when its fill opacity
            // key is new.
            if (egState == null) return;

            Hashtable hash = null;
            if (_hash.Contains(egState.StrokeOpacity))
                hash = (Hashtable)_hash[egState.StrokeOpacity];
            else
            {
                hash = new Hashtable();
                _hash.Add(egState.StrokeOpacity, hash);
            }

            if (hash.Contains(egState.FillOpacity))
                hash = (Hashtable)_hash[egState.FillOpacity];
            else hash.Add(egState.FillOpacity, egState);
        }

        /// <summary>
        /// Returns null unless both opacities exactly match keys of an added state.
        /// </summary>
        public ExtGState GetExtGState(float strokeOpacity, float fillOpacity)
        {
            if (_hash.Contains(strokeOpacity))
            {
                Hashtable hash = (Hashtable)_hash[strokeOpacity];
                if (hash.Contains(fillOpacity)) return (ExtGState)hash[fillOpacity];
            }

            return null;
        }
    }
}
