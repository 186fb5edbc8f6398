/*
 * Shape path command kinds: move, line, curve and close, plus Default.
 */
namespace Obmevel.Drawing.Layout.Shape.Commands
{
    public enum CommandType
    {
        Default,
        MoveTo,
        LineTo,
        CurveTo,
        ClosePath
    }
}
