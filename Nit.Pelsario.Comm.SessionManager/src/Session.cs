using System;
using System.Collections.Generic;
using Nit.Pelsario.Comm.Command;
using Nit.Pelsario.Comm.Core;

namespace Nit.Pelsario.Comm.SessionManager
{
    /// <summary>
    /// A list of frames run in order through the Core singleton: each Output frame is sent; the Input
    /// frames that follow it must arrive next (same FT and FC), else an ExecuteAck must. A NACK ends
    /// the session with <see cref="ExecuteOk"/> false; errors of the link end it with OnInternalSessionError.
    /// </summary>
    public class Session
    {
        public delegate void OnInternalSessionResultEventHandler(Session session);
        public delegate void OnInternalSessionErrorEventHandler(Core.Core.Error error);

        public event OnInternalSessionResultEventHandler OnInternalSessionResult;
        public event OnInternalSessionErrorEventHandler OnInternalSessionError;

        private readonly List<SessionItem> _items = new List<SessionItem>();
        private int _current;
        private Core.Core _core;

        public Session(string name)
        {
            Name = name;
        }

        public string Name { get; set; }

        /// <summary>False when the device answered NACK.</summary>
        public bool ExecuteOk { get; private set; }

        internal List<SessionItem> Items
        {
            get { return _items; }
        }

        public void AddCommand(IMessage message, SessionItem.DirectionType direction)
        {
            _items.Add(new SessionItem(message, direction));
        }

        /// <summary>With <paramref name="copy"/> the session keeps a copy, so the caller may go on changing its frame.</summary>
        public void AddCommand(IMessage message, SessionItem.DirectionType direction, bool copy)
        {
            AddCommand(copy ? message.Clone() : message, direction);
        }

        public bool Execute()
        {
            _core = CoreFactory.GetCore();
            _current = 0;
            ExecuteOk = true;
            _core.OnDataReceived += core_OnDataReceived;
            _core.OnError += core_OnError;
            return Step();
        }

        public void Close()
        {
            if (_core != null)
            {
                _core.OnDataReceived -= core_OnDataReceived;
                _core.OnError -= core_OnError;
            }
        }

        private bool Step()
        {
            if (_current == _items.Count)
            {
                Close();
                if (OnInternalSessionResult != null)
                    OnInternalSessionResult(this);
                return true;
            }
            if (_items[_current].Direction == SessionItem.DirectionType.Input)
                return true;
            return _core.SendMessage(_items[_current++].Message);
        }

        private void core_OnDataReceived(object messageReceived)
        {
            IMessage message = (IMessage)messageReceived;
            string name = message.ToString();
            if (name == "ExecuteNack" || name == "ExecuteNackEx")
            {
                ExecuteOk = false;
                _current = _items.Count;
            }
            else if (_current < _items.Count && _items[_current].Direction == SessionItem.DirectionType.Input)
            {
                IMessage expected = _items[_current].Message;
                if (expected.FieldFT != message.FieldFT || BitConverter.ToString(expected.FieldFC) != BitConverter.ToString(message.FieldFC))
                {
                    core_OnError(Core.Core.Error.UnexpectedMessage);
                    return;
                }
                _items[_current++].Message = message;
            }
            else if (name != "ExecuteAck")
            {
                core_OnError(Core.Core.Error.UnexpectedMessage);
                return;
            }
            Step();
        }

        private void core_OnError(Core.Core.Error error)
        {
            Close();
            if (OnInternalSessionError != null)
                OnInternalSessionError(error);
        }
    }
}
