/*
 * A shape path command tagged ClosePath that carries no coordinates.
 */
namespace Obmevel.Drawing.Layout.Shape.Commands
{
    public class ClosePath : Command
    {
        public ClosePath()
            : base()
        {
            _type = CommandType.ClosePath;
        }
    }
}
