Public Class PublicEnums
#Region "Datenbankenumerationen"
    ''' <summary>
    ''' Only MSSQL is defined.
    ''' </summary>
    Enum wfEnumDataSourceTypes
        wfDataSourceTypeMSSQL = 0
    End Enum
    Enum wfEnumDataSourceVersions
        wfDataSourceVersionMSSQL70 = 70 'ohne Support
    End Enum
    ''' <summary>
    ''' Numbering starts at 1. RecordID defaults to wfDataSourceData; the cache setting is read from
    ''' wfDataSourceGlobal.
    ''' </summary>
    Enum wfEnumDataSources
        wfDataSourceSystem = 1
        wfDataSourceData = 2
        wfDataSourceGlobal = 3
        wfDataSourceDocuments = 4
        wfDataSourceExternal1 = 5
        wfDataSourceExternal2 = 6
        wfDataSourceExternal3 = 7
        ' The names 009 (Sys.Document) reads the sources under.
        DBUseObjects = wfDataSourceData
        wfDataSourceMain = wfDataSourceData
        wfDataSourceDBMain = wfDataSourceDocuments
        ' The names 010 (AspBusinessLinks) passes the data source under.
        enDS = wfDataSourceData
        enTS = wfDataSourceData
        DBAPPDB = wfDataSourceData
    End Enum
#End Region
    Enum wfEnumLogEventCategories
        wfLogEventUnknown = 0

        wfLogEventSystem = 1
        wfLogEventBaseData = 2

        wfLogEventSales = 3
        wfLogEventPurchase = 4
        wfLogEventReporting = 5
        wfLogEventStock = 6
        wfLogEventCMS = 7
        wfLogEventCRM = 8
        wfLogEventB2B = 9

        wfLogEventERPFrontend = 10
        wfLogEventPrint = 11
    End Enum

    Enum wfEnumErrorTypes
        ''' <summary>
        ''' 0 stands for all error types rather than one type.
        ''' </summary>
        wfErrorTypeAll = 0
        wfErrorTypeError = 1
        wfErrorTypeWarning = 2
        wfErrorTypeDebug = 3
        enEtError = wfErrorTypeError
    End Enum

#Region "ClientInfo"

    Enum wfEnumClientInfoStatus
        wfClientInfoStatusEmpty = 0
        wfClientInfoStatusCreated = 1
        wfClientInfoStatusConnected = 2
        wfClientInfoStatusRunning = 3
    End Enum

    ''' <summary>
    ''' The three connection entries use the same numbers as System, Data and Global in
    ''' wfEnumDataSources.
    ''' </summary>
    Enum wfEnumClientInfo
        wfClientInfoConnSystem = 1
        wfClientInfoConnData = 2
        wfClientInfoConnGlobal = 3
        wfClientInfoDivisionNr = 4
        wfClientInfoBookingDate = 5
        wfClientInfoFinancialPeriod = 6
        wfClientInfoUser = 7
        wfClientInfoLanguage = 8
        wfClientInfoStatus = 9
        wfClientInfoDataSourceType = 10 'UI-Parameterspeicher
        wfClientInfoDataSourceVersion = 11 'UI-Parameterspeicher
        wfClientInfoCommonPermissions = 12
        wfClientInfoEditionFlags = 13
    End Enum


#End Region


    ''' <summary>
    ''' The taxation of a business partner (tdCustomers.Taxation) that tax groups are found by: 1 a domestic buyer.
    ''' </summary>
    Enum wfEnumCustomerType
        wfCtBuyer = 1
    End Enum

    ''' <summary>
    ''' The level a general property (158 GeneralProperties) is read at: DivisionConvLevel reads the
    ''' division's row, where the division has none the row for all divisions (0).
    ''' </summary>
    Enum wfConvLevel
        DivisionConvLevel = 1
    End Enum
End Class
