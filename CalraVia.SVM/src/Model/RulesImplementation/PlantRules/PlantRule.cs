/*
 * Base for plant device rules; it supplies the message placeholders read from a device's
 * sub-nodes.
 */
using CalraVia.SVM.Utility;
using System.Xml;

namespace CalraVia.SVM.Model.RulesImplementation.PlantRules
{
    abstract class PlantRule: Rule
    {
        internal PlantRule(XmlNode node, RuleType ruleType) :base(node, ruleType)
        {
        }

        /// <summary>
        /// Fixed placeholder order: 0 passwordOpen, 1 projectName, 2 deviceType, 3 guid, 4
        /// macAddress, 5 id. Each subclass must register all six sub-nodes in its AdditionalInfos.
        /// </summary>
        internal virtual string[] GetMessagePlaceHolders(XmlValueWithAdditionalInfos dynamicValidationInfos)
        {
            return new string[] { dynamicValidationInfos.GetAdditionalValue("passwordOpen"),
                                  dynamicValidationInfos.GetAdditionalValue("projectName"),
                                  dynamicValidationInfos.GetAdditionalValue("deviceType"),
                                  dynamicValidationInfos.GetAdditionalValue("guid"),
                                  dynamicValidationInfos.GetAdditionalValue("macAddress"),
                                  dynamicValidationInfos.GetAdditionalValue("id")};
        }
    }
}
