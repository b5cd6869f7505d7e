/*
 * Builds and runs sessions for COM clients. CreateSessionFromXml turns an XML description into a
 * Session filled with Message commands, each resolved by searchMessage. Execute starts one session
 * at a time, and the session's internal result or error is passed on to COM subscribers as
 * OnSessionResult or OnSessionError. The running session and the busy flag are shared state:
 * Execute sets them, and the internal handler that runs first clears them. A client must therefore
 * wait for one of the two events before calling Execute again.
 */
using System;
using System.Runtime.InteropServices;
using System.Xml;
using System.Collections.Generic;

using static Nit.Pelsario.Comm.Core.Core;
using Nit.Pelsario.Comm.Command;

namespace Nit.Pelsario.Comm.SessionManager
{
    /// <summary>
    /// ComSourceInterfaces binds the OnSessionResult and OnSessionError events to the same-named
    /// methods of ISessionControllerEvents, so renaming either event stops delivery to COM sinks;
    /// AutoDual exposes the public members through a dual class interface with the DispIds set
    /// below.
    /// </summary>
    [Guid("795CB266-DDC6-4218-B57B-9D5C7E9AC2D1")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [ComSourceInterfaces(typeof(ISessionControllerEvents))]
    public class SessionController
    {
        [Guid("7235A2D5-0F66-4750-98B8-0B54FBEBE6B1")]  // GUID using guidgen on Visual Studio >> Event for reported errors
        public delegate void OnSessionErrorEventHandler(Core.Core.Error error);

        [Guid("F80CE1A4-95DC-4c8b-AD9E-38D42E0BC8BD")]  // GUID using guidgen on Visual Studio >> Event for session result received
        public delegate void OnSessionResultEventHandler(Session sessionResult);

        /// <summary>
        /// True from the moment Execute accepts a session until one of the internal handlers runs;
        /// it is the only thing that stops a second session from starting.
        /// </summary>
        [ComVisible(false)]
        private bool sessionInExecution = false;
        /// <summary>
        /// The session that Execute subscribed to, kept so the handlers can detach from that same
        /// object; null when nothing is running.
        /// </summary>
        [ComVisible(false)]
        private Session sessionObjInExecution = null;

        [DispId(3)]
        public bool SessionInExecution
        {
            get { return sessionInExecution; }
        }

        /// <summary>
        /// A public parameterless constructor lets COM clients create the class; no state needs to
        /// be set up.
        /// </summary>
        public SessionController()
        {
        }

        [DispId(4)]
        public Session CreateSession(string name)
        {
            return new Session(name);
        }

        /// <summary>
        /// The queries below expect a session element with a name attribute. Each of its children
        /// carries an id as text and a direction attribute. The frames and answers sections hold
        /// elements of the same names, each with a matching id child. Null or empty input returns
        /// an unnamed, empty session, and any parse or lookup failure is rethrown to the caller.
        /// </summary>
        [DispId(5)]
        public Session CreateSessionFromXml(string xml)
        {
            // Starts unnamed so that the empty-input path still returns a usable Session.
            Session session = new Session(string.Empty);
            byte ft = 0;
            byte[] fc = null;
            byte[] pd = null;
            byte[] info = null;
            try
            {
                if (!string.IsNullOrEmpty(xml))
                {               
                    XmlDocument xmlDoc = new XmlDocument();
                    // With no resolver, LoadXml cannot fetch external DTDs or entities that the
                    // input refers to.
                    xmlDoc.XmlResolver = null;
                    xmlDoc.LoadXml(xml);
                    if (xmlDoc != null)
                    {
                        XmlNode xmlSession = xmlDoc.DocumentElement;
                        // Takes the first session element anywhere in the document; a missing name
                        // attribute throws NullReferenceException.
                        session.Name = xmlSession.SelectSingleNode(string.Format("//session")).Attributes["name"].Value;
                        // The XPath is absolute, so it collects the children of every session
                        // element, not only those of the root.
                        XmlNodeList nodeList = xmlSession.SelectNodes(string.Format("//session/*"));
                        foreach(XmlNode itemNode in nodeList)
                        {
                            XmlNode node;
                            // The child's element name selects the element type and its trimmed
                            // text the id: for example, <frame direction="OUT"> 7 </frame> looks
                            // up //frames/frame[normalize-space(id)='7']. Frames are checked
                            // before answers.
                            node = xmlDoc.SelectSingleNode(string.Format("//frames/{0}[normalize-space(id)='{1}']", itemNode.Name, itemNode.InnerText.Trim()));
                            if (node == null)
                            {
                                // Answer definitions are read through a separate query for each
                                // field; if the id is in neither section, node is null and the
                                // attribute access throws.
                                node = xmlDoc.SelectSingleNode(string.Format("//answers/{0}[normalize-space(id)='{1}']", itemNode.Name, itemNode.InnerText.Trim()));
                                string messageName = null;
                                if (node.Attributes["name"] != null) messageName = node.Attributes["name"].Value;

                                // ft is not reset before this read, so an empty ft keeps the value
                                // left by the previous item (0 for the first); ft and fc text is
                                // used untrimmed here, unlike in the frames branch.
                                node = xmlDoc.SelectSingleNode(string.Format("//answers/{0}[normalize-space(id)='{1}']/ft", itemNode.Name, itemNode.InnerText.Trim()));
                                string sft = node.InnerText;
                                // Base 16 reads one hex byte, e.g. "1F" gives 31; values above FF
                                // or non-hex text throw.
                                if (!string.IsNullOrEmpty(sft)) ft = Convert.ToByte(sft, 16);

                                node = xmlDoc.SelectSingleNode(string.Format("//answers/{0}[normalize-space(id)='{1}']/fc", itemNode.Name, itemNode.InnerText.Trim()));
                                string sfc = node.InnerText;
                                if (!string.IsNullOrEmpty(sfc)) {
                                    // Decodes two hex digits per byte, e.g. "0A10" gives {0x0A,
                                    // 0x10}; an odd length makes the last Substring run past the
                                    // end and throw ArgumentOutOfRangeException.
                                    fc = new byte[sfc.Length / 2];
                                    int i = 0;
                                    for (int j = 0; j < sfc.Length; j = j + 2)
                                    {
                                        fc[i++] = Convert.ToByte(sfc.Substring(j, 2), 16);
                                    }
                                } else fc = null;

                                // The pd element holds two values: its val attribute is decoded as
                                // pd and its text as info; without a pd element both are null.
                                node = xmlDoc.SelectSingleNode(string.Format("//answers/{0}[normalize-space(id)='{1}']/pd", itemNode.Name, itemNode.InnerText.Trim()));
                                if (node != null)
                                {
                                    if (node.Attributes["val"] != null)
                                    {
                                        string val = node.Attributes["val"].Value;
                                        if (!string.IsNullOrEmpty(val))
                                        {
                                            pd = new byte[val.Length / 2];
                                            int i = 0;
                                            for (int j = 0; j < val.Length; j = j + 2)
                                            {
                                                pd[i++] = Convert.ToByte(val.Substring(j, 2), 16);
                                            }
                                        }
                                        else pd = null;
                                    }
                                    else pd = null;

                                    // InnerText also includes the text of any child elements of
                                    // pd.
                                    string sinfo = node.InnerText;
                                    if (!string.IsNullOrEmpty(sinfo))
                                    {
                                        info = new byte[sinfo.Length / 2];
                                        int i = 0;
                                        for (int j = 0; j < sinfo.Length; j = j + 2)
                                        {
                                            info[i++] = Convert.ToByte(sinfo.Substring(j, 2), 16);
                                        }
                                    }
                                    else info = null;
                                }
                                else {
                                    pd = null;
                                    info = null;
                                }
                                

                                Message command = null;
                                // The result is cast to Message, so a resolved command of any
                                // other IMessage type throws InvalidCastException here.
                                command = (Message)searchMessage(messageName, ft, fc, pd);
                                // ft is always copied, while fc, pd and info replace the resolved
                                // command's values only when present.
                                command.FieldFT = ft;
                                if (fc != null) command.FieldFC = fc;
                                if (pd != null) command.FieldPD = pd;
                                if (info != null) command.FieldINFO = info;
                                // Direction is compared case-sensitively: any value other than
                                // "IN" counts as output, and a missing direction attribute throws.
                                if (itemNode.Attributes["direction"].Value == "IN")
                                {
                                    // Input items take pd and info exactly as read, so a null here
                                    // clears whatever the resolved command carried.
                                    command.FieldPD = pd;
                                    command.FieldINFO = info;
                                    session.AddCommand(command, SessionItem.DirectionType.Input);
                                }
                                else session.AddCommand(command, SessionItem.DirectionType.Output);
                            }
                            else
                            {
                                string messageName = null;
                                if (node.Attributes["name"] != null) messageName = node.Attributes["name"].Value;

                                // The frame fields are reset for each item so that values from a
                                // previous item never carry into this one.
                                ft = 0;
                                fc = null;
                                pd = null;
                                info = null;
                                // Walks the frame's direct children and reads only ft, fc and pd,
                                // so id and any other node (text nodes included) are ignored; a
                                // repeated child overwrites the earlier value.
                                foreach(XmlNode item in node)
                                {

                                    if (item.Name == "ft")
                                    {
                                        string sft = item.InnerText.Trim();
                                        if (!string.IsNullOrEmpty(sft))
                                        {
                                            ft = Convert.ToByte(sft, 16);
                                        }
                                    }
                                    else if (item.Name == "fc")
                                    {
                                        string sfc = item.InnerText.Trim();
                                        if (!string.IsNullOrEmpty(sfc))
                                        {
                                            fc = new byte[sfc.Length / 2];
                                            int i = 0;
                                            for (int j = 0; j < sfc.Length; j = j + 2)
                                            {
                                                fc[i++] = Convert.ToByte(sfc.Substring(j, 2), 16);
                                            }
                                        }
                                        else fc = null;
                                    }
                                    else if (item.Name == "pd")
                                    {
                                        // As in the answers branch, val gives pd and the element
                                        // text gives info, but here both are trimmed before
                                        // decoding.
                                        if (item.Attributes["val"] != null)
                                        {
                                            string val = item.Attributes["val"].Value.Trim();
                                            if (!string.IsNullOrEmpty(val))
                                            {
                                                pd = new byte[val.Length / 2];
                                                int i = 0;
                                                for (int j = 0; j < val.Length; j = j + 2)
                                                {
                                                    pd[i++] = Convert.ToByte(val.Substring(j, 2), 16);
                                                }
                                            }
                                            else pd = null;
                                        }
                                        else {
                                            pd = null;
                                        }

                                        string sinfo = item.InnerText.Trim();
                                        if (!string.IsNullOrEmpty(sinfo))
                                        {
                                            info = new byte[sinfo.Length / 2];
                                            int i = 0;
                                            for (int j = 0; j < sinfo.Length; j = j + 2)
                                            {
                                                info[i++] = Convert.ToByte(sinfo.Substring(j, 2), 16);
                                            }
                                        }
                                        else info = null;
                                    }
                                }

                                // From here the frame item is completed exactly like an answer
                                // item above.
                                Message command = null;
                                command = (Message)searchMessage(messageName, ft, fc, pd);
                                command.FieldFT = ft;
                                if (fc != null) command.FieldFC = fc;
                                if (pd != null) command.FieldPD = pd;
                                if (info != null) command.FieldINFO = info;
                                if (itemNode.Attributes["direction"].Value == "IN")
                                {
                                    command.FieldPD = pd;
                                    command.FieldINFO = info;
                                    session.AddCommand(command, SessionItem.DirectionType.Input);
                                }
                                else session.AddCommand(command, SessionItem.DirectionType.Output);
                            }
                        }
                    }
                }
            }
            catch (Exception ex) { 
                throw ex;
            }
            // Reached only on success; the catch rethrows, so a partly built session is never
            // returned.
            return session;
        }

        /// <summary>
        /// Returns whatever session.Execute reports; a call made while a session is running throws
        /// instead of queuing.
        /// </summary>
        [DispId(6)]
        public bool Execute(Session session)
        {
            if (!sessionInExecution)
            {
                // Set before starting so that a result or error raised synchronously inside
                // session.Execute clears the flag and is not overwritten afterwards.
                sessionInExecution = true;
                session.OnInternalSessionResult += session_OnInternalSessionResult;
                session.OnInternalSessionError += session_OnInternalSessionError;
                sessionObjInExecution = session;
                return session.Execute();
            }
            else
            {
                // The running session is not affected; the caller must wait for OnSessionResult or
                // OnSessionError.
                throw new Exception("Another session is already running");
            }
        }

        /// <summary>
        /// Raised after the busy flag is cleared, so a handler may call Execute again for the next
        /// session.
        /// </summary>
        [DispId(7)]
        public event OnSessionResultEventHandler OnSessionResult;

        [DispId(8)]
        public event OnSessionErrorEventHandler OnSessionError;

        /// <summary>
        /// Null is ignored. Closing neither resets SessionInExecution nor detaches the handlers;
        /// only the session's own result or error does that.
        /// </summary>
        [DispId(9)]
        public void Close(Session session)
        {
            if (session != null)
            {
                session.Close();
            }
        }

        /// <summary>
        /// Runs when the session reports completion and detaches both handlers from the stored
        /// session, so a later report from that object is not passed on again.
        /// </summary>
        [ComVisible(false)]
        void session_OnInternalSessionResult(Session sessionResult)
        {
            try
            {
                // Cleared before subscribers are notified so that a subscriber can start the next
                // session from inside its handler.
                sessionInExecution = false;
                if (sessionObjInExecution != null)
                {
                    sessionObjInExecution.OnInternalSessionResult -= session_OnInternalSessionResult;
                    sessionObjInExecution.OnInternalSessionError -= session_OnInternalSessionError;
                    sessionObjInExecution = null;
                }
                // Null-checked because raising an event with no subscribers would throw
                // NullReferenceException; exceptions from subscribers propagate back to the
                // session that raised the internal event.
                if (OnSessionResult != null)
                    OnSessionResult(sessionResult);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        /// <summary>
        /// Does the same clean-up as the result handler but ends with OnSessionError; because both
        /// handlers are detached, only the first report of a run reaches clients.
        /// </summary>
        [ComVisible(false)]
        void session_OnInternalSessionError(Core.Core.Error error)
        {
            try
            {
                sessionInExecution = false;
                if (sessionObjInExecution != null)
                {
                    sessionObjInExecution.OnInternalSessionResult -= session_OnInternalSessionResult;
                    sessionObjInExecution.OnInternalSessionError -= session_OnInternalSessionError;
                    sessionObjInExecution = null;
                }
                if (OnSessionError != null)
                    OnSessionError(error);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Tries, in order: the exact name in CommandsList (cloned), then the soft catalogue by
        /// name, then TryParse on the raw fields, and finally a plain Message carrying ft, fc and
        /// pd. A null name skips straight to TryParse.
        /// </summary>
        [ComVisible(false)]
        private IMessage searchMessage(string messageName, byte ft, byte[] fc, byte[] pd)
        {
            IMessage command = null;
            if (messageName != null)
            {
                if (CommandManager.CommandController.CommandsList.ContainsKey(messageName))
                    command = (Message)CommandManager.CommandController.CommandsList[messageName].Clone(); // clono il programma per evitare problemi di modifica fra sessioni
                if (command == null)
                {

                    // Soft entries are matched by their ToString text and must accept pd; the loop
                    // does not stop at a match, so the last matching entry wins.
                    foreach (KeyValuePair<string, IMessageSoft> sf in CommandManager.CommandController.CommandsListSoft)
                    {
                        if (sf.Value.ToString().CompareTo(messageName)==0)
                        {
                            if (sf.Value.IsValid(pd))
                            {
                                command = sf.Value.Clone(pd);
                            }
                        }
                    }
                }
                
            }
            if (command == null)
            {
                command = CommandManager.CommandController.TryParse(ft, fc, pd);
            }
            // This final fallback means the method never returns null, so callers can set fields
            // on the result without checks.
            if (command == null)
            {
                command = new Message();
                ((IParse)command).FieldFC = fc;
                ((IParse)command).FieldFT = ft;
                ((IParse)command).FieldPD = pd;
            }

            return command;
        }
    }
}
