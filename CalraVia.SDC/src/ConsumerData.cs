/*
 * Declares two delegate types: one maps an object argument to data, one returns a bool.
 */
namespace CalraVia.SDC
{
    public delegate object GetDataForControlEventHandler(object arg);
    public delegate bool TrySaveRequiredEventHandler();
}
