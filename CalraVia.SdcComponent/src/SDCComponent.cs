/*
 * Base class for the panel's components. It stores the nine constructor values as properties that
 * outside code can read but not replace, and leaves Init, Draw and TheControl to derived classes.
 * The component talks to the panel through the single SDCEventRaised bus, with its Id as the
 * publisher. Errors and project changes go over that same bus, packed into parameter dictionaries
 * under fixed keys.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Xml;
using CalraVia.Core.Logging;
using CalraVia.Core.Resources;
using CalraVia.GUI.Template.v2;

namespace CalraVia.SdcComponent
{
    /// <summary>
    /// A component of the configuration panel (SDC): the panel creates it by reflection with the constructor's
    /// nine arguments, shows its control and routes its events over the event bus.
    /// </summary>
    public abstract class SDCComponent
    {
        #region Events

        /// <summary>
        /// An event raised by the component, with the component's id as publisher
        /// </summary>
        public event SDCEventHandler SDCEventRaised;

        #endregion

        #region Constructors

        /// <summary>
        /// Only stores its arguments; derived classes must pass all nine through, and nothing here
        /// checks them for null.
        /// </summary>
        protected SDCComponent(string applicationName, SDCComponentConfiguration configuration, string language, string basePath, string workingFolder, bool textId, BTThemeParser themeParser, Logger logger, TxtResourceManager callerResourceManager)
        {
            ApplicationName = applicationName;
            Configuration = configuration;
            Language = language;
            BasePath = basePath;
            WorkingFolder = workingFolder;
            TextId = textId;
            ThemeParser = themeParser;
            Logger = logger;
            CallerResourceManager = callerResourceManager;
        }

        #endregion

        #region Properties

        /// <summary>
        /// RaiseEvent sends this value as the publisher id, so it has to be set before the
        /// component raises anything.
        /// </summary>
        public int Id { get; set; }

        public int StepId { get; set; }

        public string ApplicationName { get; private set; }

        public SDCComponentConfiguration Configuration { get; private set; }

        /// <summary>
        /// Derived classes may replace the language, for example when they are relabelled.
        /// </summary>
        public string Language { get; protected set; }

        public string BasePath { get; private set; }

        /// <summary>
        /// Public set and SetWorkingFolder both write the same value; overrides of SetWorkingFolder
        /// can add their own work on top.
        /// </summary>
        public string WorkingFolder { get; set; }

        public bool TextId { get; private set; }

        public BTThemeParser ThemeParser { get; private set; }

        public Logger Logger { get; private set; }

        public TxtResourceManager CallerResourceManager { get; private set; }

        /// <summary>
        /// The control that the panel shows
        /// </summary>
        public abstract UserControl TheControl { get; }

        #endregion

        #region Public Methods

        public abstract void Init();

        public abstract void Draw();

        public virtual void Redraw()
        {
        }

        public virtual void Dispose()
        {
        }

        public virtual void SetWorkingFolder(string workingFolder)
        {
            WorkingFolder = workingFolder;
        }

        public virtual void SetMHZFile(string mhzFile)
        {
        }

        public virtual void ProjectSaving()
        {
        }

        /// <summary>
        /// An event of the bus to which the component subscribed
        /// </summary>
        public virtual object ManageEvent(string eventType, Dictionary<string, object> parameters)
        {
            // Returning null tells the publisher that this component has no answer.
            return null;
        }

        #endregion

        #region Protected Methods

        protected object RaiseEvent(string eventType, Dictionary<string, object> parameters)
        {
            // With no subscriber the event is dropped and the caller gets null.
            if (SDCEventRaised == null)
            {
                return null;
            }
            // When several handlers are subscribed, the caller gets only the last handler's return
            // value, as with any multicast delegate.
            return SDCEventRaised(eventType, Id, parameters);
        }

        protected void RaiseErrorCollectedEvent(object sender, Exception exception)
        {
            Dictionary<string, object> parameters = new Dictionary<string, object>();
            // Subscribers read this event by the keys "sender" and "exception", so renaming a key
            // breaks them.
            parameters.Add("sender", sender);
            parameters.Add("exception", exception);
            RaiseEvent("ErrorCollected", parameters);
        }

        protected void RaiseProjectModifiedEvent(object sender, int componentId, XmlDocument projectXml)
        {
            Dictionary<string, object> parameters = new Dictionary<string, object>();
            parameters.Add("sender", sender);
            // The componentId passed here can differ from Id, which travels separately as the
            // publisher.
            parameters.Add("componentId", componentId);
            parameters.Add("projectXml", projectXml);
            RaiseEvent("ProjectModified", parameters);
        }

        #endregion
    }
}
