/*
 * Maps each link target string to its URIAction, with hrefs matched by value; a repeated href
 * replaces the action, and a null href is ignored or gives null.
 */
using System.Collections;
using System.Drawing.Drawing2D;

namespace Obmevel.PDF.Resources
{
    public class URIManager
    {
        private Hashtable _hash;

        public URIManager()
        {
            _hash = new Hashtable();
        }

        public void AddURI(string href, URIAction uri)
        {
            if (href == null) return;

            if (!_hash.Contains(href)) _hash.Add(href, uri);
            else _hash[href] = uri;
        }

        public URIAction GetURI(string href)
        {
            if (href == null) return null;

            if (_hash.Contains(href)) return (URIAction)_hash[href];

            return null;
        }
    }
}
