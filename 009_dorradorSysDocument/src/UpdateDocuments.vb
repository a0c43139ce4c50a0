' Backfills missing tdDocuments.DocumentSizeKB values as a side effect of a before-event. OnBefore
' runs the backfill when general property UpdateDocumentSize is 1 and at least 180 minutes have
' passed since the time stored in UpdateDocumentLastCall; OnInfo and OnAfter do nothing.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools

Public Class UpdateDocuments
  Implements ISysEvents

  Public Sub OnInfo(oClientInfo As Data.ClientInfo, sPublisher As String, sEventName As String, sParams As String, ByRef sMsg As String) Implements ISysEvents.OnInfo
    ' dummy
  End Sub

  Public Sub OnBefore(oClientInfo As Data.ClientInfo, sPublisher As String, sEventName As String, sParams As String, ByRef bCancel As Boolean, ByRef sMsg As String) Implements ISysEvents.OnBefore

    Dim lAutoUpdate As Int32 = 0
    lAutoUpdate = GeneralProperties.glGetGeneralProperty(oClientInfo, "UpdateDocumentSize")

    Dim tDateTimeLastCaller As Date = DataMethods.gdtGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='UpdateDocumentLastCall' AND DivisionNr=0", Date.MinValue, wfEnumDataSources.wfDataSourceData)
    Dim oDateDifference As TimeSpan

    ' Without a stored last call, the default Date.MinValue equals Nothing, and the difference is
    ' set to one day (1440 minutes), so the first run passes the 180-minute check.
    If tDateTimeLastCaller = Nothing Then
      tDateTimeLastCaller = Date.Now
      oDateDifference = (Date.Now) - Date.Now.AddDays(-1)
    Else
      oDateDifference = (Date.Now) - tDateTimeLastCaller
    End If

    If lAutoUpdate.Equals(1) And oDateDifference.TotalMinutes >= 180 Then

      '/*  UpdateProperty on tdGeneralProperties to avoid the update in documents when no more document exist or be updated */
      '/*  Recordcount on tdDocument IS NULL and DocumentTypeID <> 24  definie the update cycle  */

      Dim RsDocument As Recordset
      Dim lDocumentID As Int32
      Dim cDocumentSizeKB As Decimal

      ' The timestamp is saved in round-trip "O" format before the loop, so calls within the next
      ' 180 minutes skip the backfill even if this run is slow or fails.
      GeneralProperties.gbSetGeneralProperty(oClientInfo, "UpdateDocumentLastCall", Date.Now.ToString("O"))

      Dim sTable As String = "tdDocuments AS d LEFT JOIN tsDocumentTypes AS dt ON dt.DocumentTypeID = d.DocumentType"
      Dim sWhereClause As String = "DocumentSizeKB is null and dt.DocumentTypeID <> 24"

      Dim sGroupBy As String = "DocumentID"
      Dim sOrderBy As String = "DocumentID DESC"

      ' Takes at most 10000 documents without a size, highest id first, excluding DocumentTypeID
      ' 24; any beyond that are handled on later runs.
      RsDocument = DataMethods.grsGetDBRecordset(oClientInfo, "TOP 10000 DocumentID", sTable, sWhereClause, sGroupBy, sOrderBy,
                                                 wfEnumDataSources.wfDataSourceData)

      Do While Not RsDocument.EOF

        lDocumentID = RsDocument.Fields("DocumentID").lValue
        cDocumentSizeKB = DocDocumentsT.glGetDocumentSize(oClientInfo, lDocumentID)

        Dim oParams As New QueryParams
        oParams.AddParamInt("DocumentID", lDocumentID)
        oParams.AddParamCurr("DocumentSizeKB", Tools.DataTypeFunctions.gcCCur(cDocumentSizeKB))

        ' Writes each computed size with a parameterized update, so that document no longer
        ' matches the null filter on the next run.
        DataMethods2.glDBUpdatePQ(oClientInfo, "tdDocuments", "DocumentSizeKB=@DocumentSizeKB", "DocumentID=@DocumentID", oParams)

        RsDocument.MoveNext()

      Loop

    End If

  End Sub


  Public Sub OnAfter(oClientInfo As Data.ClientInfo, sPublisher As String, sEventName As String, sParams As String, ByRef bError As Boolean, ByRef sMsg As String) Implements ISysEvents.OnAfter

    ' dummy

  End Sub


End Class
