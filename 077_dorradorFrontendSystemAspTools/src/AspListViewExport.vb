Imports dorrador.Sys.Tools

''' <summary>
''' The list view's CSV export as ListViewDataPage (075) runs it: directly as download, or in the
''' background, where the client gets its answer at once and the file comes later as a document.
''' </summary>
Partial Public Class AspListView

    Public bInCSVExportMode As Boolean
    Public bInAsyncMode As Boolean

    Public Function fsGetCSV() As FastString
        Dim fs As New FastString
        fs.bAppend(sGetCSV())
        Return fs
    End Function

    ''' <summary>
    ''' Answers the client with the description now, so that it need not wait for the export.
    ''' </summary>
    Public Sub gBackgroundProcessStart(ByVal sDesc As String)
        Dim oResponse As System.Web.HttpResponse = System.Web.HttpContext.Current.Response
        oResponse.Write(sDesc)
        oResponse.Flush()
    End Sub

    ''' <summary>
    ''' Ends the request after the background work.
    ''' </summary>
    Public Sub gBackgroundProcessEnd()
        System.Web.HttpContext.Current.ApplicationInstance.CompleteRequest()
    End Sub

End Class
