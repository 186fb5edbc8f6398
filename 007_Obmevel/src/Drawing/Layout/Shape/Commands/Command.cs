/*
 * Base of the shape path commands. Subclass constructors set the protected _type, which is
 * read-only from outside.
 */
using System;

namespace Obmevel.Drawing.Layout.Shape.Commands
{
    public class Command
    {
        protected CommandType _type;

        public Command()
        {
            // Subclasses overwrite this tag in their own constructors.
            _type = CommandType.Default;
        }

        public CommandType Type
        {
            get { return _type; }
        }
    }
}
