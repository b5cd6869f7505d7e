/*
 * Keeps two separate collections. The first holds the component declarations read once from the
 * SDC XML, used to find and load each component's assembly by name. The second holds the live
 * component objects added later, which the manager queries by id, by step or by implemented
 * interface. Each added component's events pass through one handler that relays them to this
 * manager's own listener. Step-scoped helpers drive data exchange between linked components and
 * the search for the step that manages a validity item.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.SdcComponent;
using CalraVia.SdcComponent.Interfaces;
using CalraVia.SDC.Localization;
using CalraVia.SDC.Model;

namespace CalraVia.SDC.Manager
{
    /// <summary>
    /// Holds the component declarations of the SDC XML (sdc/components/component) and the created components;
    /// forwards their events to the panel's bus
    /// </summary>
    internal class SDCComponentManager
    {
        #region Events

        internal event SDCEventHandler SDCEventRaised;

        #endregion

        #region Fields

        /// <summary>
        /// The XPath starts at the document root, so only component nodes directly under
        /// sdc/components are read.
        /// </summary>
        private const string SDC_XML_COMPONENTS = "sdc/components/component";

        /// <summary>
        /// Declarations keep document order and are never removed, not even by Dispose.
        /// </summary>
        private readonly List<Component> _declarations = new List<Component>();
        /// <summary>
        /// Live components are held in the order they were added; the field is not readonly because
        /// Dispose swaps in a new empty list.
        /// </summary>
        private List<SDCComponent> _components = new List<SDCComponent>();

        #endregion

        #region Constructors

        internal SDCComponentManager(XmlDocument doc)
        {
            // Each node is parsed as it is met, so a failure in ParseComponent stops construction.
            foreach (XmlNode node in doc.SelectNodes(SDC_XML_COMPONENTS))
            {
                _declarations.Add(Component.ParseComponent(node));
            }
            AssembliesHelper = new AssembliesHelper();
        }

        #endregion

        #region Properties

        internal AssembliesHelper AssembliesHelper { get; private set; }

        #endregion

        #region Declarations

        internal bool GetComponentByName(string name, out Component component)
        {
            // Exact, case-sensitive match on Name. With duplicate names the first declaration
            // wins, and component is null when false is returned.
            component = _declarations.Find(c => c.Name == name);
            return component != null;
        }

        /// <summary>
        /// Resolves the declaration's Path and hands it to the helper, which skips paths already
        /// loaded, so components declared with the same Path share one load.
        /// </summary>
        internal void LoadAssembly(string name)
        {
            Component component;
            if (!GetComponentByName(name, out component))
            {
                // An undeclared name is an error here, unlike GetComponentByName, which returns
                // false.
                throw new BTException(String.Format(Localize.GetString("err.componentNotFound"), name));
            }
            AssembliesHelper.LoadAssembly(component.Path);
        }

        #endregion

        #region Components

        internal void Add(SDCComponent component)
        {
            _components.Add(component);
            // There is no duplicate check: adding the same component twice subscribes the relay
            // twice, so each of its events would reach SDCEventRaised twice.
            component.SDCEventRaised += Component_SDCEventRaised;
        }

        /// <summary>
        /// Relays a component's event unchanged and returns the listener's answer. With no listener
        /// the result is null; with several, the value of the last one invoked is returned, as for
        /// any multicast delegate.
        /// </summary>
        private object Component_SDCEventRaised(string eventType, int idPublisher, Dictionary<string, object> parameters)
        {
            if (SDCEventRaised == null)
            {
                return null;
            }
            return SDCEventRaised(eventType, idPublisher, parameters);
        }

        internal SDCComponent GetComponent(int id)
        {
            // Returns the first component with this id, or null when none was added.
            return _components.Find(c => c.Id == id);
        }

        internal bool IsComponentInStep(SDCComponent component, int stepId)
        {
            // Checks only the component's own StepId; the component need not be registered with
            // this manager.
            return component.StepId == stepId;
        }

        internal List<SDCComponent> GetAllSDCComponents()
        {
            // Returns a copy, so callers may add or remove entries without touching the manager's
            // list; the components themselves are shared.
            return new List<SDCComponent>(_components);
        }

        internal List<SDCComponent> GetAllSDCComponentsByStep(int stepId)
        {
            // FindAll also builds a new list, kept in the order of Add.
            return _components.FindAll(c => c.StepId == stepId);
        }

        internal List<SDCComponent> GetAllSDCComponentsExceptStep(int stepId)
        {
            return _components.FindAll(c => c.StepId != stepId);
        }

        private List<T> GetAll<T>(IEnumerable<SDCComponent> components) where T : class
        {
            // OfType filters by runtime type and keeps the order; for example, components [A:
            // ILocalizable, B, C: ILocalizable] give [A, C].
            return components.OfType<T>().ToList();
        }

        internal List<ILocalizable> GetAllLocalizableSDCComponents()
        {
            return GetAll<ILocalizable>(_components);
        }

        internal List<SDCComponent> GetAllUpdatableSDCComponents()
        {
            // Unlike the interface helpers, the updatable and filterable lists are returned typed
            // as SDCComponent.
            return _components.FindAll(c => c is IUpdatable);
        }

        internal List<SDCComponent> GetAllFilterableSDCComponents()
        {
            return _components.FindAll(c => c is IFilterable);
        }

        internal List<IManageProject> GetAllComponentThatManageProject()
        {
            return GetAll<IManageProject>(_components);
        }

        internal List<IBabelFishManager> GetAllBabelFishManagers()
        {
            return GetAll<IBabelFishManager>(_components);
        }

        internal List<ILanguageChangeable> GetAllSDCComponentLanguageChangeable()
        {
            return GetAll<ILanguageChangeable>(_components);
        }

        internal List<IStyle> GetIStyleByStep(int stepId)
        {
            // The step-scoped helpers first narrow to the step's components, then filter by
            // interface.
            return GetAll<IStyle>(GetAllSDCComponentsByStep(stepId));
        }

        internal List<IStartStop> GetAllStartStopComponentsByStep(int stepId)
        {
            return GetAll<IStartStop>(GetAllSDCComponentsByStep(stepId));
        }

        internal List<IExportCsv> GetICSVExportsByStep(int stepId)
        {
            return GetAll<IExportCsv>(GetAllSDCComponentsByStep(stepId));
        }

        internal List<IWaiting> GetAllWaitingComponentsByStep(int stepId)
        {
            return GetAll<IWaiting>(GetAllSDCComponentsByStep(stepId));
        }

        internal List<IBTGuiButton> GetIBTGUIButtonByStep(int stepId)
        {
            return GetAll<IBTGuiButton>(GetAllSDCComponentsByStep(stepId));
        }

        #endregion

        #region Data exchange and validation

        /// <summary>
        /// Hands the data of every linked component of the step to the component it is linked to
        /// </summary>
        internal void DoDataExchange(int stepId)
        {
            // Only the given step's components act as sources, while the target is looked up among
            // all components, whatever its step.
            foreach (SDCComponent component in GetAllSDCComponentsByStep(stepId))
            {
                ILinkable linkable = component as ILinkable;
                // Components that are not linkable, or that have no linked id, are skipped.
                if (linkable == null || linkable.GetLinkedComponentId() == null)
                {
                    continue;
                }
                // Example: component 3 linked to 7 hands its GetData result to component 7's
                // SetData. A missing target, a target that is not linkable, or null data means
                // nothing is set and no error is raised.
                ILinkable linked = GetComponent(linkable.GetLinkedComponentId().Value) as ILinkable;
                object data = linkable.GetData();
                if (linked != null && data != null)
                {
                    linked.SetData(data);
                }
            }
        }

        /// <summary>
        /// Leaf to descriptions of the components of the step that manage the project
        /// </summary>
        internal Hashtable GetLeafDescriptionsByStep(int stepId)
        {
            Hashtable result = new Hashtable();
            // Each manager's description is merged into the running result in Add order; a step
            // with no project manager yields an empty table.
            foreach (IManageProject mgr in GetAll<IManageProject>(GetAllSDCComponentsByStep(stepId)))
            {
                result = Utility.SDCUtility.MergeLeafDescriptionHashtable(result, mgr.GetLeafDescription());
            }
            return result;
        }

        internal bool DoesStepManageValidityItem(int stepId, ValidityItem item, out object objectInvolved, out SDCComponent component)
        {
            objectInvolved = null;
            component = null;
            // The first component in Add order that claims the item wins, and later ones are not
            // asked.
            foreach (SDCComponent c in GetAllSDCComponentsByStep(stepId))
            {
                IManageProject mgr = c as IManageProject;
                if (mgr != null && mgr.DoesManageValidityItem(item, out objectInvolved))
                {
                    component = c;
                    return true;
                }
            }
            // On false, component is null while objectInvolved keeps whatever the last queried
            // manager set.
            return false;
        }

        internal bool GetStepThatManageValdityItem(ValidityItem item, out int stepId, out object objectInvolved, out SDCComponent component)
        {
            // Step ids come from the components themselves in order of first appearance. Steps
            // without components are therefore never checked, and the earliest-added step with a
            // claiming component wins.
            foreach (int id in _components.Select(c => c.StepId).Distinct())
            {
                if (DoesStepManageValidityItem(id, item, out objectInvolved, out component))
                {
                    stepId = id;
                    return true;
                }
            }
            // The out values are reset here because the last failed step query may have left
            // objectInvolved set.
            stepId = -1;
            objectInvolved = null;
            component = null;
            return false;
        }

        #endregion

        internal void Dispose()
        {
            foreach (SDCComponent component in _components)
            {
                // Each component is unsubscribed before disposal, so none of its later events
                // reaches the relay.
                component.SDCEventRaised -= Component_SDCEventRaised;
                component.Dispose();
            }
            // Declarations and the assembly helper are kept, so components can be added again
            // after this call.
            _components = new List<SDCComponent>();
        }
    }
}
