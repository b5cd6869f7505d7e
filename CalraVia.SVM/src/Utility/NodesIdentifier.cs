/*
 * Describes where values sit in an XML document and how to build paths to them, from an optional
 * DataSource root, an Item element name, an optional tabPage level and a Leaf. GetItemLeaf,
 * GetLeafXPath and GetWrongLeaf build three path forms from the same properties.
 * PerformSubstringOperation trims a value using Start and End, where -1 means not set.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using CalraVia.SVM.Model;
using CalraVia.SVM.Localization;
using CalraVia.Core.Exceptions;

namespace CalraVia.SVM.Utility
{
    internal class NodesIdentifier
    {
        #region var

        private const string _tabPageTagName = "tabPage";

        #endregion

        #region #

        internal string DataSource
        {
            get;
            set;
        }

        internal string Leaf
        {
            get;
            set;
        }

        internal bool UseTab
        {
            get;
            set;
        }

        internal int Start
        {
            get;
            set;
        }

        internal int End
        {
            get;
            set;
        }

        internal SubstringOperation SubstringOperationDirection
        {
            get;
            set;
        }

        internal string Item
        {
            get;
            set;
        }

        internal string Attribute
        {
            get;
            set;
        }

        internal List<AdditionalInfo> AdditionalInfos
        {
            get;
            set;
        }

        #endregion
        
        #region constructors

        /// <summary>
        /// Start and End at -1 mean no substring trimming; Item defaults to "item".
        /// </summary>
        internal NodesIdentifier()
        {
            DataSource = null;
            Leaf = null;
            Start = -1;
            End = -1;
            UseTab = false;
            SubstringOperationDirection = SubstringOperation.FromStartToEnd;
            Item = "item";
            Attribute = null;
            AdditionalInfos = new List<AdditionalInfo>();
        }

        #endregion

        #region methods

        /// <summary>
        /// Builds the path to the item elements: with DataSource "ds", Item "item" and UseTab true,
        /// the result is "ds/tabPage/item"; without a DataSource it is just Leaf.
        /// </summary>
        internal string GetItemLeaf()
        {
            if (string.IsNullOrEmpty(DataSource))
            {
                return Leaf;
            }
            else
            {
                if (!UseTab)
                    return string.Format("{0}/{1}", DataSource, Item);
                else
                    return string.Format("{0}/{1}/{2}", DataSource, _tabPageTagName, Item);
            }
        }

        /// <summary>
        /// Unlike the other two forms, this joins DataSource and Leaf directly, with no Item or
        /// tabPage level.
        /// </summary>
        internal string GetWrongLeaf()
        {
            if (string.IsNullOrEmpty(DataSource))
                return Leaf;
            else
                return DataSource + "/" + Leaf;
        }

        internal string GetLeafXPath()
        {
            if(string.IsNullOrEmpty(DataSource))
                return Leaf;
            else
            {
                // Leaf comes after Item: DataSource "ds", Item "item" and Leaf "name" give
                // "ds/item/name", or "ds/tabPage/item/name" with UseTab.
                if (!UseTab)
                    return string.Format("{0}/{2}/{1}", DataSource, Leaf, Item);
                else
                    return string.Format("{0}/{3}/{2}/{1}", DataSource, Leaf, Item, _tabPageTagName);
            }
            
        }

        [Obsolete("Mantenuto per retrocompatibilita")]
        internal string GetAdditionalInfo(XmlNode n)
        {
            // Only the first AdditionalInfo is used; an empty or null list yields null.
            if (AdditionalInfos == null || AdditionalInfos.Count == 0)
                return null;
            else
                return AdditionalInfos[0].GetValue(n);
        }

        internal static bool PerformSubstringOperation(string value, out string newValue, NodesIdentifier nid)
        {
            if (!nid.IsSubstringOperationRequired())
            {
                newValue = value;
                return true;
            }
            else
            {
                int valueLen = value.Length;

                int realStart = 0;
                int realEnd = valueLen;


                // FromStartToEnd treats Start and End as indices from the left; the other
                // direction counts them from the right, so Start trims the end of the value and
                // End trims its beginning.
                if (nid.IsStartSet())
                {
                    if (nid.SubstringOperationDirection == SubstringOperation.FromStartToEnd)
                    {

                        realStart = nid.Start;
                    }
                    else
                    {

                        realEnd = valueLen - nid.Start;

                    }
                }

                if (nid.IsEndSet())
                {
                    if (nid.SubstringOperationDirection == SubstringOperation.FromStartToEnd)
                    {
                        realEnd = nid.End;

                    }
                    else
                    {
                        realStart = valueLen - nid.End;

                    }
                }

                // For "ABCDEFGH" (length 8) with Start 2 and End 5, the forward direction gives
                // "CDE". Reversed, the same values give realEnd 6 and realStart 3, so "DEF".
                // Empty, inverted or out-of-bounds ranges return false with newValue null.
                if (realEnd <= realStart || realEnd > valueLen || realStart < 0)
                {
                    newValue = null;
                    return false;
                }
                else
                {
                    newValue = value.Substring(realStart, realEnd - realStart);
                    return true;
                }

            }
        }

        private bool IsStartSet()
        {
            return Start >= 0;
        }

        private bool IsEndSet()
        {
            return End >= 0;
        }

        private bool IsSubstringOperationRequired()
        {
            return IsStartSet() || IsEndSet();
        }

        #endregion
    }
}
