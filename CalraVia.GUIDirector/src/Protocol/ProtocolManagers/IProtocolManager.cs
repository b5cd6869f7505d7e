using System;
using System.Windows.Forms;
using CalraVia.Protocol.ProtocolManager;
using CalraVia.Protocol.ProtocolManager.Providers;

namespace CalraVia.GUIDirector.Protocol.ProtocolManagers
{
    /// <summary>
    /// Interface for protocol provider(s).
    /// </summary>
    internal interface IProtocolManager
    {
        /// <summary>
        /// Event raised when the provider sets new parameters of devices.
        /// </summary>
        event ParametersUpdatedhandler ParametersUpdated;

        /// <summary>
        /// MultiDevice Info generation
        /// </summary>
        void CreateMultiDeviceInfo();

        void Dispose();

        /// <summary>
        /// Stop the protocol and restart it.
        /// </summary>
        void RecreateProtocolInstance();

        /// <summary>
        /// Stop the protocol.
        /// </summary>
        void StopMonitoring();

        /// <summary>
        /// Start the protocol
        /// </summary>
        void StartMonitoring();

        /// <summary>
        /// Retrieves protocol information for the specified element.
        /// </summary>
        /// <param name="obj">Element to retrieve the information for.</param>
        /// <returns>Information retrieved. Type is dependent on the implementation of the specific provider.</returns>
        object GetDataForControl(object obj);

        string PrintToFile();

        void CloseSession();

        void ActivateLogging(bool active);
    }
}
