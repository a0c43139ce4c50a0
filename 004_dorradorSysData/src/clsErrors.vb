' Keeps errors as clsError records in one ordered collection, so callers can add them from text or
' from exceptions and then count, remove or join them into one text, filtered by error type. The
' constructor creates the collection through mInit, and every other member relies on it existing.
' bAdd, bAddErrObj, bClear, sErrText, lCount and oItem trap runtime errors and return their type's
' default instead of throwing. For Each over the class yields the stored clsError items.
Option Explicit On
Option Strict On

Imports dorrador.Sys.Tools

''' <summary>
''' An lNumber of 0 and an empty sSource both count as absent, so sErrText leaves them out of its
''' output.
''' </summary>
Public Class clsError
    Public lNumber As Integer
    Public lType As PublicEnums.wfEnumErrorTypes
    Public sText As String
    Public sSource As String
End Class

Public Class clsErrors
    Implements System.Collections.IEnumerable
    'Errors iwth add errobj

#Region "  Private Vars"
    Dim mcolErrors As Tools.Collection
#End Region


    Public Function bAdd(ByVal sText As String) As Boolean
        Return bAdd(0, sText)
    End Function
    ''' <summary>
    ''' The one-argument overload passes number 0, which marks the entry as having no code. If
    ''' anything fails, the error handler exits and the function returns False.
    ''' </summary>
    Public Function bAdd(ByVal lNumber As Integer, ByVal sText As String, Optional ByVal sSource As String = "", Optional ByVal lType As PublicEnums.wfEnumErrorTypes = PublicEnums.wfEnumErrorTypes.wfErrorTypeError, Optional ByVal lPos As Integer = 0) As Boolean

        'add an error to the error collection
        On Error GoTo bAdd_Error

        Dim objErr As New clsError

        objErr.lNumber = lNumber
        objErr.lType = lType
        objErr.sText = sText
        objErr.sSource = sSource

        ' A positive lPos is passed as the third argument of the collection's Add. A zero or
        ' negative lPos appends the error at the end.
        If lPos > 0 Then
            mcolErrors.Add(objErr, , lPos)
        Else
            mcolErrors.Add(objErr)
        End If

        Return True

bAdd_End:
        Exit Function

