using System.Collections.Generic;

namespace CalraVia.Protocol.ProtocolManager.Parameters
{
    /// <summary>
    /// What to do with the extra of one folder when files come from (Rx) or go to (Tx) a device.
    /// </summary>
    public class ExtraFileRule
    {
        public enum RxActionVal
        {
            Ignore = 0,
            Receive = 1
        }

        public enum TxActionVal
        {
            Ignore = 0,
            Send = 1
        }

        public string Dir { get; private set; }

        public RxActionVal RxAction { get; private set; }

        public TxActionVal TxAction { get; private set; }

        /// <summary>The extra goes only together with the configuration.</summary>
        public bool ConfDependent { get; private set; }

        /// <summary>Folders whose extras go with this one.</summary>
        public List<string> Dependencies { get; private set; }

        public ExtraFileRule(string dir, RxActionVal rxAction)
        {
            Dir = dir;
            RxAction = rxAction;
            Dependencies = new List<string>();
        }

        public ExtraFileRule(string dir, TxActionVal txAction, bool confDependent)
        {
            Dir = dir;
            TxAction = txAction;
            ConfDependent = confDependent;
            Dependencies = new List<string>();
        }

        public void AddDependecy(string dir)
        {
            Dependencies.Add(dir);
        }
    }
}
