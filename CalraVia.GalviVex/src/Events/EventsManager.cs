/*
 * Fires events once their conditions hold. Exec and ExecInit call EventConditionCheck.Check, gate
 * on RunOnRuntime or RunOnInit, and for each matching entity resolve a target with
 * GetTargetEntity, then apply it through EventsRunner.Run. ExecAllInit repeats the init events
 * until a pass fires nothing or the cycle limit is reached. The first ExecByOrigin overload
 * follows recursive events from origin to target up to a depth limit. The second overload fires
 * the events of one edited grid row.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using CalraVia.GalviVex.Model;
using CalraVia.GalviVex.Parser;
using Janus.Windows.GridEX;
using CalraVia.GalviVex.Gui.DynamicGrid;
using CalraVia.GalviVex.Localization;
using CalraVia.Core.Exceptions;
using System.Linq;

namespace CalraVia.GalviVex.Events {
    internal class EventsManager {
        private static bool Exec(Event e, Entities model, XmlDocument projectXml) {
            return Exec(e, model, projectXml, null);
        }

        /// <summary>
        /// Returns true only if the condition matched and the event is a runtime event. originId,
        /// when given, restricts the matches to one grid row.
        /// </summary>
        private static bool Exec(Event e, Entities model, XmlDocument projectXml, string originId) {
            List<ModelEntity> entities;
            if (EventConditionCheck.Check(model, e, out entities, originId)) {
                if (e.RunOnRuntime()) {
                    foreach (var ent in entities) {
                        ModelEntity target = GetTargetEntity(model, ent, e);
                        EventsRunner.Run(model, e, projectXml, target);
                        // Each entity that fired has its RunEvent flag cleared after its target
                        // has been updated.
                        ent.RunEvent = false;
                    }
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Same flow as Exec, but gated on RunOnInit and never filtered by origin, so every
        /// matching row fires.
        /// </summary>
        private static bool ExecInit(Event e, Entities model, XmlDocument projectXml) {
            List<ModelEntity> entities;
            if (EventConditionCheck.Check(model, e, out entities, null))
            {
                if (e.RunOnInit())
                {
                    foreach (var ent in entities)
                    {
                        ModelEntity target = GetTargetEntity(model, ent, e);
                        EventsRunner.Run(model, e, projectXml, target);
                        ent.RunEvent = false;
                    }
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// A maxCycle of zero or less means no limit. For example, with maxCycle 3 and init events
        /// that keep firing, the loop stops after three passes.
        /// </summary>
        internal static void ExecAllInit(int maxCycle, Entities model, XmlDocument projectXml)
        {
            int numCycle = 0;
            bool runAgain = false;
            do
            {
                numCycle++;
                 runAgain = false;
                 //Per ogni evento RunOnInit == true
                 var evtList = model.GetEventsToRunOnInit();
                 // runAgain becomes true if any init event fired in this pass, since later events
                 // can change values that earlier conditions read.
                 evtList.ForEach(ev => { runAgain |= ExecInit(ev, model, projectXml); });
                 //runAgain meina che nel manager eventi e' stato eseguito almeno un evento "init"
                 //se runAgain == false significa che nessun evento "init" e' stato eseguito
                 //pertanto e' possibile terminare la ricorsivita' del manager
            } while (runAgain && (maxCycle <= 0 || numCycle < maxCycle));
        }

        internal static void ExecByOrigin(string origin, int maxCycle, Entities model, XmlDocument projectXml)
        {
            ExecByOrigin(origin, maxCycle, 0, model, projectXml);
            
        }

        /// <summary>
        /// numCycle counts recursion depth along one chain, not total calls. With maxCycle 2 the
        /// first call is at depth 1 and its recursive call at depth 2, and a further call at depth
        /// 3 returns at once.
        /// </summary>
        private static void ExecByOrigin(string origin, int maxCycle, int numCycle, Entities model, XmlDocument projectXml)
        {
            numCycle++;
            if (maxCycle > 0 && numCycle > maxCycle)
            {
                return;
            }
            //Cerco nella lista degli eventi quali eventi hanno nella parte origin il riferimento
            //a colui che si e' appena modificato (ossia physAddr)
            //E cosi' facendo simulo che per ogni evento appena eseguito viene triggerato l'uguale
            var entityEvents = model.GetEventsByOrigin(origin);
            entityEvents.ForEach(e => {
                // Conditions are checked without an origin id here, so all matching rows fire.
                bool wasran = Exec(e, model, projectXml);
                // Only a fired, recursive event continues the chain, using its Target as the next
                // origin.
                if (wasran && e.Recursive)
                        ExecByOrigin(e.Target, maxCycle, numCycle, model, projectXml);
            });
            
        }

        internal static void ExecByOrigin(string originEntityId, string originKey, string originId, Entities model, XmlDocument projectXml) {
            var entityEvents = model.GetEventsByOrigin(originEntityId, originKey);
            foreach (var e in entityEvents) {
                Exec(e, model, projectXml, originId);
            }
        }

        /// <summary>
        /// Pairs the entity that triggered the event with the entity the event acts on, read from
        /// the target side of the event.
        /// </summary>
        private static ModelEntity GetTargetEntity(Entities model, ModelEntity publisher, Event e) {
            try
            {
                            List<ModelEntity> entities = EventConditionCheck.GetAffectedEntities(model, e, false);


            if (publisher is Parameter)
            {
                // A parameter publisher gets the first target entity.
                return entities[0];
            }
            else if(publisher is GridCellEntity)
            {
                var publ = publisher as GridCellEntity;

            var gntts = entities
            .Where(dep => dep is GridCellEntity)
            .Select(dep => dep as GridCellEntity)
            .ToList();

            // A grid-cell publisher gets the target cell in the same grid row, matched by equal
            // EntityId. First throws if no such cell exists.
            var ss = gntts 
            .Where(ntt => ntt.EntityId.Equals(publ.EntityId));
            

            return ss.First();
            }
            else
            {
                // Any other publisher type is an error. Like an empty list or no row match, it
                // ends up as the localized target-not-found error.
                throw new Exception();
            }
            }
            catch (Exception ex)
            {
                // A BTException passes through unchanged, and every other failure is wrapped with
                // the event id.
                if (ex is BTException) throw ex;
                else
                {
                    throw new BTException(Localize.GetString("err.Events.TargetValueNotFound", e.Id));
                }
            }
        }
    }
}
