' Runs one translation request. gTranslate creates a new GetData for each call, wires its
' completion and error events to the two handlers, and starts the request. The handlers re-raise
' the results as this class's own events, so callers subscribe to gEvtDictionaryCompleted and
' gEvtDictionaryError before calling gTranslate.
Option Strict Off
Option Explicit On


Public Class Dictionary

    Public Delegate Sub gDictionaryComplete(ByVal asTranslatedTerms() As String)
    Public Delegate Sub gDictionaryError(ByVal sError As String)

    Public Event gEvtDictionaryCompleted As gDictionaryComplete
    Public Event gEvtDictionaryError As gDictionaryError

    Public Sub gTranslate(ByVal oInfo As wfInfo, ByVal asTerms() As String)
        Dim oGetData As GetData
        oGetData = New GetData
        AddHandler oGetData.gEvtTranslateCompleted, AddressOf gTranslationCompleted
        AddHandler oGetData.gEvtTranslateError, AddressOf gTranslationError
        oGetData.gTranslate(oInfo, asTerms)
        '//translate terms
    End Sub
    Public Sub gTranslationError(ByVal sMessage As String)
        RaiseEvent gEvtDictionaryError(sMessage)
    End Sub
    Public Sub gTranslationCompleted(ByVal asTerms() As String)
        RaiseEvent gEvtDictionaryCompleted(asTerms)
    End Sub

End Class
