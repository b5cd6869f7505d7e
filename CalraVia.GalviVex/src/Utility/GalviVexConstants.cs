using System;
using System.Linq;

namespace CalraVia.GalviVex.Utility
{
    internal class GalviVexConstants
    {
        internal const string tabPage = "tabPage";
        internal const string item = "item";
        internal const string id = "id";
        internal const string name = "name";

        // Used to identify xml node to load GalviVex
        internal const string XML_NODE_TAG = "nodes/node";
        // Used to identify categories of XML structure for configuration file loading
        internal const string XML_CATEGORIES_TAG = "categories/category";
        // Used to identify parameters of XML structure for configuration file loading
        internal const string XML_PARAMTERS_TAG = "parameters/parameter";
        // Used to define event start
        internal const string XML_ATTRIBUTES_EVENTSTART = "startMode";
        // Used to set if the category is linked to node: in this way the name of category is
        // gotten from BiFormats
        internal const string XML_ATTRIBUTES_LINKEDTONODE = "linkedToNode";
        // Used to identify the kind of operator to use calculating a computed value
        internal const string XML_ATTRIBUTES_COMPUTEDOPERATOR = "computedOperator";

        // Used to identify which node to load from xml configuration
        internal const string XML_DEFAULT_NODE_ID = "1";
        
        public const string XML_DYNAMICNODES_TABPAGES = "tabPages";
        public const string XML_DYNAMICNODES_TABPAGES_ENABLED = "readOnly";
        public const string XML_DYNAMICNODES_TABPAGES_ALLOWDRAGDROP = "allowDragDrop";
        public const string XML_DYNAMICNODES_TABPAGES_ALLOWRENAME = "allowRename";
        public const string XML_DYNAMICNODES_TABPAGES_MINITEMSINPAGE = "minItemsInPage";
        public const string XML_DYNAMICNODES_TABPAGES_MAXITEMSINPAGE = "maxItemsInPage";
        public const string XML_DYNAMICNODES_TABPAGES_MINPAGES = "minPages";
        public const string XML_DYNAMICNODES_TABPAGES_MAXPAGES = "maxPages";
        public const int XML_DYNAMICNODES_TABPAGES_MINPAGES_DEFAULT = 0;
        public const int XML_DYNAMICNODES_TABPAGES_MAXPAGES_DEFAULT = Int32.MaxValue;
        public const string XML_DYNAMICNODES_TABPAGES_MAXITEMS = "maxItems";
        public const int XML_DYNAMICNODES_TABPAGES_MAXITEMS_DEFAULT = Int32.MaxValue;

        
        public const string XML_DYNAMICNODES_ALLOWADDREMOVEITEM = "allowAddOrRemoveItem";
        public const bool XML_DYNAMICNODES_ALLOWADDREMOVEITEM_DEFAULT = true;
        public const string XML_DYNAMICNODES_ID = "dynamic_entity_id";
        public const string XML_DYNAMICNODES_entity = "dynamic_entity";
        // "leaf" is in "col"
        public const string XML_DYNAMICNODES_COLUMN = "col";
        public const string XML_DYNAMICNODES_COLUMNS_LEAF = "leaf";
        public const string XML_DYNAMICNODES_COLUMNS_TYPE = "type";        
        public const string XML_DYNAMICNODES_COLUMNS_COLUMNNAME = "colName";
        public const string XML_DYNAMICNODES_COLUMNS_ORDER = "order";      
        public const string XML_DYNAMICNODES_COLUMNS_DEFAULTVALUE = "default";


        internal const string DefaultRegExpErrMsg = "regExp.defaultErr";
        internal const string NOT_SET_DEFAULT_STRING = "GalviVex.ValueNotSet";
        // register Exps
        internal const string xmlAttributes_RegExp = "regExp";
        internal const string xmlAttributes_RegExpMsg = "regExpMsg";
    }
}
