/*
 * Defines event start times and the actions an event can perform.
 */
using System;
namespace CalraVia.GalviVex.Model
{
    /// <summary>
    /// The implicit values 0, 1 and 2 let OnInit | Runtime combine to 3.
    /// </summary>
    [Flags]
    internal enum EventStart
    {
        Undefined,
        OnInit,
        Runtime
    }

    internal enum EventTypes
    {
        undefined,
        enable_property,
        disable_property,
        hide_property,
        show_property,
        set_property_value,
        reset_to_default,
        run_enable_dynamic_node,
        run_disable_dynamic_node,
        change_regexp
    }
}
