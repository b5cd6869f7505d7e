using System.Xml;
using CalraVia.SVM.Parser;
using CalraVia.Core.Validation.ProjectsValidity;

namespace CalraVia.SVM.Model.RulesImplementation
{
    /// <summary>
    /// Rule that tests if the received values of the configured data sources are network addresses (ipv4) with specific netmask.
    /// </summary>
    internal class NetmaskRule : Rule
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="n">Node that defines rules.</param>
        internal NetmaskRule(XmlNode n)
            : base(n, RuleType.NetMask)
        {
        }
    }
}
