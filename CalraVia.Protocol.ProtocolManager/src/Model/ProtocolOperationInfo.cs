using System.Collections.Generic;
using CalraVia.Core.FileManagement;
using CalraVia.Protocol.ProtocolManager.Parameters;

namespace CalraVia.Protocol.ProtocolManager.Model
{
    /// <summary>
    /// One operation on one device: the files handed in (FileListTx; for an upload, the extras
    /// asked for), the files received (FileListRx), the rules for extras, and the outcome.
    /// </summary>
    public class ProtocolOperationInfo
    {
        public OperationType OperationType { get; private set; }

        /// <summary>Milliseconds the device may take to answer.</summary>
        public int Timeout { get; set; }

        public List<BTFileInfo> FileListTx { get; set; }

        public List<BTFileInfo> FileListRx { get; private set; }

        /// <summary>The folder the received files go into.</summary>
        public string CodeBaseForUploadedFiles { get; set; }

        public List<ExtraFileRule> XtrFilesRulesRx { get; set; }

        public List<ExtraFileRule> XtrFilesRulesTx { get; set; }

        public bool OperationCorrectlyCompleted { get; internal set; }

        public string ErrorMessage { get; internal set; }

        public ProtocolOperationInfo(OperationType operationType)
            : this(operationType, new List<BTFileInfo>())
        {
        }

        public ProtocolOperationInfo(OperationType operationType, List<BTFileInfo> fileList)
            : this(operationType, fileList, 5000)
        {
        }

        public ProtocolOperationInfo(OperationType operationType, List<BTFileInfo> fileList, int timeout)
        {
            OperationType = operationType;
            FileListTx = fileList ?? new List<BTFileInfo>();
            FileListRx = new List<BTFileInfo>();
            Timeout = timeout;
            XtrFilesRulesRx = new List<ExtraFileRule>();
            XtrFilesRulesTx = new List<ExtraFileRule>();
        }

        public void AddRuleRx(string dir, ExtraFileRule.RxActionVal action)
        {
            XtrFilesRulesRx.Add(new ExtraFileRule(dir, action));
        }

        public void AddRuleTx(string dir, ExtraFileRule.TxActionVal action, bool confDependent)
        {
            XtrFilesRulesTx.Add(new ExtraFileRule(dir, action, confDependent));
        }
    }
}
