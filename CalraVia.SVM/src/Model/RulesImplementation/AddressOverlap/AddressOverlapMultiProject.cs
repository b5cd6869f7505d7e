/*
 * Checks whether addresses are used by more than one project in a set of project documents. Each
 * document is first reduced to a list of AddressOverlapInfo entries, gathered by every identifier
 * in the inherited _nodeIdentifierList. Each project's occupied addresses are then compared
 * against the combined occupied addresses of all the other projects. Every project for which
 * SVMUtility.CheckOverlap reports a clash is collected, and its clashing addresses are merged into
 * one list without duplicates. The result holds at most one ValidityItem, which names all flagged
 * projects together with every overlapped address.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using CalraVia.SVM.Parser;
using System.Xml;
using CalraVia.Core.Validation;
using CalraVia.SVM.Localization;
using calravia.common.SVM.src.utility;
using CalraVia.SVM.Utility;
using CalraVia.Core.Validation.ProjectsValidity;


namespace CalraVia.SVM.Model.RulesImplementation.AddressOverlap
{
    /// <summary>
    /// Multi-project rule type: it takes every project document at once instead of validating one
    /// XmlDocument at a time.
    /// </summary>
    class AddressOverlapMultiProject: AddressOverlapRuleBase, IMultiProjectRule
    {
        internal AddressOverlapMultiProject(XmlNode node):base(node, RuleType.AddressesOverlapMultiProject, string.Empty)
        {
        }

        /// <summary>
        /// Returns an empty ProjectValidity when no overlap is found, including when documents is
        /// empty or holds a single project.
        /// </summary>
        public ProjectValidity Validate(Dictionary<Guid, XmlDocument> documents, Hashtable htLeafDescription)
        {
            ProjectValidity projectValidity = new ProjectValidity();

            //In the first step, for each project, get all the pair of addresses/interface
            //Put these pairs in a List
            Dictionary<Guid, List<AddressOverlapInfo>> xmlElements = new Dictionary<Guid, List<AddressOverlapInfo>>();
            
            // Every document gets an entry, even when no identifier finds anything, so the cross
            // comparison below sees each project.
            foreach (KeyValuePair<Guid, XmlDocument> keyValuePair in documents)
            {
                List<AddressOverlapInfo> values = new List<AddressOverlapInfo>();
                // Entries from all identifiers are appended into one list per project, so
                // addresses and interfaces from different node paths are compared together.
                foreach (NodesIdentifierForAddressOverlap nodeIdentifier in _nodeIdentifierList)
                {
                    values.AddRange(nodeIdentifier.GetValues(keyValuePair.Value));
                }

                xmlElements.Add(keyValuePair.Key, values);
            }

                                                                                                                  

            List<Guid> projectIdList = new List<Guid>();
            List<string> overlaps = new List<string>();

            

            //now I can cross compare the different project list and see if there are addresses overlapped
            foreach(KeyValuePair<Guid, List<AddressOverlapInfo>> firstKeyValuePair in xmlElements)
            {
                Guid firstGuid = firstKeyValuePair.Key;

                // Gathers the lists of every other project, so a project is compared against the
                // union of the others rather than pairwise. With projects A, B and C, A is checked
                // against B+C, then B against A+C, and so on.
                List<List<AddressOverlapInfo>> listInput2 = new List<List<AddressOverlapInfo>>();

                foreach (KeyValuePair<Guid, List<AddressOverlapInfo>> secondKeyValuePair in xmlElements)
                {
                    // The project's own list is left out, so addresses repeated inside one project
                    // are not reported here.
                    if (!secondKeyValuePair.Key.Equals(firstGuid))
                    {
                        listInput2.Add(secondKeyValuePair.Value);
                    }
                }

                List<string> occupiedAddresses1 = SVMUtility.GetOccupiedAddresses(firstKeyValuePair.Value);
                List<string> occupiedAddresses2 = SVMUtility.GetOccupiedAddresses(listInput2);

                List<string> overlappedAddresses;
                // Only the project under test is recorded here; whether its partners are also
                // flagged depends on their own pass through this loop.
                if (SVMUtility.CheckOverlap(occupiedAddresses1, occupiedAddresses2, out overlappedAddresses))
                {
                    projectIdList.Add(firstGuid);
                    
                    // Two projects sharing an address may each report it, so the same address can
                    // come back more than once; the Contains check keeps each one only once in the
                    // message.
                    overlappedAddresses.ForEach(delegate (string overlap)
                    {
                        if (!overlaps.Contains(overlap))
                        {
                            overlaps.Add(overlap);
                        }
                    }
                    );

                }
            }

            // All clashes are merged into one item carrying every flagged guid, instead of one
            // item per project.
            if (projectIdList.Count != 0)
            {
                ValidityItem validityItem = new ValidityItem();
                validityItem.Severity = GetSeverity();

                validityItem.Guids = projectIdList;
                // The combined overlap list is turned into a single text by GetListDescription and
                // passed as the only message placeholder.
                validityItem.ItemValidityDescription = GetErrorMessage(new string[] { SVMUtility.GetListDescription(overlaps) });

                projectValidity.Add(validityItem);

            }

            return projectValidity;
        }

        
    }
}
