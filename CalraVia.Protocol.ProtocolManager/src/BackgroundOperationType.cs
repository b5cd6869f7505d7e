namespace CalraVia.Protocol.ProtocolManager
{
    /// <summary>
    /// Operations that run without the progress dialog (the Modbus handler's).
    /// </summary>
    public enum BackgroundOperationType
    {
        ModbusHandlerStandbyMode,
        ModbusHandlerLog,
        ModbusHandlerStopMonitoring,
        ModbusHandlerStartMonitoring,
        ModbusHandlerPrintToFile,
        ModbusHandlerGetDataForControl,
        OP_LAUNCH_MODBUS_TEST
    }
}
