/*
 * Parses the SDC XML once, in the constructor, into the panel style and mode, an ordered list of
 * steps with their columns and controls, and an event table that maps a publisher and event type
 * to subscriber ids. After parsing it tracks the current step, which starts at the first step and
 * is moved by index over only the steps still marked valid. Marking a step invalid renumbers the
 * remaining valid steps so their indexes stay consecutive. Dispose drops all state and must be the
 * last call made.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using CalraVia.Core.Exceptions;
using CalraVia.GUIMasterCommon;
using CalraVia.SdcComponent;
using CalraVia.SDC.Localization;
using CalraVia.SDC.Model;
using CalraVia.SDC.Utility;

namespace CalraVia.SDC.Manager
{
    /// <summary>
    /// Reads the steps of the SDC XML (style, mode, steps with their layout and controls, events of the bus)
    /// and keeps the current step.
    /// &lt;sdc style="singlestep|tab|wizard" mode="static|dynamic"&gt;
    ///   &lt;steps&gt;&lt;step id name&gt;&lt;layout&gt;&lt;column id width [type="splitter"]&gt;&lt;panel1 .../&gt;&lt;panel2 .../&gt;&lt;/column&gt;&lt;/layout&gt;
    ///     &lt;controls&gt;&lt;control id columnId type [xmlfilename linkedTo ...]/&gt;&lt;/controls&gt;&lt;/step&gt;&lt;/steps&gt;
    ///   &lt;events&gt;&lt;event type publisher&gt;&lt;subscriber id/&gt;&lt;/event&gt;&lt;/events&gt;
    /// &lt;/sdc&gt;
    /// </summary>
    internal class StepManager
    {
        #region Events

        internal event ErrorCollectedEventHandler ErrorCollected;

        #endregion

        #region Fields

        private const string SDC_XML_ROOT = "sdc";
        private const string SDC_XML_STEPS = "sdc/steps/step";
        private const string SDC_XML_EVENTS = "sdc/events/event";

        private List<Step> _steps = new List<Step>();
        private List<Event> _events = new List<Event>();

        #endregion

        #region Constructors

        internal StepManager(XmlDocument doc)
        {
            XmlNode root = doc.SelectSingleNode(SDC_XML_ROOT);
            // A document without an sdc root is rejected; the steps and events sections may be
            // absent and then simply yield empty lists.
            if (root == null)
            {
                throw new BTException(Localize.GetString("err.stepNotValid"));
            }
            // A missing style means singlestep and a missing mode means static. Unrecognised text,
            // including an empty attribute, maps to Unknown or Undefined rather than failing.
            Style = ParseStyle(GetAttribute(root, "style", "singlestep"));
            SdcMode = ParseMode(GetAttribute(root, "mode", "static"));

            // Indexes follow document order over every step node, starting at 0, independently of
            // the step ids.
            int index = 0;
            foreach (XmlNode stepNode in doc.SelectNodes(SDC_XML_STEPS))
            {
                _steps.Add(ParseStep(stepNode, index++));
            }
            foreach (XmlNode eventNode in doc.SelectNodes(SDC_XML_EVENTS))
            {
                // Event nodes are not wrapped like steps: a missing type, publisher or subscriber
                // id, or a non-numeric one, surfaces as the framework's own exception.
                Event ev = new Event(eventNode.Attributes["type"].Value, int.Parse(eventNode.Attributes["publisher"].Value));
                foreach (XmlNode subscriber in eventNode.SelectNodes("subscriber"))
                {
                    ev.Subscribers.Add(int.Parse(subscriber.Attributes["id"].Value));
                }
                _events.Add(ev);
            }
            // With no step nodes there is no current step.
            CurrentStep = _steps.Count > 0 ? _steps[0] : null;
        }

        #endregion

        #region Properties

        internal SDCStyle Style { get; private set; }

        internal SDCMode SdcMode { get; private set; }

        internal Step CurrentStep { get; private set; }

        #endregion

        #region Methods

        internal IEnumerable<SDCControlModel> GetAllControls()
        {
            List<SDCControlModel> controls = new List<SDCControlModel>();
            // Collects the controls of every step, valid or not, in step order.
            _steps.ForEach(s => controls.AddRange(s.Controls));
            return controls;
        }

        internal Step GetStep(int stepId)
        {
            return _steps.Find(s => s.Id == stepId);
        }

        internal void SetStepNotValid(int stepId)
        {
            Step step = GetStep(stepId);
            if (step == null)
            {
                // An unknown id is ignored.
                return;
            }
            step.Valid = false;
            // the valid steps keep consecutive indexes
            int index = 0;
            // Example: steps A, B and C sit at indexes 0, 1 and 2. Invalidating B leaves A at 0
            // and C at 1, while B keeps its old index 1.
            GetValidSteps().ForEach(s => s.Index = index++);
            if (CurrentStep == step)
            {
                // If the current step was the one invalidated, the first remaining valid step
                // becomes current, or null when none is left.
                CurrentStep = GetValidSteps().Count > 0 ? GetValidSteps()[0] : null;
            }
        }

        internal List<Step> GetValidSteps()
        {
            return _steps.FindAll(s => s.Valid);
        }

        internal void GoToStep(int index)
        {
            // The index is a position among the valid steps, not a step id; SDCUtility does the
            // lookup itself.
            CurrentStep = SDCUtility.GetStepFromIndex(index, GetValidSteps());
        }

        internal int GetStepIndexFromStepId(int stepId)
        {
            Step step = GetStep(stepId);
            // Searches all steps, so an invalidated step still returns its last index; an unknown
            // id gives -1.
            return step == null ? -1 : step.Index;
        }

        internal List<Event> GetEvents(int idPublisher, string eventType)
        {
            // The event type is matched exactly and case-sensitively.
            return _events.FindAll(e => e.PublisherId == idPublisher && e.EventType == eventType);
        }

        internal List<int> GetSubscribers(int idPublisher, string eventType)
        {
            List<int> subscribers = new List<int>();
            // Subscribers of every matching entry are concatenated without removing duplicates;
            // entries [1, 2] and [2] for the same publisher and type give [1, 2, 2].
            GetEvents(idPublisher, eventType).ForEach(e => subscribers.AddRange(e.Subscribers));
            return subscribers;
        }

        internal void Dispose()
        {
            // After this, any method that reads the steps or events dereferences null.
            _steps = null;
            _events = null;
            CurrentStep = null;
        }

        #endregion

        #region Parsing

        private Step ParseStep(XmlNode stepNode, int index)
        {
            Step step;
            try
            {
                // The required attributes are id on the step, and id, columnId and type on each
                // control; name defaults to empty.
                step = new Step(int.Parse(stepNode.Attributes["id"].Value), index, GetAttribute(stepNode, "name", string.Empty));
                // Order counts columns in document order from 0 and is kept apart from the
                // column's id.
                int order = 0;
                foreach (XmlNode columnNode in stepNode.SelectNodes("layout/column"))
                {
                    step.Layout.AddColumn(ParseColumn(columnNode, order++));
                }
                foreach (XmlNode controlNode in stepNode.SelectNodes("controls/control"))
                {
                    SDCControlModel ctrl = new SDCControlModel();
                    ctrl.Id = int.Parse(controlNode.Attributes["id"].Value);
                    ctrl.StepId = step.Id;
                    ctrl.ColumnId = int.Parse(controlNode.Attributes["columnId"].Value);
                    ctrl.ControlType = controlNode.Attributes["type"].Value;
                    // The whole control node is handed to the configuration, which thus receives
                    // any attributes beyond the four read here.
                    ctrl.Configuration = new SDCComponentConfiguration(controlNode);
                    step.Controls.Add(ctrl);
                }
            }
            catch (Exception ex)
            {
                // A BTException from nested parsing is rethrown as is. Anything else, such as a
                // missing attribute or a non-numeric id, becomes the generic localized step error,
                // and its original detail is not carried over.
                if (ex is BTException)
                {
                    throw;
                }
                throw new BTException(Localize.GetString("err.stepNotValid"));
            }
            return step;
        }

        private static Column ParseColumn(XmlNode columnNode, int order)
        {
            int id = int.Parse(columnNode.Attributes["id"].Value);
            // Only the exact lowercase value splitter selects a splitter column, unlike style and
            // mode, which are compared case-insensitively; a splitter needs no width attribute
            // here.
            if (GetAttribute(columnNode, "type", "normal") == "splitter")
            {
                SplitterColumn splitter = new SplitterColumn(columnNode, order);
                // The id is assigned after construction because this constructor takes only the
                // node and the order.
                splitter.Id = id;
                return splitter;
            }
            int width;
            // Normal columns require a width, and SDCUtility splits its text into the number and
            // its WidthType.
            WidthType widthType = SDCUtility.GetWidthAndType(columnNode.Attributes["width"].Value, out width);
            return new Column(ColumnType.Normal, id, width, widthType, order);
        }

        private static SDCStyle ParseStyle(string style)
        {
            // Lower-casing makes the match case-insensitive, so Tab and TAB both give
            // SDCStyle.Tab.
            switch (style.ToLower())
            {
                case "tab":
                    return SDCStyle.Tab;
                case "wizard":
                    return SDCStyle.Wizard;
                case "singlestep":
                    return SDCStyle.SingleStep;
                default:
                    return SDCStyle.Unknown;
            }
        }

        private static SDCMode ParseMode(string mode)
        {
            switch (mode.ToLower())
            {
                case "static":
                    return SDCMode.Static;
                case "dynamic":
                    return SDCMode.Dynamic;
                default:
                    return SDCMode.Undefined;
            }
        }

        private static string GetAttribute(XmlNode node, string name, string defaultValue)
        {
            // An absent attribute yields the default, but a present empty one yields the empty
            // string.
            return node.Attributes[name] == null ? defaultValue : node.Attributes[name].Value;
        }

        #endregion
    }
}
