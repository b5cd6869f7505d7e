/*
 * Imports a DESIGN-type project, read through the base class's reader, into the MasterControl
 * project XML for one primary controller the user picks. ManageDataImport collects objects with
 * key objects 127, 150 and 61 and groups them by IDItem. It offers each 61 whose group also has a
 * 150 and no 127 in a selection dialog. On OK it renames the project, and SaveInfosToXml writes IP
 * settings, two system addresses and the actuator, sensor and interface lists into fixed XPath
 * nodes. The interface list is shared field state: ResetInterfaces clears it, GetXml fills it
 * through AddInterface, and GetInterfaceXml reads it, so these calls must run in that order.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;
using System.Xml;
using CalraVia.Core.Exceptions;
using calravia.GUIMaster;
using CalraVia.GUIMasterCommon;
using CalraVia.GUIDirector.Localization;
using calravia.common.babelfishreader.parse;
using System.Linq;
using Object = calravia.common.babelfishreader.parse.Object;

namespace CalraVia.GUIDirector.BabelFishDataImport
{
    /// <summary>
    /// Manager per MH200N
    /// </summary>
    internal class BabelFishManagerMH200N : BabelFishManager
    {
        #region Private Members
        /// <summary>
        /// XPaths into _projectXml; the three dynamic_leaves nodes get their whole InnerXml
        /// replaced, while the setup nodes below only get their InnerText set.
        /// </summary>
        private const string actuatorsCodebase = @"configuratore/dynamic_leaves/actuators";
        private const string sensorsCodebase = @"configuratore/dynamic_leaves/sensors";
        private const string interfacesCodebase = @"configuratore/dynamic_leaves/interfaces";
        private const string ipAddressXPath = @"configuratore/setup/ethernet/lan/addressip";
        private const string typeOfAddressingXPath = @"configuratore/setup/ethernet/lan/mode";
        private const string ko1UnivocalCodeXPath = @"configuratore/setup/keyobjects/ko1/sysaddress";
        private const string ko2UnivocalCodeXPath = @"configuratore/setup/keyobjects/ko2/sysaddress";

        /// <summary>
        /// Distinct interface addresses gathered while the actuator and sensor XML is built in one
        /// SaveInfosToXml run; null means nothing has been gathered yet.
        /// </summary>
        private List<string> _interfaces = null;
        #endregion

        /// <summary>
        /// Create a new Manager instance.
        /// </summary>
        /// <param name="babelfishTempPath">Temp path for all assumption folder</param>
        /// <param name="language">Custom language defined in param.xml of the MasterControl</param>
        /// <param name="prj">MasterControl Project</param>
        /// <param name="projectNameTag">Xpath of the node wich contains project name</param>
        internal BabelFishManagerMH200N(
            string logFolder,
            int logLevel,
            string babelfishTempPath, 
            string language, 
            XmlDocument prj,
            string projectNameTag
            )
            : base(logFolder, logLevel, babelfishTempPath, language, prj, projectNameTag)
        {
        }

        /// <summary>
        /// Import the BabelFish Template dress project in DESIGN mode.
        /// </summary>
        /// <exception cref="System.Exception" />
        internal override void ManageDataImport()
        {
            // Each guard returns silently, so with no reader, an unvalidated project or a
            // non-DESIGN project no dialog is shown and the XML is left unchanged.
            if (_babelFishReader == null)
            {
                return;
            }
            if (!_babelFishReader.IsPrjValidated())
            {
                return;
            }
            if (_babelFishReader.GetPrjType() != (int)PrjType.DESIGN)
            {
                return;
            }
            // Despite its name, kobj150 collects the 127, 150 and 61 objects together, and kobj127
            // is only reused as a temporary for each query; null query results are skipped.
            List<Object> kobj150 = new List<Object>();
            List<Object> kobj127 = _babelFishReader.GetObjectsByKObj(127);
            if (kobj127 != null)
                kobj150.AddRange(kobj127);

            kobj127 = _babelFishReader.GetObjectsByKObj(150);
            if (kobj127 != null) 
                kobj150.AddRange(kobj127);

            kobj127 = _babelFishReader.GetObjectsByKObj(61);
            if (kobj127 !=null)
                kobj150.AddRange(kobj127);

            // Objects sharing an IDItem are treated as one item; LINQ grouping also accepts a null
            // IDItem, so all such objects fall into a single group.
            var grouped = from n in kobj150
                          group n by n.IDItem into g
                          select new
                          {
                              Key = g.Key,
                              Objects = g
                          };

            /// Controllo i KObj61 e ne tengo solo uno:
            /// Controllore primario viene individuato da questo KObje dal fatto che non ha p=127
            /// la scelta del controllore primario deve saltare gli 150 di tipo logico
          
            List<Object> kobj61Sorted = new List<Object>();
            Object myObj;
            Object my150;
            bool excluded;

            // Example: a group holding a 61 and a 150 keeps the 61; adding a 127 to it drops the
            // group; a 61 with no 150 is dropped too. If a group has several 61s or 150s, the last
            // one seen wins.
            foreach (var group in grouped)
            {
                myObj = null;
                my150 = null;
                excluded = false;
                foreach (Object item in group.Objects)
                {
                    if (item.KeyObject.Equals("127"))
                    {
                        excluded = true; // non mi interessano 150 e 61 che hanno p=127 
                    }
                    else if (item.KeyObject.Equals("150"))
                    {
                        my150 = item;
                    }
                    else if (item.KeyObject.Equals("61"))
                    {
                        myObj = item;
                    }
                }
                if (!excluded && my150 != null && myObj != null) // primario
                {
                    kobj61Sorted.Add(myObj);
                }
            }

            // One dialog row per candidate controller; UnivocalCode and LanIpAddress keep their
            // defaults when the key is missing, and Obj carries the source object with the row.
            List<FormObject> elements = new List<FormObject>();
            calravia.GUIMaster.FormObject formObj;
            foreach (Object oggetto in kobj61Sorted)
            {
                formObj = new FormObject();
                if (oggetto.KeyConfObjectHashtable.ContainsKey("SYSADDRESS"))
                    formObj.UnivocalCode = oggetto.KeyConfObjectHashtable["SYSADDRESS"].ToString();

                if (oggetto.KeyConfObjectHashtable.ContainsKey("LAN_IP_ADDRESS"))
                    formObj.LanIpAddress = oggetto.KeyConfObjectHashtable["LAN_IP_ADDRESS"].ToString();

                formObj.MacAddress = GetMacAddress(oggetto);

                formObj.UserDescription = oggetto.UserDescription;

                formObj.Obj = oggetto;

                elements.Add(formObj);
            }

            calravia.GUIMaster.SelectBabelFishObject form = new calravia.GUIMaster.SelectBabelFishObject(elements);

            // Only OK changes anything; Cancel or any other result leaves the project XML as it
            // was.
            DialogResult result = form.ShowDialog();

            switch (result)
            {
                case DialogResult.OK:
                    {
                        Object selObject61 = form.SelectedObject as Object;

                        // Stores the chosen controller's system address in the base class member;
                        // the cast requires the selected object to be a KeyConfObjectList.
                        SysAddress61 = ((KeyConfObjectList)selObject61).getKeyConfValue("SYSADDRESS");

                        form.Dispose();
                        form = null;

                        // The project name node is overwritten with the controller's user
                        // description only when a tag is configured and the node exists.
                        if (string.IsNullOrEmpty(_projectNameTag) == false)
                        {
                            XmlNode nameNode = _projectXml.SelectSingleNode(_projectNameTag);
                            if (nameNode != null)
                            {
                                nameNode.InnerText =  selObject61.UserDescription;
                            }
                        }

                        Object selObject150 = null;

                        // The grouping step guarantees a 150 with the same IDItem when that IDItem
                        // is non-null; First throws InvalidOperationException if nothing matches.
                        IEnumerable<Object> selectd = kobj150.Where<Object>(obj => obj.KeyObject.Equals("150") && obj.IDItem != null && obj.IDItem.Equals(selObject61.IDItem));

                        selObject150 = selectd.First();

                        SaveInfosToXml(selObject61, selObject150);
                    }
                    break;
                case DialogResult.Cancel:
                    break;
            }
        }

        /// <summary>
        /// Save info in output XML project
        /// </summary>
        /// <param name="selObject61"></param>
        /// <param name="selObject150"></param>
        private void SaveInfosToXml(Object selObject61, Object selObject150)
        {
            string key = string.Empty;

            // Clears interfaces from any earlier import so that GetInterfaceXml reflects only this
            // run's actuators and sensors.
            ResetInterfaces();

            key = "LAN_IP_ADDRESS";
            // string.Empty is passed as the fallback, so a missing key writes an empty IP address.
            string ip_address = ((KeyConfObjectList)selObject61).getKeyConfValue(key, string.Empty);

            XmlNode ipNodeXml = _projectXml.SelectSingleNode(ipAddressXPath);
            if (ipNodeXml != null)
                ipNodeXml.InnerText = ip_address;

            key = "LAN_IP_ADDR_TYPE";
            string lan_ip_add_type = string.Empty;
            string lan_ip_add_type_value = ((KeyConfObjectList)selObject61).getKeyConfValue(key, "");
            // Trimmed and upper-cased, so " static_ip " becomes STATIC_IP and maps to 2; "0" also
            // maps to 2, DYNAMIC_IP maps to 1, and any other value leaves the mode node empty.
            switch (lan_ip_add_type_value.Trim().ToUpper())
            {
                case "0":
                case "STATIC_IP":
                    lan_ip_add_type = "2";
                    break;

                case "DYNAMIC_IP":
                    lan_ip_add_type = "1";
                    break;
            }

            XmlNode typeOfAddrNodeXml = _projectXml.SelectSingleNode(typeOfAddressingXPath);
            if (typeOfAddrNodeXml != null)
                typeOfAddrNodeXml.InnerText = lan_ip_add_type;

            key = "SYSADDRESS";
            // ko1 receives the 150 object's system address and ko2 the 61 controller's, both with
            // an empty fallback.
            string sysAddress150 = ((KeyConfObjectList)selObject150).getKeyConfValue(key, string.Empty);

            XmlNode ko1NodeXml = _projectXml.SelectSingleNode(ko1UnivocalCodeXPath);
            if (ko1NodeXml != null)
                ko1NodeXml.InnerText = sysAddress150;

            string sysAddress61 = ((KeyConfObjectList)selObject61).getKeyConfValue(key, string.Empty);

            XmlNode ko2NodeXml = _projectXml.SelectSingleNode(ko2UnivocalCodeXPath);
            if (ko2NodeXml != null)
                ko2NodeXml.InnerText = sysAddress61;

            // GetChildObjects needs a numeric id; if ObjectId is not an integer, both lists stay
            // empty, so the actuator, sensor and interface sections are all cleared.
            int projectOid = 0;
            string oId = selObject61.ObjectId;
            bool parse = int.TryParse(oId, out projectOid);

            List<Object> actuators = new List<Object>();
            List<Object> sensors = new List<Object>();

            if (parse)
            {
                List<Object> childObjs = _babelFishReader.GetChildObjects(projectOid,true);


                // Key objects 165, 164 and 128 are treated as sensors; objects with a null key
                // object are skipped.
                IEnumerable<Object> selectd = childObjs.Where<Object>(obj => obj.KeyObject != null && (obj.KeyObject.Equals("165") || obj.KeyObject.Equals("164") || obj.KeyObject.Equals("128")));
                sensors = selectd.ToList<Object>();

                // Key objects 6 and 8 count as actuators only when they have an M value other than
                // 11 or 16; objects without M are left out.
                IEnumerable<Object> selectdActuators = childObjs.Where<Object>(
                    obj => obj.KeyObject != null && (obj.KeyObject.Equals("6") || obj.KeyObject.Equals("8")) &&
                            ((KeyConfObjectList)obj).KeyConfObjectHashtable.ContainsKey("M")
                            && !((KeyConfObjectList)obj).KeyConfObjectHashtable["M"].ToString().Equals("11")
                            && !((KeyConfObjectList)obj).KeyConfObjectHashtable["M"].ToString().Equals("16")
                           );
                actuators = selectdActuators.ToList<Object>() ;
            }


            // Actuators and sensors must be built before GetInterfaceXml, because building them is
            // what fills _interfaces.
            string atuatorsXml = GetActuatorsXml(actuators);

            XmlNode actuatorsNodeXml = _projectXml.SelectSingleNode(actuatorsCodebase);
            // Assigning InnerXml replaces every existing child; an empty string removes them all.
            if (actuatorsNodeXml != null)
                actuatorsNodeXml.InnerXml = atuatorsXml;

            string sensorsXml = GetSensorsXml(sensors);

            XmlNode sensorsNodeXml = _projectXml.SelectSingleNode(sensorsCodebase);
            if (sensorsNodeXml != null)
                sensorsNodeXml.InnerXml = sensorsXml;

            string interfaceXml = GetInterfaceXml();

            XmlNode interfaceNodeXml = _projectXml.SelectSingleNode(interfacesCodebase);
            if (interfaceNodeXml != null)
                interfaceNodeXml.InnerXml = interfaceXml;
        }

        /// <summary>
        /// Return sensors XML structure
        /// </summary>
        /// <param name="sensors">Sensors list</param>
        /// <returns>XML</returns>
        private string GetSensorsXml(List<Object> sensors)
        {
            return this.GetXml(sensors, false);
        }

        /// <summary>
        /// Return actuators XML structure
        /// </summary>
        /// <param name="actuators">Actuators list</param>
        /// <returns>XML</returns>
        private string GetActuatorsXml(List<Object> actuators)
        {
            return this.GetXml(actuators, true);
        }

        /// <summary>
        /// Return XML string from array of Objects
        /// </summary>
        /// <param name="objs">Object array</param>
        /// <param name="isActuator">If true actuators XML section otherwise sensors</param>
        /// <returns>XML string</returns>
        private string GetXml(List<Object> objs, bool isActuator)
        {
            // Empty input returns before AddInterface runs, so it adds nothing to the interface
            // store.
            if (objs == null || objs.Count == 0)
                return string.Empty;

            // Produces a run of sibling item elements with no enclosing root, which is then used
            // as a node's InnerXml.
            StringWriter s = new StringWriter();
            XmlTextWriter x = new XmlTextWriter(s);

            string objIntf;
            string childAddress;
            
            foreach (Object obj in objs)
            {
                x.WriteStartElement("item");
                x.WriteElementString("type", this.GetChildType(obj.KeyObject));
                x.WriteElementString("description", obj.UserDescription);

                // Besides the address, this also records the child's interface so it can appear in
                // the interfaces section.
                childAddress = this.GetChildAddress(obj,out objIntf);
                x.WriteElementString("address", childAddress);

                this.AddInterface(objIntf);

                // Actuators carry their M value as pul, while every sensor gets a fixed
                // granularity of 30.
                if (isActuator)
                    x.WriteElementString("pul", ((KeyConfObjectList)obj).getKeyConfValue("M", ""));
                else
                    x.WriteElementString("granularity", "30");

                // The ten G values fall back to 0 when a key is absent.
                x.WriteElementString("G1", ((KeyConfObjectList)obj).getKeyConfValue("G1", "0"));
                x.WriteElementString("G2", ((KeyConfObjectList)obj).getKeyConfValue("G2", "0"));
                x.WriteElementString("G3", ((KeyConfObjectList)obj).getKeyConfValue("G3", "0"));
                x.WriteElementString("G4", ((KeyConfObjectList)obj).getKeyConfValue("G4", "0"));
                x.WriteElementString("G5", ((KeyConfObjectList)obj).getKeyConfValue("G5", "0"));
                x.WriteElementString("G6", ((KeyConfObjectList)obj).getKeyConfValue("G6", "0"));
                x.WriteElementString("G7", ((KeyConfObjectList)obj).getKeyConfValue("G7", "0"));
                x.WriteElementString("G8", ((KeyConfObjectList)obj).getKeyConfValue("G8", "0"));
                x.WriteElementString("G9", ((KeyConfObjectList)obj).getKeyConfValue("G9", "0"));
                x.WriteElementString("G10", ((KeyConfObjectList)obj).getKeyConfValue("G10", "0"));

                x.WriteEndElement();
            }

            x.Flush();
            x.Close();

            return s.ToString();
        }

        /// <summary>
        /// Calculate address of object
        /// </summary>
        /// <param name="obj">Object</param>
        /// <param name="interfaceString">Output interface address of child</param>
        private string GetChildAddress(Object obj, out string interfaceString)
        {
            // interfaceString stays null unless both I1 and I2 are non-empty, and a null is later
            // ignored by AddInterface.
            interfaceString = null;
            // Without both A and PL the address is empty, and the early return also leaves the
            // interface null.
            if (((KeyConfObjectList)obj).KeyConfObjectHashtable.ContainsKey("A") == false
                || ((KeyConfObjectList)obj).KeyConfObjectHashtable.ContainsKey("PL") == false)
                return string.Empty;

            if (string.IsNullOrEmpty(obj.I1) == false && string.IsNullOrEmpty(obj.I2) == false)
                interfaceString = obj.I1 + obj.I2;

            string interfaceStr = string.Empty;

            if (string.IsNullOrEmpty(interfaceString) == false)
            {
                interfaceStr = string.Format("#4#{0}", interfaceString);
            }

            int a = 0;
            // The hashtable value is cast to string before parsing, and a non-numeric A or PL
            // yields an empty address; the interface already set in the out parameter is still
            // returned.
            if (int.TryParse((string)((KeyConfObjectList)obj).KeyConfObjectHashtable["A"], out a) == false)
                return string.Empty;

            int pl = 0;
            if (int.TryParse((string)((KeyConfObjectList)obj).KeyConfObjectHashtable["PL"], out pl) == false)
                return string.Empty;

            // Both parts are zero-padded to two digits when either one is 10 or more. Example:
            // A=3, PL=5 gives 35; A=3, PL=12 gives 0312; with I1=1 and I2=2 the second becomes
            // 0312#4#12.
            bool fill = (a >= 10 || pl >= 10);

            string area = fill ? a.ToString().PadLeft(2, '0') : a.ToString();
            string point = fill ? pl.ToString().PadLeft(2, '0') : pl.ToString();
            return string.Format("{0}{1}{2}", area, point, interfaceStr);
        }

        /// <summary>
        /// Return child type
        /// </summary>
        /// <param name="kobj">Child keyobject</param>
        private string GetChildType(string kobj)
        {
            // Maps the actuator and sensor key objects to the type codes written in the item XML;
            // any other key object gives an empty type.
            switch (kobj)
            {
                case "6":
                    return "0";

                case "8":
                    return "2";

                case "128":
                    return "1,1";

                case "165":
                    return "1,0";

                case "164":
                    return "0,1";
            }
            return string.Empty;
        }

        /// <summary>
        /// Return MAC address of a buscouplers/controller
        /// </summary>
        /// <param name="o">KO that could be a buscoupler/controller</param>
        private string GetMacAddress(Object o)
        {
            // Returns an empty string when the object has no MAC address entry.
            const string key = "MAC_ADDRESS";
            if (((KeyConfObjectList)o).KeyConfObjectHashtable.ContainsKey(key))
                return ((KeyConfObjectList)o).KeyConfObjectHashtable[key].ToString();

            return string.Empty;
        }

        /// <summary>
        /// Reset internal interface store. Must be called before new loading process.
        /// </summary>
        private void ResetInterfaces()
        {
            // Sets the list to null instead of clearing it; AddInterface creates a new one on its
            // next call.
            _interfaces = null;
        }
        
        /// <summary>
        /// Add an interface address to interface store
        /// </summary>
        /// <param name="newinterface">New interface address</param>
        private void AddInterface(string newinterface)
        {
            // The list is created before the null check, so any GetXml call with objects leaves a
            // non-null, possibly empty, list.
            if (_interfaces == null)
                _interfaces = new List<string>();

            if (newinterface == null)
                return;

            // Keeps entries unique, so an interface shared by several children is listed once.
            if (_interfaces.Contains(newinterface) == true)
                return;

            _interfaces.Add(newinterface);
        }

        /// <summary>
        /// Return XML string from created interface list
        /// </summary>
        /// <returns>XML string</returns>
        private string GetInterfaceXml()
        {
            try
            {
                // Null means no actuators or sensors were written during this run, so the
                // interfaces node is cleared.
                if (_interfaces == null)
                    return string.Empty;

                StringWriter s = new StringWriter();
                XmlTextWriter x = new XmlTextWriter(s);

                foreach (string intf in _interfaces)
                {
                    x.WriteStartElement("item");
                    x.WriteElementString("a", intf);
                    x.WriteElementString("description", string.Empty);
                    x.WriteEndElement();
                }

                x.Flush();
                x.Close();

                return s.ToString();
            }
            catch (Exception ex) {
                LogManager.LogException(ex, "[BabelFishManager][GetInterfaceXml]");
                if (ex is BTException) throw ex;
                else throw new BTException(Localize.GetString("err.BabelFishGenericError"));
            }
        }

        /// <summary>
        /// Release resources
        /// </summary>
        internal override void Dispose()
        {
            // Releases the interface store before the base class releases its own resources.
            if (_interfaces != null)
            {
                _interfaces.Clear();
                _interfaces = null;
            }

            base.Dispose();
        }

    }
}
