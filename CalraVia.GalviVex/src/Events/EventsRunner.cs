/*
 * Applies an event that has fired to the model and keeps the project XML in step. Run first checks
 * that every event type acting on a single entity received one. It then dispatches on the event
 * type. The enable and disable handlers act on a dynamic node named by the event target. The
 * property handlers change the entity passed in. The reset and set-value handlers write the new
 * value back into projectXml.
 */
using System;
using System.Text;
using System.Xml;
using CalraVia.Core.Exceptions;
using CalraVia.GalviVex.Localization;
using CalraVia.GalviVex.Managers;
using CalraVia.GalviVex.Model;
using CalraVia.GalviVex.Parser;
using CalraVia.Core.Validation;
using ProjectsValidity = CalraVia.Core.Validation.ProjectsValidity;


namespace CalraVia.GalviVex.Events {
    internal class EventsRunner {
        /// <summary>
        /// Metodo centrale: applica l'evento all'entita' interessata
        /// </summary>
        internal static bool Run(Entities model, Event e, XmlDocument projectXml, ModelEntity affectedEntity) {
            // Stays false for event types that neither switch handles.
            bool fired = false;

            switch (e.Type) {
                case EventTypes.disable_property:
                case EventTypes.enable_property:
                case EventTypes.hide_property:
                case EventTypes.show_property:
                case EventTypes.reset_to_default:
                case EventTypes.set_property_value:
                case EventTypes.change_regexp:
                    // Property events need a resolved entity. The dynamic-node events ignore
                    // affectedEntity and may receive null.
                    if (affectedEntity == null)
                        throw new BTException(Localize.GetString("err.Events.TargetValueNotFound", e.Id));
                    break;
            }

            switch (e.Type) {
                case EventTypes.run_disable_dynamic_node:
                    fired = RunSetEnabledDynamicNode(model, e, false);
                    break;
                case EventTypes.run_enable_dynamic_node:
                    fired = RunSetEnabledDynamicNode(model, e, true);
                    break;
                case EventTypes.disable_property:
                    fired = RunSetPropertyEnabled(model, e, false, affectedEntity);
                    break;
                case EventTypes.enable_property:
                    fired = RunSetPropertyEnabled(model, e, true, affectedEntity);
                    break;
                case EventTypes.hide_property:
                    fired = RunSetPropertyVisibility(model, e, false, affectedEntity);
                    break;
                case EventTypes.show_property:
                    fired = RunSetPropertyVisibility(model, e, true, affectedEntity);
                    break;
                case EventTypes.reset_to_default:
                    fired = RunResetToDefault(model, e, projectXml, affectedEntity);
                    break;
                case EventTypes.set_property_value:
                    fired = RunSetPropertyValue(model, e, projectXml, affectedEntity);
                    break;
                case EventTypes.change_regexp:
                    fired = RunChangeRegExp(model, e, projectXml, affectedEntity);
                    break;
            }
            return fired;
        }

        private static bool RunSetEnabledDynamicNode(Entities model, Event e, bool enabled) {
            // The node is looked up by the event's Target name, not through the affected entity.
            var d_node = model.GetDynamicNode(e.Target);
            d_node.Enabled = enabled;
            
            return true;
            
        }

        private static bool RunSetPropertyVisibility(Entities model, Event e, bool visible, ModelEntity affectedEntity) {
            affectedEntity.Visible = visible;
            return true;
        }

        private static bool RunSetPropertyEnabled(Entities model, Event e, bool enable, ModelEntity affectedEntity) {
            affectedEntity.Enabled = enable;
            return true;
        }

        /// <summary>
        /// Reset del valore all'interno del file di DB
        /// </summary>
        private static bool RunResetToDefault(Entities model, Event e, XmlDocument projectXml, ModelEntity affectedEntity) {
            // The in-memory reset comes first so the XML write below stores the default value.
            affectedEntity.ResetToDefault();
            if(affectedEntity is Model.Parameter)
            {
                var p = affectedEntity as Model.Parameter;
                XMLConfParser.SetLeaf(projectXml, p.Leaf, p.Value);
            }
            else if(affectedEntity is Model.GridCellEntity)
            {
                var p = affectedEntity as Model.GridCellEntity;
                // A grid cell has no leaf of its own, so the whole dynamic node holding it is
                // written back to the XML.
                var node = model.GetDynamicNode(p.Model.NodeId);
                XMLConfParser.WriteDynamicNodeToXml(projectXml, node);
            }
            return true;
        }

        private static bool RunChangeRegExp(Entities model, Event e, XmlDocument projectXml, ModelEntity affectedEntity)
        {
            // The event's TargetValue becomes the new pattern, and the current value is checked
            // again at once so its validity reflects the new pattern.
            affectedEntity.RegExp = e.TargetValue;
            // refresh validity
            ProjectsValidity.ValidityItem validity;
            if (!ValidatorManager.DoRegExpCheckOnly(affectedEntity, affectedEntity.Value, out validity, true))
            {
                affectedEntity.FormalValidity = validity;
            }
            // The validity returned by the check is stored whatever the check returned.
            affectedEntity.FormalValidity = validity;
            return true;

        }

        private static bool RunSetPropertyValue(Entities model, Event e, XmlDocument projectXml, ModelEntity affectedEntity) {
            // With TargetLocalize set, TargetValue is a localization key and the localized text is
            // stored instead of the key.
            affectedEntity.Value = !e.TargetLocalize ?
                e.TargetValue :
                Localize.GetString(e.TargetValue);
            if(affectedEntity.IsPlugin())
            { 
                // Plugin entities also get their new value pushed to the plugin manager before it
                // is persisted.
                PluginManager.SetPluginValue(affectedEntity);
            }
            // Persistence is the same as in RunResetToDefault: a parameter updates its own leaf
            // and a grid cell rewrites its dynamic node.
            if (affectedEntity is Model.Parameter)
            {
                var p = affectedEntity as Model.Parameter;
                XMLConfParser.SetLeaf(projectXml, p.Leaf, p.Value);
            }
            else if (affectedEntity is Model.GridCellEntity)
            {
                var p = affectedEntity as Model.GridCellEntity;
                var node = model.GetDynamicNode(p.Model.NodeId);
                XMLConfParser.WriteDynamicNodeToXml(projectXml, node);
            }
            return true;
        }
    }
}
