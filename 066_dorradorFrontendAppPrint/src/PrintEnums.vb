' The enumerations the print engine reads under names declared in none of the parts; only the
' members the callers use. Batch types follow tsPrintBatches.BatchTypeID as ToolFunctions maps
' them (2 sales orders, 3 purchase orders, 5 other calculation documents).

Public Enum wfMemberActiontypes
    wfActionText3 = 1
    wfActionText4 = 2
    wfActionText5 = 3
    wfMemberFooterBlock = 4
    wfPictureField = 5
    wfHTMLText = 6
    wfHTMLText2 = 7
    wfHonoraryText = 8
    wfCustomHtmlTable = 9
End Enum

Public Enum wfPrintFormMemberTypes
    wfMemberHeader = 4
End Enum

Public Enum wfEnumReportMemberTypes
    mtCustomTable = 1
    mtHoizontalDataTable = 2
End Enum

Public Enum wfEnumPrintReportMemberTypes
    PRINTETIKETTE = 1
End Enum

Public Enum wfEnumPrintReportMemberActions
    NICHTS = 0
End Enum

Public Enum enDocumentFormat
    dcfPng = 1
    dcfExcel = 2
End Enum

Public Enum wfRptDataSource
    rpt_StdNone = 0
    rpt_Default = 1
    rpt_UserDataView = 2
    rpt_SearchAdHoc = 3
End Enum

Public Enum wfEnumSmartReportDataSource
    None = 0
    Datasets = 1
    Form = 2
    StoredProcedure = 3
End Enum

Namespace Processing.Enumerations
    Public Enum wfEnumBatchType
        OrderDocuments = 2
        PurchaseOrderDocuments = 3
        OtherCalculateDocument = 5
    End Enum
End Namespace
