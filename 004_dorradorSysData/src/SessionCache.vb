Imports dorrador.Sys.Tools.DataTypeFunctions

''' <summary>
''' Keeps per-session values in a single keyed collection, addressed by a class, a type and a key
''' that msGetColKey joins into one string. Setters replace any existing entry, and getters fall
''' back to a default from the caller when an entry is missing or Nothing. The constructor empties
''' the cache through gbClearCache, so the collection exists before any other call.
''' </summary>
Public Class SessionCache

    'Collection-Key: Class+Type+Key
    Private mcolCache As Sys.Tools.Collection

    ''' <summary>
    ''' Replaces the collection instead of removing items one by one, so every stored value is
    ''' dropped at once.
    ''' </summary>
    Public Function gbClearCache() As Boolean
        mcolCache = New Sys.Tools.Collection()

        gbClearCache = True
    End Function

    ''' <summary>
    ''' Exceptions from the lookup are swallowed, and the result then stays False.
    ''' </summary>
    Public Function gbExistsValue(ByVal sClass As String, ByVal sType As String, ByVal sKey As String) As Boolean

        Try
            If mcolCache.bItemExists(msGetColKey(sClass, sType, sKey)) = True Then
                gbExistsValue = True
                Exit Function
            End If
        Catch
        End Try

    End Function

    ''' <summary>
    ''' A stored Nothing cannot be told apart from a missing entry; both cases return vntDefault.
    ''' </summary>
    Public Function gvntGetValue(ByVal sClass As String, ByVal sType As String, ByVal sKey As String, ByVal vntDefault As Object) As Object
        Dim vntValue As Object = Nothing

        Try
            If mcolCache.bItemExists(msGetColKey(sClass, sType, sKey)) Then
                vntValue = mcolCache.Item(msGetColKey(sClass, sType, sKey))
            End If
        Catch ex As Exception
        End Try

        If Not vntValue Is Nothing Then
            gvntGetValue = vntValue
        Else
            gvntGetValue = vntDefault
        End If

    End Function

    Public Function gsGetValue(ByVal sClass As String, ByVal sType As String, ByVal sKey As String, ByVal sDefault As String) As String
        gsGetValue = CStr(gvntGetValue(sClass, sType, sKey, sDefault))
    End Function

    Public Function glGetValue(ByVal sClass As String, ByVal sType As String, ByVal sKey As String, ByVal lDefault As Integer) As Integer
        glGetValue = glCInt(gvntGetValue(sClass, sType, sKey, lDefault))
    End Function


    ''' <summary>
    ''' Removes first and then adds, so setting an existing key overwrites it instead of failing as
    ''' a duplicate.
    ''' </summary>
    Public Function gbSetValue(ByVal sClass As String, ByVal sType As String, ByVal sKey As String, ByVal vntValue As Object) As Boolean
        Dim sKey2 As String

        sKey2 = msGetColKey(sClass, sType, sKey)

        If gbExistsValue(sClass, sType, sKey) Then mcolCache.Remove(sKey2)

        mcolCache.Add(vntValue, sKey2, -1, -1)
        gbSetValue = True
    End Function

    Public Function gbClearValue(ByVal sClass As String, ByVal sType As String, ByVal sKey As String) As Boolean

        On Error Resume Next
        ' On Error Resume Next makes removing an absent key a no-op.
        mcolCache.Remove(msGetColKey(sClass, sType, sKey))

    End Function

    Public Sub New()
        gbClearCache()
    End Sub

    Private Function msGetColKey(ByVal sClass As String, ByVal sType As String, ByVal sKey As String) As String
        ' For example, ("Form", "Width", "Main") gives "Form_$_Width_$_Main".
        msGetColKey = sClass & "_$_" & sType & "_$_" & sKey
    End Function
End Class
