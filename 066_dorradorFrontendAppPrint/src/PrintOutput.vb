' Holds the ordered list of Print objects that make up one printed report and renders them
' together as HTML. bLoadReport fills the list from the custom-report tables: first the main
' report, then one Print for each sub-report row, each appended at the end through bAdd. fsHTML
' keeps the caller's client info in moClientinfo and passes the whole object to
' gfsGetMasterReportHTML. The collection is created on first use, and bClear drops it.
Imports dorrador.Sys.Data.PublicTypes
Imports dorrador.Sys.Tools.Collection
Imports dorrador.BaseApp.ClientCallBack
Imports dorrador.Sys.Tools.FastString
Imports dorrador.Sys.Data.DataFunctions
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.ClientValues
Imports dorrador.Sys.Data.PublicEnums


Public Class PrintOutput
    Implements IEnumerable

    ''' <summary>
    ''' Nothing until the first bAdd or GetEnumerator call, and again after bClear, so lCount and
    ''' bRemove test for Nothing first.
    ''' </summary>
    Private mcolPrints As Sys.Tools.Collection
    Private moClientinfo As ClientInfo

    Public ReadOnly Property oItem(ByVal lIndex As Integer)
        Get
            Dim oPrint As Print
            oPrint = mcolPrints.Item(lIndex)
            Return oPrint

        End Get

    End Property

    ''' <summary>
    ''' With no collection the result is never assigned, so it returns the Integer default of 0.
    ''' </summary>
    Public Function lCount() As Integer

        If mcolPrints Is Nothing Then

        Else
            lCount = mcolPrints.Count

        End If

    End Function

    ''' <summary>
    ''' A Print is added even when lID is 0 or negative, but it is then left uninitialised; unlike
    ''' bLoadReport, the form ID is passed as 0.
    ''' </summary>
    Public Function bAdd(ByVal oClientinfo As ClientInfo, ByVal lID As Integer, Optional ByVal lPos As Integer = -1) As Boolean
        Dim oPrint As Print

        oPrint = New Print

        If lID > 0 Then

            ' The caller's client info, as in bLoadReport: moClientinfo is only assigned in
            ' fsHTML, so it is empty or stale before the output is printed.
            oPrint.gbNew(oClientinfo, lID, 0, DataFunctions.wfDesignModeEnum.Report)

        End If

        If mcolPrints Is Nothing Then

            mcolPrints = New Sys.Tools.Collection

        End If

        ' Out-of-range positions append. For example, with 3 prints, lPos -1 or 5 appends at the
        ' end, while lPos 1 is passed on as the insert position.
        If lPos < 0 Or lPos > mcolPrints.Count Then

            mcolPrints.Add(oPrint, "", -1, -1)

        Else

            mcolPrints.Add(oPrint, "", lPos, -1)

        End If

        bAdd = True

    End Function

    Public Function bAdd(ByVal oPrint As Print, Optional ByVal lPos As Integer = -1) As Boolean


        If mcolPrints Is Nothing Then

            mcolPrints = New Sys.Tools.Collection

        End If

        If lPos < 0 Or lPos > mcolPrints.Count Then

            mcolPrints.Add(oPrint, "", -1, -1)

        Else

            mcolPrints.Add(oPrint, "", lPos, -1)

        End If

        bAdd = True

    End Function

    Public Function bRemove(ByVal lIndex As Integer) As Boolean


        If mcolPrints Is Nothing Then


        Else

            ' Only the upper bound is checked; when nothing is removed the result stays False.
            If lIndex > mcolPrints.Count Then


            Else

                mcolPrints.Remove(lIndex)
                bRemove = True

            End If

        End If

    End Function

    ''' <summary>
    ''' Creating an empty collection here lets For Each over a new or cleared output run without a
    ''' Nothing collection.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator

        If mcolPrints Is Nothing Then

            mcolPrints = New Sys.Tools.Collection

        End If

        Return mcolPrints.GetEnumerator

    End Function

    Public Function bClear() As Boolean

        ' The collection is discarded rather than emptied; the next bAdd creates a fresh one.
        mcolPrints = Nothing
        bClear = True

    End Function

    Public Function fsHTML(ByVal oClientinfo As ClientInfo) As FastString
        Dim fs As FastString

        fs = New FastString
        ' Stored here because mbSetReportParams uses moClientinfo.
        moClientinfo = oClientinfo

        fs.bAppend(DataFunctions.gfsGetMasterReportHTML(moClientinfo, Me, False, 100).sString)

        fsHTML = fs

    End Function

    Public Function bLoadReport(ByVal oClientinfo As ClientInfo, ByVal lID As Integer) As Boolean

        Dim oRS As Recordset
        Dim sSQL As String
        Dim oPrint As Print

        oPrint = New Print
        ' The main report's form ID is read from its own tdCustomReports row.
        oPrint.gbNew(oClientinfo, lID, glGetDBValue(oClientinfo, "FormID", "tdCustomReports", "ReportID=" & lID), DataFunctions.wfDesignModeEnum.Report)

        bAdd(oPrint)


        ' The join brings in each sub-report's own tdCustomReports row, so FormID below belongs to
        ' the sub-report rather than the parent.
        sSQL = " SELECT * FROM tdCustomReportsSub " _
               & "JOIN tdCustomReports " _
               & "ON tdCustomReportsSub.SubReportID=tdCustomReports.ReportID " _
               & " WHERE tdCustomReportsSub.ReportID=" & lID


        oRS = grsGetDBRecordsetDirect(oClientinfo, sSQL)

        While Not oRS.EOF

            oPrint = New Print
            oPrint.gbNew(oClientinfo, oRS.Item("SubReportID").lValue, oRS.Item("FormID").lValue, DataFunctions.wfDesignModeEnum.Report)
            bAdd(oPrint)

            oRS.MoveNext()

        End While

        bLoadReport = True

    End Function


    Private Function mbSetReportParams(ByVal sReportParamsXML As String) As Boolean

        ' Empty XML leaves the stored parameters untouched and returns False. Otherwise
        ' moClientinfo must already be set by fsHTML.
        If sReportParamsXML = "" Then


        Else

            mbSetReportParams = gbSetClientValue(moClientinfo, "ReportParams", sReportParamsXML)

        End If

    End Function

End Class
