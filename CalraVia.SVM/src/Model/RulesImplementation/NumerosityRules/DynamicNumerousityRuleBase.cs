using System;
using System.Collections.Generic;
using System.Xml;
using CalraVia.SVM.Utility;
using CalraVia.SVM.Model;
using System.Collections;
using System.Linq;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.SVM.Localization;

namespace CalraVia.SVM.Model.RulesImplementation.NumerosityRules
{
    internal abstract class DynamicNumerousityRuleBase : NumerousityRuleBase
    {
        

        internal DynamicNumerousityRuleBase(XmlNode node, RuleType rtype)
            : base(node, rtype)
        {
            ;
        }

        internal override ProjectValidity Validate(XmlDocument doc, Hashtable htLeafDescription)
        {
            ProjectValidity validityItemList = new ProjectValidity();

            List<DynamicValidationInfos> values = SVMUtility.RetrieveValues(doc, _leaf);

            Hashtable valuesWithCountError = Check(values, _count);

            
            foreach (DictionaryEntry de in valuesWithCountError)
            {
                ValidityItem vi = new ValidityItem();
                vi.Severity = GetSeverity();
                string value = de.Key.ToString();

                string[] args = new String[] {
                    value, 
                    GetLeafDescription(htLeafDescription, _leaf.GetWrongLeaf()),
                    _count.ToString(), 
                    de.Value.ToString()
                };

                vi.ItemValidityDescription = GetErrorMessage(args);

                DynamicValidationInfos dvi = GetFirstElementWithError(values, value);

                vi.DataSource = GetWrongLeafDataSource(_leaf);
                vi.RelativeLeaf = GetWrongLeafLeaf(_leaf);
                vi.ItemId = dvi.Id;
                vi.Leaf = GetWrongLeaf(_leaf);
                validityItemList.Add(vi);
            }

            return validityItemList;
        }

        /// <summary>
        /// Method to check count rule
        /// </summary>
        /// <param name="count">Max number of items to find</param>
        /// <param name="currentCount">Number of items found</param>
        protected abstract bool CheckCount(int count, int currentCount);


        /// <summary>
        /// Return an HashTable containing as key the text value of the all nodes found and  
        /// as value the number of occurrences.
        /// For example:
        /// -values contains 2 nodes with value "This node" and 3 nodes with value "This node2", the hashtable returned is:
        ///   -"This node", 2
        ///   -"This node2", 3
        /// </summary>
        /// <param name="values">List of values where search</param>
        /// <returns>An hashtable with the occurrencies for each different items</returns>
        protected Hashtable GetValuesOccurrencies(List<DynamicValidationInfos> values)
        {
            Hashtable ht = new Hashtable();
            int num;

            foreach (DynamicValidationInfos i in values)
            {
                if (ht.ContainsKey(i.Value))
                {
                    if (Int32.TryParse(ht[i.Value].ToString(), out num))
                    {
                        ht[i.Value] = ++num;
                    }
                }
                else
                {
                    ht.Add(i.Value, 1);
                }
            }

            return ht;
        }


        /// <summary>
        /// Return an HashTable containing item that doesn't respect count parameter passed.
        /// i.e.
        /// If count is equal to 1 and ht contains key1 with value 2 and key2 with value 3, 
        /// the HashTable returned has key1 with value 2 and key2 with value 3.
        /// If count is equal to 2 and ht contains key1 with value 1 and key2 with value 3,
        /// the HashTable returned has only key2 with value 3.
        /// </summary>
        /// <param name="ht">The hashtable with occurrences</param>
        /// <param name="count">The count to check</param>
        /// <returns>Hashtable with items that doesn't respect count</returns>
        protected Hashtable GetValuesWithFault(Hashtable ht, int count)
        {
            Hashtable valuesWithCountError = new Hashtable();
            int num;
            foreach (DictionaryEntry de in ht)            
            {
                if (Int32.TryParse(de.Value.ToString(), out num))
                {
                    if (!CheckCount(count, num))
                    {
                        valuesWithCountError.Add(de.Key, de.Value);
                    }
                }
            }

            return valuesWithCountError;
        }

        private Hashtable Check(List<DynamicValidationInfos> values, int count)
        {
            Hashtable ht = GetValuesOccurrencies(values);
            Hashtable valuesWithCountError = GetValuesWithFault(ht, count);

            return valuesWithCountError;
        }

        private List<DynamicValidationInfos> GetValidationInfosWithValue(List<DynamicValidationInfos> values, string value)
        {
            var var = values.Where(ntt => ntt.Value.Equals(value));

            List<DynamicValidationInfos> lst =  var.ToList<DynamicValidationInfos>();            
            return lst;
        }

        private DynamicValidationInfos GetFirstElementWithError(List<DynamicValidationInfos> values, string value)
        {
            IEnumerator<DynamicValidationInfos> iter = GetValidationInfosWithValue(values, value).GetEnumerator();
            if (iter == null)
            {
                return null;
            }

            if (!iter.MoveNext())
            {
                return null;
            }            

            return iter.Current;
        }
    }
}
