using CalraVia.Core.Exceptions;
using CalraVia.SVM.Utility;
using System.Collections.Generic;
using System.Xml;

namespace calravia.common.SVM.src.utility
{
    /// <summary>
    /// A data structure exploited in order to calculate AddressOverlapInfo collections in punctual or bounded configuration.
    /// </summary>
    class NodesIdentifierForAddressOverlap
    {
        private const int _defaultBaseAddress = 0;
        private const string _isSingleNodeValue = "0";

        // Path xml della definizione del baseAddress
        readonly string _baseAddressLeaf;
        // Nodi di interesse per la validazione - se "isSingleNode" e' vuoto ('', null) ignoro l'estremo successivo, cioe'gli indirizzi non sono bounded
        readonly NodesIdentifier _isSingleNode;
        readonly NodesIdentifier _lowerBoundNode;
        readonly NodesIdentifier _upperBoundNode;

        /// <summary>
        /// Constructor for punctual addresses configurations.
        /// </summary>
        /// <param name="lowerBoundNode">XPath selection for retrieving addresses element.</param>
        /// <param name="baseAddressLeaf">XPath selction for address from 0 definition</param>
        /// <returns>A NodesIdentifierForAddressOverlap datastructure.</returns>
        internal NodesIdentifierForAddressOverlap(NodesIdentifier lowerBoundNode, string baseAddressLeaf)
            : this(lowerBoundNode, null, null, baseAddressLeaf)
        { }

        /// <summary>
        /// Constructor for bounded addresses configuration
        /// </summary>
        /// <param name="lowerBoundNode">XPath selection for retrieving start value in a bounded configuration.</param>
        /// <param name="upperBoundNode">XPath selection for retrieving end value.</param>
        /// <param name="isSingleNode">XPath selection for retrieving a boolean value in order to instruct the framework for solving bounds even if not provided.</param>
        /// <param name="baseAddressLeaf">XPath selction for address from 0 definition</param>
        /// <returns>A NodesIdentifierForAddressOverlap datastructure for bounded configuration.</returns>
        internal NodesIdentifierForAddressOverlap(NodesIdentifier lowerBoundNode, NodesIdentifier upperBoundNode, NodesIdentifier isSingleNode, string baseAddressLeaf)
        {
            _baseAddressLeaf = baseAddressLeaf;

            _lowerBoundNode = lowerBoundNode;
            _upperBoundNode = upperBoundNode;
            _isSingleNode = isSingleNode;
        }
        /// <summary>
        /// Calculates AddressOverlapInfo collection
        /// </summary>
        /// <param name="doc">The document on which retrieve data.</param>
        /// <param name="addressOverlap">NodesIdentifierForAddressOverlap object data structure for addresses calculation.</param>
        /// <returns>A collection of AddressOverlapInfo datastructure (ID, value and NodesIdentifier).</returns>
        internal static List<AddressOverlapInfo> GetValues(XmlDocument doc, NodesIdentifierForAddressOverlap addressOverlap)
        {
            var resultList = new List<AddressOverlapInfo>();

            // Calcolo i valori per tutti i leafs - se non Ã¨ definita l'alias per l'indirizzo parte dal codice 0
            int baseAddress = GetBaseAddress(doc, addressOverlap._baseAddressLeaf);

            // Informazioni sulla tipologia dell'indirizzo
            var isSingleNode = SVMUtility.RetrieveValues(doc, addressOverlap._isSingleNode);

            // Informazioni sugli indirizzi
            var lowerBoundNodes = SVMUtility.RetrieveValues(doc, addressOverlap._lowerBoundNode);
            var upperBoundNodes = SVMUtility.RetrieveValues(doc, addressOverlap._upperBoundNode);

            var hasSingleNodeInfo = isSingleNode.Count > 0;
            var hasUpperBoundNodeInfo = upperBoundNodes.Count > 0;

            foreach (var lowerBoundInfo in lowerBoundNodes)
            {
                string u = null;

                if (hasSingleNodeInfo)
                {
                    // Check isSingle (punctual or bound) - se non esiste valut upperbound
                    var isSingleInfo = DynamicValidationInfos.GetSingleValidationInfoById(lowerBoundInfo.Id, isSingleNode);
                    var h = isSingleInfo.Value;
                    if (hasUpperBoundNodeInfo && h != _isSingleNodeValue)
                    {
                        // Ricavo l'indirizzo upper bound con valore id corrispondente a quello di lowerbound
                        u = DynamicValidationInfos.GetSingleValidationInfoById(lowerBoundInfo.Id, upperBoundNodes).Value;
                    }
                }
                else if (hasUpperBoundNodeInfo)
                {
                    // Ricavo l'indirizzo upper bound con valore id corrispondente a quello di lowerbound
                    u = DynamicValidationInfos.GetSingleValidationInfoById(lowerBoundInfo.Id, upperBoundNodes).Value;
                }

                int lb;
                if (int.TryParse(lowerBoundInfo.Value, out lb))
                {
                    // Aggiungo l' indirizzo attuale rispetto alla base a quello salvato nella variabile
                    lb += baseAddress;

                    if (u == null)
                    {
                        resultList.Add(new AddressOverlapInfo(lb.ToString(),lowerBoundInfo.Id,addressOverlap._lowerBoundNode ));
                    }
                    else
                    {
                        int ub;
                        if (int.TryParse(u, out ub))
                        {
                            // Aggiungo l' indirizzo attuale rispetto alla base a quello salvato nella variabile
                            ub += baseAddress;
                            for (int i = lb; i <= ub; i++)
                            {
                                resultList.Add(new AddressOverlapInfo(i.ToString(), lowerBoundInfo.Id, addressOverlap._lowerBoundNode));
                            }
                        }
                    }
                }
            }
            return resultList;
        }

        /// <summary>
        /// Calculates AddressOverlapInfo collection - overloading of GetValues(XmlDocument doc , NodesIdentifierForAddressOverlap addressOverlap).
        /// </summary>
        /// <param name="doc"> The document on which retrieve data. </param>
        /// <returns> A collection of AddressOverlapInfo datastructure (ID, value and NodesIdentifier) </returns>
        internal List<AddressOverlapInfo> GetValues(XmlDocument doc)
        {
            return GetValues(doc, this);
        }

        /* private methods */

        static int GetBaseAddress(XmlDocument doc, string baseAddressLeaf)
        {
            if (doc == null || string.IsNullOrEmpty(baseAddressLeaf))
            {
                return _defaultBaseAddress;
            }

            try
            {
                var baseAddressXmlNode = doc.SelectSingleNode(baseAddressLeaf);
                if (baseAddressXmlNode == null)
                {
                    return _defaultBaseAddress;
                }
				int si;
                return !int.TryParse(baseAddressXmlNode.InnerXml, out si) ? 0 : si;
            }
            catch
            {
                return _defaultBaseAddress;
            }

        }

    }
}
