using System.Collections.Generic;

namespace CalraVia.SDC.Model
{
    /// <summary>
    /// An event of the bus: its type, the component that publishes it and the components that subscribe to it
    /// </summary>
    internal class Event
    {
        internal Event(string eventType, int publisherId)
        {
            EventType = eventType;
            PublisherId = publisherId;
            Subscribers = new List<int>();
        }

        internal string EventType { get; private set; }
        internal int PublisherId { get; private set; }
        internal List<int> Subscribers { get; private set; }
    }
}
