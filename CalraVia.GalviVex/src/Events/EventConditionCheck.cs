/*
 * Decides whether an event's condition holds and collects the model entities it applies to. Check
 * passes the string-comparison operators to CheckEvent. CheckEvent gets the candidates from
 * GetAffectedEntities on the event's origin side and tests each value with CheckValue. Check can
 * then narrow the result to the grid row named by originId. GetAffectedEntities is also called
 * with origin false to resolve the entities on the target side.
 */
using System;
using System.Collections.Generic;
using System.Xml.XPath;
using System.Linq;
using CalraVia.Core.Exceptions;
using CalraVia.GalviVex.Localization;
using CalraVia.GalviVex.Parser;
using CalraVia.GalviVex.Model;
using CalraVia.GalviVex.Gui.DynamicGrid;
using Janus.Windows.GridEX;

namespace CalraVia.GalviVex.Events {
    //Classe che viene utilizzata per controllare se un evento deve o meno scattare
    internal class EventConditionCheck {
        /// <summary>
        /// Returns true only when at least one entity passes the condition and, if an originId is
        /// given, that filter too. affectedEntities is always assigned, even when the result is
        /// false.
        /// </summary>
        internal static bool Check(Entities model, Model.Event e, out List<ModelEntity> affectedEntities, string originId) {
            bool b = false;
            switch (e.CondOperator)
            {
                case ConditionOperator.Equal:
                case ConditionOperator.NotEqual:
                case ConditionOperator.In:
                case ConditionOperator.ContainsStr:
                case ConditionOperator.StartWith:
                case ConditionOperator.EndWith:
                    // Only these six operators are evaluated. GreaterThan, GreaterEqualThan,
                    // LessEqualThan and any other operator go to default, which gives an empty
                    // list, leaves b false and returns false at the next check.
                    b = CheckEvent(model, e, out affectedEntities);
                    break;
                case ConditionOperator.GreaterThan:
                case ConditionOperator.GreaterEqualThan:
                case ConditionOperator.LessEqualThan:
                default: affectedEntities = new List<ModelEntity>();
                    break;
            }
            //1) Controlla la validita' dell'evento
            if (!b)
                return false;

            //2) Filtro in base all'entita' modificata
            if(!string.IsNullOrEmpty(originId))
            {
                // With an origin id, only grid cells whose EntityId equals originId are kept, so
                // parameters and cells of other rows are dropped. For example, matches in rows "3"
                // and "5" with originId "5" leave only the row-5 cell.
                var grEntities = affectedEntities
                .Where(dep => dep is GridCellEntity)
                .Select(dep => dep as GridCellEntity);
                var deps = grEntities.Where(ntt => ntt.EntityId!=null && ntt.EntityId.Equals(originId));
                affectedEntities = new List<ModelEntity>();
                foreach (var d in deps.ToList())
                {
                    affectedEntities.Add(d);
                }
            }
            else
            {
                //filtro nothing...
            }
            // This can be false after a successful check when the origin filter removes every
            // match.
            return affectedEntities.Count != 0;
        }

        #region Check depeding on condition type

        /// <summary>
        /// Any exception from the lookup or comparison, for example an In condition with a null
        /// ConditionValue, is turned into a false result with an empty list.
        /// </summary>
        private static bool CheckEvent(Entities model, Event e, out List<ModelEntity> affected) {
            try {
                var entities = GetAffectedEntities(model, e);
                var affectedEnt = entities
                    .Where(ntt => CheckValue(ntt.Value, e.ConditionValue, e.CondOperator));
                affected = affectedEnt.ToList();
                return affected.Count != 0;
            }
            catch (Exception) {
                affected = new List<ModelEntity>();
                return false;
            }
        }

        /// <summary>
        /// Equal, NotEqual, Contains, StartsWith and EndsWith use the .NET string methods without a
        /// comparison argument. A null entity value is never a match, not even for NotEqual.
        /// </summary>
        private static bool CheckValue(string value, string compareValue, ConditionOperator oper) {
            switch (oper) {
                case ConditionOperator.Equal:
                    return value != null && value.Equals(compareValue);
                case ConditionOperator.NotEqual:
                    return value != null && !value.Equals(compareValue);
                case ConditionOperator.ContainsStr:
                    return value != null && value.Contains(compareValue);
                case ConditionOperator.StartWith:
                    return value != null && value.StartsWith(compareValue);
                case ConditionOperator.EndWith:
                    return value != null && value.EndsWith(compareValue);
                case ConditionOperator.In:
                    if (value == null) {
                        return false;
                    }

                    // The In list is pipe-separated, and each item is trimmed but the entity value
                    // is not. For example, "a | b" gives "a " and " b", which become "a" and "b",
                    // so the value "b" matches but " b" does not.
                    var parts = compareValue.Split('|');
                    bool v = false;
                    for (int j = 0; j < parts.Length; j++)
                        if (value.Equals(parts[j].Trim())) {
                            v = true;
                            break;
                        }
                    return v;
                default:
                    return false;
            }
        }

        #endregion Check depeding on condition type

        /// <summary>
        /// Defaults to the origin side, which is what condition checking uses.
        /// </summary>
        internal static List<ModelEntity> GetAffectedEntities(Entities model, Event e) {
            return GetAffectedEntities(model, e, true);
        }

        internal static List<ModelEntity> GetAffectedEntities(Entities model, Event e, bool origin) {
            // origin true resolves e.Origin and false resolves e.Target. The same EntityID rule
            // applies to both sides.
            string referenceName = origin ? e.Origin : e.Target;
            List<ModelEntity> res = new List<ModelEntity>();

            //Leggo tutte le entita' in base alla chiave, 
            //Se entityID e' vuoto allora la chiave si riferisce ad un parametro normale, 
            //Altrimenti posso avere anche piu' entita' legata a quella regola.
            if (string.IsNullOrEmpty(e.EntityID)) {
                // Without an EntityID the name refers to one plain parameter, so the list holds
                // exactly one element, whatever GetParameter returns.
                res.Add(model.GetParameter(referenceName));
            }
            else {
                //Ottengo TUTTE le entita' dinamiche con ID == Event.EntityID
                var entities = model.GetDynamicEntities(e.EntityID);
                //Per ogni entita' controllo se in realta' hanno una GridCellEntity con key == Event.Origin
                //e scrivo il valore in quell'entita'
                foreach (var gntt in entities)
                foreach (var gcell in gntt.Entities)
                    if (gcell.Model.Key.Equals(referenceName)) 
                        res.Add(gcell); 
            }
            // For dynamic entities, the list gets one cell per grid entity whose cell model key
            // equals the reference name. It is empty when none match.
            return res;
        }
    }
}
