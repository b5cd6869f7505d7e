using System;
using Nit.Pelsario.Comm.Command;

namespace Nit.Pelsario.Comm.SessionManager
{
    /// <summary>
    /// One frame of a session: sent to the device (Output/Write) or expected from it (Input/Read).
    /// </summary>
    public class SessionItem
    {
        public enum DirectionType
        {
            Input,
            Output,
            Read = Input,
            Write = Output
        }

        public SessionItem(IMessage message, DirectionType direction)
        {
            Message = message;
            Direction = direction;
        }

        /// <summary>The frame; for an Input item, once received, the frame the device sent.</summary>
        public IMessage Message { get; internal set; }

        public DirectionType Direction { get; private set; }
    }
}
