/*
 * Checks the open-password leaf of each device in a plant document. The rule reads each selected
 * node together with the sub-nodes listed in its constructor. It passes the leaf value to
 * Validator.CheckOpenPassword. Every value that fails the check produces one ValidityItem, tagged
 * with the device guid parsed from the guid sub-node. The message placeholders come from
 * PlantRule.GetMessagePlaceHolders, which reads the same sub-nodes.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Xml;
using CalraVia.SVM.Parser;
using CalraVia.SVM.Utility;
using CalraVia.Core.Validation;
using CalraVia.SVM.Localization;
using CalraVia.Core.Validation.ProjectsValidity;

namespace CalraVia.SVM.Model.RulesImplementation.PlantRules
{
    class PasswordOpenRule: PlantRule
    {
        /// <summary>
        /// Leaf path from the rule definition, extended with the sub-nodes needed for the guid and
        /// the message placeholders.
        /// </summary>
        private readonly NodesIdentifier _xPath;

        internal PasswordOpenRule(XmlNode n) : base(n, RuleType.PasswordOpen)
        {
            _xPath = RuleParser.ParseNodeIdentifier(n.SelectSingleNode("leaf"));
            // The list is replaced outright, so only these six sub-nodes are read. All six names
            // are needed by GetMessagePlaceHolders, and "guid" is also needed by Validate.
            _xPath.AdditionalInfos = new List<AdditionalInfo>();
            _xPath.AdditionalInfos.Add(new AdditionalInfo(AdditionalInfoType.SubNode, "projectName"));
            _xPath.AdditionalInfos.Add(new AdditionalInfo(AdditionalInfoType.SubNode, "macAddress"));            
            _xPath.AdditionalInfos.Add(new AdditionalInfo(AdditionalInfoType.SubNode, "deviceType"));
            _xPath.AdditionalInfos.Add(new AdditionalInfo(AdditionalInfoType.SubNode, "guid"));
            _xPath.AdditionalInfos.Add(new AdditionalInfo(AdditionalInfoType.SubNode, "passwordOpen"));            
            _xPath.AdditionalInfos.Add(new AdditionalInfo(AdditionalInfoType.SubNode, "id"));
        }

        internal override ProjectValidity Validate(XmlDocument doc, Hashtable htLeafDescription)
        {
            ProjectValidity projectValidity = new ProjectValidity();            

            // No duplicate check is done here; each password is judged on its own.
            List<XmlValueWithAdditionalInfos> xmlValuewithAdditionalInfos = SVMUtility.RetrieveValuesWithAdditionalInfos(doc, _xPath);                    

            foreach (XmlValueWithAdditionalInfos xmlValue in xmlValuewithAdditionalInfos)
            {
                // new Guid throws on guid text that is not a valid GUID, which ends the validation
                // of the whole document.
                System.Guid guidFromXMLValue = new System.Guid(xmlValue.GetAdditionalValue("guid"));
                string pwd = xmlValue.GetValue();

                ValidityItem validityItem;
                if (!CheckPasswordOpen(pwd, out validityItem, GetMessagePlaceHolders(xmlValue)))
                {
                    validityItem.SetSingleGuid(guidFromXMLValue);
                    projectValidity.Add(validityItem);
                }
            }

            return projectValidity;
        }

        /// <summary>
        /// On success validityItem is set to null, so the caller touches it only when false is
        /// returned.
        /// </summary>
        private bool CheckPasswordOpen(string pwd, out ValidityItem validityItem, string[] args)
        {
            if (!Validator.CheckOpenPassword(pwd))
            {
                validityItem = new ValidityItem()
                {
                    Severity = GetSeverity(),
                    ItemValidityDescription = GetErrorMessage(args),
                    DataSource = GetWrongLeafDataSource(_xPath),
                    RelativeLeaf = GetWrongLeafLeaf(_xPath),
                    Leaf = GetWrongLeaf(_xPath)
                };
                return false;
            }

            validityItem = null;
            return true;
        }
    }
}