bAdd_Error:
        GoTo bAdd_End
    End Function
    Public Function bAddErrObj(ByVal oException As Exception) As Boolean
        'add an error to the error collection

        Return bAddErrObj(oException, PublicEnums.wfEnumErrorTypes.wfErrorTypeError)

    End Function

    Public Function bAddErrObj(ByVal oException As Exception, ByVal lType As PublicEnums.wfEnumErrorTypes) As Boolean
        'add an error to the error collection

        Return bAddErrObj(oException, lType, 0)

    End Function


    ''' <summary>
    ''' A null exception hits Return Nothing, which a Boolean function turns into False, so nothing
    ''' is added. lNumber is always 0 here because the error comes from an exception, not from a
    ''' code.
    ''' </summary>
    Public Function bAddErrObj(ByVal oException As Exception, ByVal lType As PublicEnums.wfEnumErrorTypes, ByVal lPos As Integer) As Boolean
        'add an error to the error collection

        If oException Is Nothing Then Return Nothing

        Dim objErr As New clsError
        objErr.lNumber = 0
        objErr.lType = lType
        objErr.sText = oException.Message
        objErr.sSource = oException.Source

        ' The handler is set after the record is built, so only the Add into the collection is
        ' trapped.
        On Error GoTo bAddErrObj_Error

        If lPos > 0 Then
            mcolErrors.Add(objErr, , lPos)
        Else
            mcolErrors.Add(objErr)
        End If

        Return True

bAddErrObj_End:
        Exit Function

bAddErrObj_Error:
        GoTo bAddErrObj_End
    End Function
    Public Function bClear() As Boolean
        'clear the errors collection
        Return bClear(PublicEnums.wfEnumErrorTypes.wfErrorTypeAll)
    End Function
    Public Function bClear(ByVal lType As PublicEnums.wfEnumErrorTypes) As Boolean

        Dim X As Integer
        On Error GoTo bClear_Error

        ' The loop runs from last to first, so each removal leaves the indices still to be visited
        ' unchanged. The indices are used as zero-based.
        For X = mcolErrors.Count() - 1 To 0 Step -1
            If lType = PublicEnums.wfEnumErrorTypes.wfErrorTypeAll Then
                mcolErrors.Remove(X)
            Else
                Dim oErr As clsError = CType(mcolErrors(X), clsError)
                If oErr.lType = lType Then mcolErrors.Remove(X)
            End If
        Next

        Return True

bClear_End:
        Exit Function

bClear_Error:
        GoTo bClear_End

    End Function
    Public Function sErrText() As String
        'return the error text
        Return sErrText(PublicEnums.wfEnumErrorTypes.wfErrorTypeAll)
    End Function
    Public Function sErrText(ByVal lType As PublicEnums.wfEnumErrorTypes) As String
        'return the error text
        Return sErrText(lType, -1, False)
    End Function
    ''' <summary>
    ''' An lErrCount of -1 means no limit. Otherwise the loop stops after that many matching
    ''' entries; with 2, only the first two errors of the type are joined.
    ''' </summary>
    Public Function sErrText(ByVal lType As PublicEnums.wfEnumErrorTypes, ByVal lErrCount As Integer, ByVal bClientFormat As Boolean) As String
        'return the error text

        Dim lFound As Integer
        Dim X As Integer, Y As Integer
        Dim sReturn As New FastString

        On Error GoTo sErrText_Error

        Y = mcolErrors.Count()

        For X = 0 To Y - 1
            If lErrCount <> -1 And lFound >= lErrCount Then
                Exit For
            End If
            Dim oErr As clsError = CType(mcolErrors(X), clsError)
            If lType = PublicEnums.wfEnumErrorTypes.wfErrorTypeAll Or oErr.lType = lType Then
                sReturn.bAppend(oErr.sText)
                ' For text "Bad", source "Db" and number 5, this gives "Bad (Db Code: 5 )"
                ' followed by a line break.
                If oErr.lNumber <> 0 Or oErr.sSource <> "" Then
                    sReturn.bAppend(" (")
                    If oErr.sSource <> "" Then sReturn.bAppend(oErr.sSource)
                    If oErr.lNumber <> 0 Then sReturn.bAppend(" Code: " & oErr.lNumber & " ")
                    sReturn.bAppend(")")
                End If
                sReturn.bAppend(StringFunctions.vbCrLf)
                lFound = lFound + 1
            End If
        Next

        ' Client format replaces each CrLf with the two characters \n, so the text fits on a
        ' single line.
        If bClientFormat Then
            Return StringFunctions.Replace(sReturn.sString, StringFunctions.vbCrLf, "\n", True)
        Else
            Return sReturn.sString
        End If

' Reached only after an error, so the function returns Nothing instead of a string.
sErrText_End:

        Exit Function

sErrText_Error:

        GoTo sErrText_End
    End Function

    Public Function lCount() As Integer
        'return the number of errors 
        Return lCount(PublicEnums.wfEnumErrorTypes.wfErrorTypeAll)
    End Function

    Public Function lCount(ByVal lType As PublicEnums.wfEnumErrorTypes) As Integer
        'return the number of errors 

        Dim lFound As Integer
        On Error GoTo lCount_Error

        ' For all types, the collection's own count is returned without a scan.
        If lType = PublicEnums.wfEnumErrorTypes.wfErrorTypeAll Then
            Return mcolErrors.Count()
        End If

        Dim X As Integer, Y As Integer
        Y = mcolErrors.Count()

        For X = 0 To Y - 1
            Dim oErr As clsError = CType(mcolErrors(X), clsError)
            If oErr.lType = lType Then
                lFound = lFound + 1
            End If
        Next

        Return lFound

lCount_End:
        Exit Function

lCount_Error:
        GoTo lCount_End

    End Function
    ''' <summary>
    ''' With Resume Next, a failed lookup skips the assignment and oItem stays Nothing.
    ''' </summary>
    Public Function oItem(ByVal lIndex As Integer) As clsError
        'return an individual error, oItem = Nothing if error not found
        On Error Resume Next
        oItem = Nothing
        oItem = CType(mcolErrors(lIndex), clsError)
    End Function

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return mcolErrors.GetEnumerator
    End Function

#Region "  Private Subs & Functions"
    Private Sub mInit()
        'initialise the private vars
        mcolErrors = New Tools.Collection
    End Sub
#End Region
#Region "  Class Constructor"

    Sub New()
        Call mInit()
    End Sub
#End Region
End Class
