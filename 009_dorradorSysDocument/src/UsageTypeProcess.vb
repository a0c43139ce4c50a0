' Classifies stored document binaries by the table that references them. bGetItemList returns a
' semicolon-separated list of the IDs of tdDocumentBinary rows whose UsageType is still NULL,
' narrowed by the clause that UsageTypeMethods.gsParamClause builds from the parameters.
' bProcessItem takes one such ID. It first fills in the size and parsed dates if DocumentSize is
' empty, then writes a UsageType code. The batch and process open/close hooks only return True, so
' no state carries over between calls.
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Sys.Data.Extensions
Imports dorrador.Sys.Data.PublicEnums.wfEnumDataSources
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.StringFunctions

''' <summary>
''' Diese Klasse beinhaltet die Originalfunktionen
''' </summary>
Public Class UsageTypeProcess
    Implements Sys.Main.IServerProcess

#Region "bGetItemList()  :  Bereitet die Items-Liste für die Abarbeitung durch den Server vor"
''' <summary>
''' When no rows match, sItemList becomes an empty string and the function still returns True.
''' </summary>
Public Function bGetItemList(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String, _
                             ByRef sItemList As String) As Boolean _
                             Implements Sys.Main.IServerProcess.bGetItemList

    Dim frs As Sys.Data.FastRecordset
    Dim sItems As New Sys.Tools.FastString
    Dim bFirstDone As Boolean = False
    Dim sClause As String = ""

    ' Only unclassified rows are listed, and every path of bProcessItem writes a UsageType, so a
    ' processed row leaves later lists.
    sClause = gsClauseAnd(sClause, "UsageType IS NULL")
    sClause = gsClauseAnd(sClause, UsageTypeMethods.gsParamClause(oClientInfo, sParams))

    ' Reads only DocumentID from the main document database, ordered by DocumentID, so the list is
    ' ascending.
    frs = gfrsGetFastRecordset(oClientInfo, "DocumentID", "tdDocumentBinary", sClause, "", "DocumentID", wfDataSourceDBMain)
    Do Until frs.EOF
        ' A separator goes before every ID except the first, so IDs 5, 7 and 9 give "5;7;9".
        If bFirstDone Then
            sItems.bAppend(";")
        Else
            bFirstDone = True
        End If
        ' The ID is read through lValue, so it is written into the list as a whole number.
        sItems.bAppend(frs(0).lValue)
        frs.MoveNext()
    Loop

    sItemList = sItems.sString
    Return True
End Function
#End Region ' bGetItemList

