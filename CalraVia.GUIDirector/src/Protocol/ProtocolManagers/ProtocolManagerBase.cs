/*
 * Holds a time zone and device attributes as protected properties, so only this class and types
 * derived from it can read or set them.
 */
using System;
using System.Windows.Forms;
using CalraVia.Protocol.ProtocolManager;
using CalraVia.Protocol.ProtocolManager.Parameters;
using CalraVia.GUIDirector.Utilities;
using CalraVia.Protocol.ProtocolManager.Model;
using CalraVia.GUIDirector.Protocol.ProtocolInfos;


namespace CalraVia.GUIDirector.Protocol.ProtocolManagers
{
    internal class ProtocolManagerBase
    {
        protected string TimeZone { get; set; }

        protected DeviceAttributes DeviceAttributes { get; set; }


    }
}
