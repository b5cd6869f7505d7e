using CalraVia.SdcComponent;

namespace CalraVia.SDC.Model
{
    /// <summary>
    /// A control of a step: the component type to create, the column that shows it and its configuration
    /// </summary>
    internal class SDCControlModel
    {
        internal int Id { get; set; }
        internal int StepId { get; set; }
        internal int ColumnId { get; set; }
        internal int ComponentId { get; set; }
        internal string ControlType { get; set; }
        internal SDCComponentConfiguration Configuration { get; set; }
    }
}
