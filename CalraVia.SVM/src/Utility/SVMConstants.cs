/*
 * Collects fixed string names in one internal class, most of them marked by their identifiers as
 * XML names, so other code refers to them by identifier.
 */
namespace CalraVia.SVM.Utility
{
    /// <summary>
    /// Const values are copied into each caller when it compiles, so changing one takes effect only
    /// after that code is rebuilt.
    /// </summary>
    internal class SVMConstants
    {
        internal const string DummyRoot = "myDummyRoot";
        internal const string SVM_XML_LEAF = "leaf";
        internal const string SVM_XML_LOWERBOUND = "lower";
        internal const string SVM_XML_UPPERBOUND = "upper";
        internal const string SVM_XML_COUNT = "count";
        internal const string SVM_XML_MASTERLEAF = "masterLeaf";
        internal const string SVM_XML_SLAVELEAF = "slaveLeaf";
        /// <summary>
        /// These names and the addendum names below share the masterLeaf prefix and differ only by
        /// suffix.
        /// </summary>
        internal const string SVM_XML_LOWERBOUNDLEAF = "masterLeafLowerBound";
        internal const string SVM_XML_UPPERBOUNDLEAF = "masterLeafUpperBound";
        internal const string SVM_XML_USEDATASOURCE = "useDataSource";
        internal const string SVM_XML_LOWERBOUNDLEAFADDENDUM = "masterLeafLowerBoundAddendum";
        internal const string SVM_XML_UPPERBOUNDLEAFADDENDUM = "masterLeafUpperBoundAddendum";
        internal const string SVM_XML_MASTERLEAFVALUE = "masterLeafValue";
        internal const string SVM_XML_SLAVELEAFVALUE = "slaveLeafValue";
    }
}
