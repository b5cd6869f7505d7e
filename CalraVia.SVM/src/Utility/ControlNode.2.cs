/*
 * Holds the data source, leaf, optional attribute, compare text, integer value, and optional mode
 * and operator that ParseControlNode fills in.
 */
namespace CalraVia.SVM.Utility
{
    internal class ControlNode
    {

        public string DataSource { get; set; }
        public string Leaf { get; set;}
        public string Attribute { get; set; }
        public string Compare { get; set; }
        public int Value { get; set; }
        public string Mode { get; set; }
        public string Operator { get; set; }
  
    }
}
