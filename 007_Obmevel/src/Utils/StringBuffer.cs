namespace Obmevel.Utils
{
    /// <summary>
    /// Growable char buffer that also takes whole strings and reads back as a string.
    /// </summary>
    public class StringBuffer : Obmevel.Collections.CharArray
    {
        public StringBuffer()
        {
        }

        public StringBuffer(int capacity) : base(capacity)
        {
        }

        public void Add(string text)
        {
            if (text != null) Add(text.ToCharArray());
        }

        public override string ToString()
        {
            return new string(Buffer, 0, Size);
        }
    }
}
