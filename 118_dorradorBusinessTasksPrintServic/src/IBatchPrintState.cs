using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.wfIBatchPrintState
{
    /// <summary>
    /// The code a print batch type names (tsPrintBatchTypes BatchCommitPage, BusinessTaskFullName),
    /// run when a batch or one of its positions has been printed.
    /// </summary>
    public interface IBatchPrintState
    {
        bool gbBatchPrinted(ClientInfo oClientInfo, string sBatchID, string nBatchTypeID, string sInfoString);
        bool gbBatchDataPrinted(ClientInfo oClientInfo, string sBatchDataID, string nBatchTypeID, string sInfoString);
    }
}
