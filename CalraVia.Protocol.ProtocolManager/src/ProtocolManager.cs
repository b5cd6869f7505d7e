using System;
using System.Threading;
using System.Windows.Forms;
using CalraVia.Protocol.ProtocolManager.Model;
using CalraVia.Protocol.ProtocolManager.Operations;
using CalraVia.Protocol.ProtocolManager.Providers;

namespace CalraVia.Protocol.ProtocolManager
{
    /// <summary>
    /// Runs the operations of a MultiDeviceInfo (upload, download, firmware update, device
    /// information) on each of its devices, behind a progress dialog.
    /// </summary>
    public partial class ProtocolManager
    {
        private ProgressDialog _dialog;

        /// <summary>Raised when a provider has read new parameter values from a device.</summary>
        public event ParametersUpdatedhandler ParametersUpdated;

        public ProtocolProvider CurrentProtocolProvider { get; private set; }

        public ProtocolManager()
        {
            CurrentProtocolProvider = new ProtocolProvider();
        }

        /// <summary>
        /// Shows the progress dialog over parent and runs every operation of every device of
        /// multiDeviceInfo; each ProtocolOperationInfo keeps its own outcome.
        /// </summary>
        /// <param name="themeParser">the application's theme (the dialog keeps the system look)</param>
        /// <param name="tmpFolder">where received and extracted files go</param>
        /// <param name="upnpSelectionMode">whether devices may be picked from the network; only the given devices are used</param>
        /// <param name="showLog">keep the dialog open at the end, showing the log</param>
        /// <param name="closeAtEnd">close the dialog when the operations end</param>
        /// <param name="operationCorrectlyCompleted">whether every operation ended well</param>
        public void LaunchGUI(Form parent, object themeParser, string applicationName, string language, string brand,
            string tmpFolder, MultiDeviceInfo multiDeviceInfo, UPNPSelectionMode upnpSelectionMode,
            string localizedStringsFolder, short logLevel, string timeZone, int checkMode,
            bool showLog, bool closeAtEnd, out bool operationCorrectlyCompleted)
        {
            bool result = false;
            using (_dialog = new ProgressDialog(applicationName))
            {
                var worker = new Thread(() =>
                {
                    result = Run(multiDeviceInfo, tmpFolder, logLevel);
                    _dialog.Finish(closeAtEnd && !showLog);
                }) { IsBackground = true };
                _dialog.Shown += (sender, e) => worker.Start();
                _dialog.ShowDialog(parent);
                worker.Join();
            }
            _dialog = null;
            operationCorrectlyCompleted = result;
        }

        private bool Run(MultiDeviceInfo multiDeviceInfo, string tmpFolder, short logLevel)
        {
            bool allDone = true;
            foreach (SingleDeviceInfo device in multiDeviceInfo.DeviceInfos)
            {
                foreach (ProtocolOperationInfo operation in device.Operations)
                {
                    Report(operation.OperationType + " ...");
                    try
                    {
                        RunOperation(multiDeviceInfo.ManagedProtocolProvider, device, operation, tmpFolder, logLevel);
                        operation.OperationCorrectlyCompleted = true;
                        Report(operation.OperationType + " done.");
                    }
                    catch (Exception ex)
                    {
                        operation.ErrorMessage = ex.Message;
                        allDone = false;
                        Report(operation.OperationType + " failed: " + ex.Message);
                    }
                }
            }
            return allDone;
        }

        private void RunOperation(ManagedProtocolProvider protocol, SingleDeviceInfo device, ProtocolOperationInfo operation, string tmpFolder, short logLevel)
        {
            BTESUSingleDeviceInfo btesu = device as BTESUSingleDeviceInfo;
            PELSARIOSingleDeviceInfo pelsario = device as PELSARIOSingleDeviceInfo;
            switch (operation.OperationType)
            {
                case OperationType.START_FW_UPDATE:
                    string password = btesu != null ? btesu.ServicePackPassword : pelsario?.ServicePackPassword;
                    FirmwareOperations.UpdateFirmware(this, device, operation, password, tmpFolder, logLevel);
                    return;
                case OperationType.START_UPLOAD when btesu != null:
                    BTESUOperations.Upload(btesu, operation, tmpFolder);
                    return;
                case OperationType.START_DOWNLOAD when btesu != null:
                    BTESUOperations.Download(btesu, operation);
                    return;
                case OperationType.START_GET_DEVICE_INFO when btesu != null:
                    device.DeviceInformations = BTESUOperations.GetDeviceInfo(btesu, operation);
                    return;
                case OperationType.START_UPLOAD when pelsario != null:
                    PelsarioOperations.Upload(this, pelsario, operation, tmpFolder);
                    return;
                case OperationType.START_DOWNLOAD when pelsario != null:
                    PelsarioOperations.Download(this, operation);
                    return;
                case OperationType.START_GET_DEVICE_INFO when pelsario != null:
                    device.DeviceInformations = PelsarioOperations.GetDeviceInfo(this, operation);
                    return;
                default:
                    throw new NotSupportedException(operation.OperationType + " is not available for " + protocol + " devices in this build");
            }
        }

        internal void Report(string message)
        {
            if (_dialog != null)
                _dialog.AddLine(message);
        }

        internal void Progress(int value, int maxValue)
        {
            if (_dialog != null)
                _dialog.SetProgress(value, maxValue);
        }

        internal bool AskIfContinue(string message)
        {
            return _dialog != null && _dialog.AskIfContinue(message);
        }
    }
}
