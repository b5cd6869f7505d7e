namespace CalraVia.SdcComponent.Interfaces
{
    /// <summary>
    /// A component that exports its data as CSV
    /// </summary>
    public interface IExportCsv
    {
        void ExportCSV(string defaultPath);
    }
}
