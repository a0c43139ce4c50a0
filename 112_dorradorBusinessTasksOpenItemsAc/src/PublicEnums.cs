namespace dorrador.BusinessTasks.OpenItems.Accounting
{
    // Values the open-item code compares with or stores, named as its callers name them.

    /// <summary>tdDebitAdviceBatchPos.ProcessFlag: 2 = processed in a batch.</summary>
    public enum wfEnumDebitAdviceBatchProcessFlags { wfDebitAdviceBatchDone = 2 }

    /// <summary>tdOpenItemsDebtMain.VATNotDue: 1 = item of a prepayment invoice.</summary>
    public enum wfEnumArvOpenItemsDebtVATNotDue { Prepayment = 1 }

    /// <summary>Workflow event raised when a prepayment open item keeps a remainder.</summary>
    public enum wfEnumWorkflowEvents { wfEventEntityOpenItemDebtRemain = 112 }

    /// <summary>Period argument of the currency functions: no particular period.</summary>
    public enum wfEnumPeriodNr { wfPeriodNrInitial = -1 }

    /// <summary>tdBookingSessionPos.ReferenceEntityID of a sales order.</summary>
    public enum wfEnumArticleEntityTypes { wfDBArticleEntitySalesOrders = 1 }

    /// <summary>Transfer item types (tdTransferAccounting.ItemType) of the payments.</summary>
    public enum wfEnumDataTables { wfDebtOpenItemsCombineSub = 8 }
    public enum eTransferMethodCodes { TransferMethod_OP_CLOSE = 9 }
}
