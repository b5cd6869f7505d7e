/*
 * Extends PelsarioManager so that building multi-device info also sets the shared AppHelper.Mdev
 * device context to Normal once the base work finishes.
 */
using CalraVia.Protocol.ProtocolManager.Model;
using System.Windows;
using CalraVia.Pelsario.ServerMD;
using CalraVia.GUIDirector.Managers;

namespace CalraVia.GUIDirector.Protocol.ProtocolManagers
{
    internal class PelsarioManagerMD : PelsarioManager
    {
        public PelsarioManagerMD(DeviceAttributes deviceAttributes, string timeZone)
            : base(deviceAttributes, timeZone)
        { 
        }


        public override void CreateMultiDeviceInfo()
        {
            base.CreateMultiDeviceInfo();
            // Runs after the base call, so Normal replaces any context the base method may have
            // set.
            AppHelper.Mdev.DeviceContext = DeviceContext.Normal;
        }
    }
}
