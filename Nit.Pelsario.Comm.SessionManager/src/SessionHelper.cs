/*
 * Builds new sessions in which each Output item is replaced by the block messages that Core
 * returns for the given buffer size, while Input items are copied unchanged. It also tests whether
 * a session has any items and picks out the received frames. The methods share no state, and
 * ConvertSession gets the Core from CoreFactory on each call.
 */
using System;
using System.Collections.Generic;
using Nit.Pelsario.Comm.Command;
using Nit.Pelsario.Comm.Core;

namespace Nit.Pelsario.Comm.SessionManager
{
    public class SessionHelper
    {
        /// <summary>
        /// Copies the sessions, each Output frame longer than <paramref name="bufferSize"/> bytes split into
        /// blocks (Core.GetBlockMessages), each block acknowledged by the device.
        /// </summary>
        public Session[] ConvertSession(Session[] sessions, int bufferSize)
        {
            Core.Core core = CoreFactory.GetCore();
            // converted[i] matches sessions[i] by index and name; new Session objects are built,
            // so the input sessions get no added items.
            Session[] converted = new Session[sessions.Length];
            for (int i = 0; i < sessions.Length; i++)
            {
                converted[i] = new Session(sessions[i].Name);
                foreach (SessionItem item in sessions[i].Items)
                {
                    if (item.Direction == SessionItem.DirectionType.Output)
                    {
                        // Every Output item goes through GetBlockMessages whatever its length, and
                        // each returned block becomes its own Output item, in order.
                        foreach (IMessage block in core.GetBlockMessages(item.Message, bufferSize))
                            converted[i].AddCommand(block, item.Direction);
                    }
                    else
                        converted[i].AddCommand(item.Message, item.Direction);
                }
            }
            return converted;
        }

        public bool SessionIsVoid(Session session)
        {
            // A session is void only when it has no items of either direction.
            return session.Items.Count == 0;
        }

        /// <summary>The frames received in the session.</summary>
        public SessionItem[] GetSessionItem(Session session)
        {
            // Output items are left out, and the Input items keep their order from session.Items.
            return session.Items.FindAll(item => item.Direction == SessionItem.DirectionType.Input).ToArray();
        }
    }
}
