/*
 * Describes a layout column split into two panels. Each panel names a component by its panel id
 * and carries a start size and a minimum size. Instances are built either from explicit values or
 * from an XML node with panel1 and panel2 children, and either way the column type is Splitter.
 */
using System;
using System.Xml;
using CalraVia.Core.Exceptions;
using CalraVia.SDC.Localization;
using CalraVia.SDC.Utility;

// ReSharper disable once CheckNamespace
namespace CalraVia.SDC.Model {
    /* Colonna con layout splitted */

    internal class SplitterColumn : Column {
        #region Construttori

        /// <summary>
        /// The type argument goes to the base constructor, but Type is then set to Splitter, and
        /// both panel width types are fixed to percentage.
        /// </summary>
        internal SplitterColumn(ColumnType type, int id, int width, WidthType widthType, int order, int panel1Id, int panel2Id, int panel1MinSize, int panel2MinSize, int panel1StartSize, int panel2StartSize) : base(type, id, width, widthType, order) {
            Panel1WidthType = WidthType.Percentuage;
            Panel2WidthType = WidthType.Percentuage;

            Type = ColumnType.Splitter;

            Panel1MinSize = panel1MinSize;
            Panel2MinSize = panel2MinSize;
            Panel1Id = panel1Id;
            Panel2Id = panel2Id;
            Panel1StartSize = panel1StartSize;
            Panel2StartSize = panel2StartSize;
        }

        /// <summary>
        /// Reads the column's width, then each panel's id, startWidth and minSize. A missing node
        /// or attribute throws, and a non-numeric id throws from int.Parse.
        /// </summary>
        internal SplitterColumn(XmlNode node, int order) {
            Type = ColumnType.Splitter;
            Order = order;
            int width;
            string sWidth = node.Attributes["width"].Value;
            WType = SDCUtility.GetWidthAndType(sWidth, out width);
            Width = width;
            XmlNode panel1Node = node.SelectSingleNode(SDC_XML_PANEL1);
            Panel1Id = int.Parse(panel1Node.Attributes["id"].Value);
            int splitWidth;
            // GetWidthAndType returns the width type and passes the number out through splitWidth;
            // for startWidth both are kept.
            Panel1WidthType = SDCUtility.GetWidthAndType(panel1Node.Attributes["startWidth"].Value, out splitWidth);
            Panel1StartSize = splitWidth;
            // For minSize only the number is kept, and its width type is discarded.
            SDCUtility.GetWidthAndType(panel1Node.Attributes["minSize"].Value, out splitWidth);
            Panel1MinSize = splitWidth;
            XmlNode panel2Node = node.SelectSingleNode(SDC_XML_PANEL2);
            Panel2Id = int.Parse(panel2Node.Attributes["id"].Value);
            Panel2WidthType = SDCUtility.GetWidthAndType(panel2Node.Attributes["startWidth"].Value, out splitWidth);
            Panel2StartSize = splitWidth;
            SDCUtility.GetWidthAndType(panel2Node.Attributes["minSize"].Value, out splitWidth);
            Panel2MinSize = splitWidth;
        }

        #endregion Construttori

        #region Inner Variables

        private const string SDC_XML_PANEL1 = "panel1";
        private const string SDC_XML_PANEL2 = "panel2";

        #endregion Inner Variables

        #region Properties

        internal int Panel1Id { get; set; }
        internal int Panel2Id { get; set; }
        internal int Panel1MinSize { get; set; }
        internal int Panel2MinSize { get; set; }
        internal int Panel1StartSize { get; set; }
        internal int Panel2StartSize { get; set; }
        internal WidthType Panel1WidthType { get; set; }
        internal WidthType Panel2WidthType { get; set; }

        #endregion Properties
    }
}
