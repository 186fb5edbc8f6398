namespace Obmevel.Utils
{
    /// <summary>
    /// Digit tables for number formatting and the lower-case Roman numeral parts of each decimal
    /// place (index = digit; thousands go up to 5).
    /// </summary>
    public class Defs
    {
        public static readonly char[] Digits = "0123456789".ToCharArray();
        public static readonly char[] HexDigits = "0123456789ABCDEF".ToCharArray();
        public static readonly string[] RomanThousands = { "", "m", "mm", "mmm", "mmmm", "mmmmm" };
        public static readonly string[] RomanHundreds = { "", "c", "cc", "ccc", "cd", "d", "dc", "dcc", "dccc", "cm" };
        public static readonly string[] RomanTens = { "", "x", "xx", "xxx", "xl", "l", "lx", "lxx", "lxxx", "xc" };
        public static readonly string[] RomanUnits = { "", "i", "ii", "iii", "iv", "v", "vi", "vii", "viii", "ix" };
    }

    /// <summary>
    /// Set of bit flags.
    /// </summary>
    public class Flags
    {
        private int _value;

        public void Flag(int flag)
        {
            _value |= flag;
        }

        public bool Check(int flag)
        {
            return (_value & flag) == flag;
        }
    }

    public class Constants
    {
        /// <summary>
        /// Line feed as a byte, so writers put out the byte rather than the number 10.
        /// </summary>
        public const byte NewLineByte = 10;
    }

    public class Geometry
    {
        /// <summary>
        /// Skew factors (tangents) of the two skew angles given in degrees.
        /// </summary>
        public static System.Drawing.PointF SkewFactor(float alpha, float beta)
        {
            return new System.Drawing.PointF((float)System.Math.Tan(alpha * System.Math.PI / 180), (float)System.Math.Tan(beta * System.Math.PI / 180));
        }
    }
}
