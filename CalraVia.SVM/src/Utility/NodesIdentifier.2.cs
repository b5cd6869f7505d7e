using System;
using System.Collections.Generic;
using System.Data;
using System.Text;
using CalraVia.SVM.Localization;

namespace CalraVia.SVM.Utility
{
    /// <summary>
    /// Class for node identifier.
    /// </summary>
    public class NodesIdentifier
    {
        /// <summary>
        /// Datasource xpath.
        /// </summary>
        private string _dataSource;
        public string DataSource
        {
            get { return _dataSource; }
            set 
            { 
                _dataSource = value;
                _waLeaf = string.Format("concat({0}{1},'{2}',{0}{3})", _leaf, _start == 0 ? string.Empty : string.Format( ",{0}",_start), Localize.GetString("pr.WrongAttribute"), _end == 0 ? string.Empty : string.Format( ",{0}",_end));
            } 
        }     

        /// <summary>
        /// Node attribute name (text or attribute).
        /// </summary>
        private string _attribute;
        public string Attribute
        {
            get { return _attribute; }
            set 
            { 
                _attribute = value; 
            }
        }
        
        /// <summary>
        /// leaf xpath.
        /// </summary>
        private string _leaf;
        public string Leaf
        {
            get { return _leaf; }
            set { _leaf = value; }
        }
        /// <summary>
        /// Substring first and/or last char index.
        /// </summary>
        private int _start;
        public int Start
        {
            get { return _start; }
            set
            {
                _start = value;
                _waLeaf = string.Format("concat({0}{1},'{2}',{0})", _leaf, _start == 0 ? string.Empty : string.Format(",{0}", _start), Localize.GetString("pr.WrongAttribute"));
            }
        }
        /// <summary>
        /// Substring last char index.
        /// </summary>
        private int _end;
        public int End
        {
            get { return _end; }
            set
            {
                _end = value;
                _waLeaf = string.Format(@"concat({0}{1},'{2}',{0}{3})", _leaf, _start == 0 ? string.Empty : string.Format(",{0}", _start), Localize.GetString("pr.WrongAttribute"), _end == 0 ? string.Empty : string.Format(",{0}", _end));
            }
        }
        #region LocationDetail

        private string _item;

        public string Item
        {
            get { return this._item; }
            set { this._item = value; }
        }
        

        
        #endregion
        /// <summary>
        /// List of additional infos.
        /// </summary>
        private List<AdditionalInfo> _additionalInfos = new List<AdditionalInfo>();
        public List<AdditionalInfo> AdditionalInfos
        {
            get { return _additionalInfos; }
            set { _additionalInfos = value; }
        }
        #region operator condition
       /// <summary>
       /// Field that contains a list of Strings 
       /// thath will be in and condition 
       /// </summary>
        private List<string> _conditionList;
        public List<string> ConditionList
        {
            get { return _conditionList; }
            set { _conditionList = value;}
        }
        /// <summary>
        /// Field that  contains the string that identify if the  
        /// condition is required or not 
        /// </summary>
        private bool _conditionRequest;
        public bool ConditionRequest
        {
            get { return _conditionRequest; }
            set { _conditionRequest = value;  }
        }
        #endregion
        private string _waLeaf;
        /// <summary>
        /// Get string with wrong attribute value or leaf value.
        /// </summary>    
        internal string GetWrongAttribute()
        {
            return _waLeaf;
        }

        public SubstringOperation SubstringOperationDirection { get; set; }

        public bool UseTab { get; set; }
    }
}
