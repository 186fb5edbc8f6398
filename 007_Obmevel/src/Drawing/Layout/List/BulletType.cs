namespace Obmevel.Drawing.Layout.List
{
    /// <summary>
    /// Kind of list bullet: a symbol, or a number in one of the counting styles.
    /// </summary>
    public enum BulletType
    {
        BlackCircle,
        WhiteCircle,
        BlackSquare,
        WhiteSquare,
        Asterisk,
        Custom,
        Decimal,
        SmallLetters,
        BigLetters,
        SmallRoman,
        BigRoman
    }
}
