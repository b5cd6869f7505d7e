/*
 * Creates plugin instances for model entities and moves their values in and out. CreatePlugin
 * passes the entity's PluginInstance and the caller's plugin parameters to
 * GalviVexUtility.PluginsHelper. It returns null when creation fails or the result is not a
 * PluginManagerBase. SetPluginValue and GetPluginValue use PluginInstance.PluginUseSetValues to
 * choose the exchange format: either a one-element ArrayList through SetValues/GetValues, or an
 * XML string through SetXmlData/GetXmlData. InitPluginsUtility pushes the stored Value of every
 * Plugin-type entity in a model into its plugin.
 */
using System;
using System.Collections.Generic;

using CalraVia.GalviVex.Model;

using CalraVia.GUI.Plugins.Common;
using CalraVia.GalviVex.Utility;

namespace CalraVia.GalviVex.Managers
{
    class PluginManager
    {
        internal static PluginManagerBase CreatePlugin(ModelEntity modelEntity)
        {
            object retObject;
            Exception exp;

            // The exception reported by the helper is dropped, so a failed creation reaches the
            // caller only as a null result.
            if (!GalviVexUtility.PluginsHelper.CreatePlugin(modelEntity.PluginInstance,
                GalviVexUtility.GetPluginParametersFromCaller(),                
                out retObject,
                out exp))
            {               
                return null;
            }

            // Because of the `as` cast, a created object of another type also yields null, just
            // like a failed creation.
            return retObject as PluginManagerBase;
        }

        /// <summary>
        /// setta il value ai plugin all' avvio del modulo
        /// Prima vado a recuperare i plugin e poi glie ne setto il valore associato
        /// 
        /// </summary>
        /// <param name="model">entities da cui recuperare i plugin</param>
        internal static void InitPluginsUtility(Entities model)
        {

            List<ModelEntity> entities = model.GetEntities(ModelEntityType.Plugin);

            entities.ForEach(SetPluginValue);
        }

        internal static void SetPluginValue(ModelEntity ntt)
        {
            // The flag fixes the format on both sides: the value is sent as the single element of
            // an ArrayList, and GetPluginValue reads it back from element 0.
            if (ntt.PluginInstance.PluginUseSetValues)
            {
                System.Collections.ArrayList values = new System.Collections.ArrayList();
                values.Add(ntt.Value);
                ((PluginManagerBase)ntt.Plugin).SetValues(values);
            }
            else
            {
                ((PluginManagerBase)ntt.Plugin).SetXmlData(ntt.Value);

            }
        }

        internal static string GetPluginValue(ModelEntity ntt)
        {
            if (ntt.PluginInstance.PluginUseSetValues)
            {
                System.Collections.ArrayList values = ((PluginManagerBase)ntt.Plugin).GetValues();
                // Only the first element is read, and the cast throws InvalidCastException if that
                // element is not a string.
                return (string)values[0];

            }
            else
            {
                return ((PluginManagerBase)ntt.Plugin).GetXmlData();
            }
        }
    } 
}