#Region "bProcessItem()  :  Für jedes Teilelement einzeln abzuhandelnde Vorschriften"
Public Function bProcessItem(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String, _
                             ByVal oParams As Sys.Tools.DynamicObject, ByVal sItemID As String) As Boolean _
                             Implements Sys.Main.IServerProcess.bProcessItem

    Dim sDBObject As String = "tdDocumentBinary"

    ' Massnahme 1: Größenangabe, die theoretisch nicht gebraucht, aber für Nachfälle ganz angenehm ist
    Dim sCondition As String = "DocumentID=" & glCInt(sItemID) & " AND DocumentSize IS NULL"
    ' The size and date fill-in runs only while DocumentSize is NULL, so it is done once per row.
    If gbDBExists(oClientInfo, "DocumentID", sDBObject, sCondition, wfDataSourceDBMain) Then
        ' DATALENGTH gives bytes and dividing by 1024.0 gives decimal kilobytes, so 2048 bytes
        ' become 2.0. Missing data gives 0, which keeps this step from running again.
        Dim sUpdate As String = "DocumentSize=ISNULL( DATALENGTH(DocumentData2)/1024.0 , 0)"
        ' From here the condition matches the ID alone, because the final update must run even
        ' though it fills DocumentSize.
        sCondition = "DocumentID=" & glCInt(sItemID)

        Dim frs As Sys.Data.Recordset = grsGetDBRecordset(oClientInfo, "Creation, LastAccess, CreationDate, LastAccessDate", _
                                            sDBObject, sCondition, , , wfDataSourceDBMain)
        If Not frs.EOF Then
            ' The text field is parsed only when the matching date column does not yet hold a
            ' valid date.
            If frs.item("LastAccess").sValue <> "" And Not gbDate(frs.item("LastAccessDate").dtValue) Then
                ' Appending "/" makes Split return at least two parts. A value without a slash
                ' then yields an empty time part instead of an index error.
                Dim sDateLast() As String = Split(frs.item("LastAccess").sValue & "/", "/")
                Dim sDateTemp As String = sDateLast(0)
                Dim sTimeTemp As String = sDateLast(1)
                Dim tsTime As TimeSpan
                ' The TryParse result is ignored. If parsing fails, tsTime stays zero and the date
                ' falls at midnight.
                TimeSpan.TryParse(sTimeTemp, tsTime)
                Dim dt As DateTime = gdtCDate(sDateTemp).Add(tsTime)
                ' The column is added to the update only when the combined value passes gbDate.
                If gbDate(dt) Then
                    sUpdate = sUpdate & ",LastAccessDate=" & gs2Sql(dt, True)
                End If
            End If

            ' Same parsing for the creation text into CreationDate.
            If frs.item("Creation").sValue <> "" And Not gbDate(frs.item("CreationDate").dtValue) Then
                Dim sDateCreate() As String = Split(frs.item("Creation").sValue & "/", "/")
                Dim sDateTemp As String = sDateCreate(0)
                Dim sTimeTemp As String = sDateCreate(1)
                Dim tsTime As TimeSpan
                TimeSpan.TryParse(sTimeTemp, tsTime)
                Dim dtC As DateTime = gdtCDate(sDateTemp).Add(tsTime)
                If gbDate(dtC) Then
                    sUpdate = sUpdate & ",CreationDate=" & gs2Sql(dtC, True)
                End If
            End If
        End If

        ' DocumentSize is always set, and each date column is added only when a value was derived
        ' above.
        glDBUpdate(oClientInfo, sDBObject, sUpdate, sCondition, wfDataSourceDBMain)
    End If

    ' Massnahme 2: Usage type setzen
    sCondition = "PrivateDocID=" & glCInt(sItemID)
    ' The referencing tables are checked in a fixed order and the first match wins: tdDocuments
    ' gives 1, tdDocumentVersions 2, tdMailInfos 3 and tdMailContents 4. The checks query
    ' wfDataSourceMain, while the updates go to wfDataSourceDBMain.
    If gbDBExists(oClientInfo, "PrivateDocID", "tdDocuments", sCondition, wfDataSourceMain) Then
        glDBUpdate(oClientInfo, sDBObject, "UsageType=1", _
            "DocumentID=" & glCInt(sItemID), wfDataSourceDBMain)
        Return True
    End If
    sCondition = "PrivateDocID=" & glCInt(sItemID)
    If gbDBExists(oClientInfo, "PrivateDocID", "tdDocumentVersions", sCondition, wfDataSourceMain) Then
        glDBUpdate(oClientInfo, sDBObject, "UsageType=2", _
            "DocumentID=" & glCInt(sItemID), wfDataSourceDBMain)
        Return True
    End If
    sCondition = "PrivateDocID=" & glCInt(sItemID)
    If gbDBExists(oClientInfo, "PrivateDocID", "tdMailInfos", sCondition, wfDataSourceMain) Then
        glDBUpdate(oClientInfo, sDBObject, "UsageType=3", _
            "DocumentID=" & glCInt(sItemID), wfDataSourceDBMain)
        Return True
    End If
    sCondition = "PrivateDocID=" & glCInt(sItemID)
    If gbDBExists(oClientInfo, "PrivateDocID", "tdMailContents", sCondition, wfDataSourceMain) Then
        glDBUpdate(oClientInfo, sDBObject, "UsageType=4", _
            "DocumentID=" & glCInt(sItemID), wfDataSourceDBMain)
        Return True
    End If
    ' A row with no reference gets -1. That value is still non-NULL, so bGetItemList does not
    ' return it again.
    glDBUpdate(oClientInfo, sDBObject, "UsageType=-1", _
        "DocumentID=" & glCInt(sItemID), wfDataSourceDBMain)
    Return True
End Function
#End Region ' bProcessItem

#Region "bOpenBatch()    :  Eröffnungsvorkehrungen für die Portion"
''' <summary>
''' bOpenBatch and the later hooks do no work and only return True.
''' </summary>
Public Function bOpenBatch(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String, _
                 ByVal oParams As Sys.Tools.DynamicObject) As Boolean _
                 Implements Sys.Main.IServerProcess.bOpenBatch

    Return True
End Function
#End Region ' bOpenBatch

#Region "bCloseBatch()   :  Abschlussvorkehrungen für die Portion"
Public Function bCloseBatch(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String, _
                 ByVal oParams As Sys.Tools.DynamicObject) As Boolean _
                 Implements Sys.Main.IServerProcess.bCloseBatch

    Return True
End Function
#End Region ' bCloseBatch

#Region "bCloseServerProcess()  :  Der Prozess wird mit der gegebenen Konfiguration beendet"
Public Function bCloseServerProcess(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String, ByVal bCancel As Boolean) As Boolean _
                 Implements Sys.Main.IServerProcess.bCloseServerProcess

    Return True
End Function
#End Region ' bCloseServerProcess

#Region "bOpenServerProcess()  :  Der Prozess wird unter gegebenen Konfiguration gestartet"
Public Function bOpenServerProcess(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String) _
                As Boolean _
                Implements Sys.Main.IServerProcess.bOpenServerProcess

    Return True
End Function
#End Region ' bOpenServerProcess

End Class
