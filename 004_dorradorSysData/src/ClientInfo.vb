Imports dorrador.Sys.Tools

''' <summary>
''' Per-client session context. Each helper object is created on first read and then reused for
''' the life of this instance.
''' </summary>
Public Class ClientInfo
    Implements IDisposable

#Region " Private vars"
    Private msClientID As String 'client id when called from an asp page
    Private msClientInfo As String 'client info name=value pairs


    Private moDataConn As DataConnection 'instance of the data connection object
    Private moClientProp As ClientProperties 'instance of the client properties object 
    Private moSessionCache As SessionCache

    Private moSysOptions As SysOptions 'instance of the Sysoptions object

    Private moErrors As clsErrors 'instance of the error handling object, will store all the errors

    Private moGlobalMemoryCache As GlobalMemoryCache 'the memory cache holsds readonly data, all clients share the same cache data.

    Private msAppName, msAppPath, msDocPath, msWebPageRoot As String
    Private mbSSLRequest As Boolean
    Private mbTabletMode As Boolean
    Private mbTabletModeRead As Boolean
#End Region

    Public ReadOnly Property oDataConn() As DataConnection
        'lazy creation of the data connection object
        Get
            If moDataConn Is Nothing Then
                moDataConn = New DataConnection()
            End If
            oDataConn = moDataConn
        End Get
    End Property

    Public ReadOnly Property oClientProperties() As ClientProperties
        Get
            'lazy creation of this object
            If moClientProp Is Nothing Then
                moClientProp = New ClientProperties()
                ' Client info is pushed here on creation and again by the sClientInfo setter,
                ' so this object sees the latest value whether it was built before or after
                ' the set.
                moClientProp.SetClientInfo = msClientInfo
            End If
            oClientProperties = moClientProp
        End Get
    End Property
    Public ReadOnly Property oSessionCache() As SessionCache
        'lazy creation of this object
        Get
            If moSessionCache Is Nothing Then
                moSessionCache = New SessionCache()
            End If
            oSessionCache = moSessionCache
        End Get
    End Property

    Public ReadOnly Property oGlobalMemoryCache() As GlobalMemoryCache
        'lazy creation of this object
        Get
            If moGlobalMemoryCache Is Nothing Then
                ' The cache receives this instance.
                moGlobalMemoryCache = New GlobalMemoryCache(Me)
            End If
            oGlobalMemoryCache = moGlobalMemoryCache
        End Get
    End Property

    Public ReadOnly Property oSysOptions() As SysOptions
        'lazy creation of this object
        Get
            If moSysOptions Is Nothing Then
                moSysOptions = New SysOptions()
            End If
            oSysOptions = moSysOptions
        End Get
    End Property

    Public ReadOnly Property oErrors() As clsErrors
        'lazy creation of this object
        Get
            If moErrors Is Nothing Then
                moErrors = New clsErrors()
            End If
            oErrors = moErrors
        End Get
    End Property

    Public Property sClientID() As String
        'client id
        Get
            Return msClientID
        End Get
        Set(ByVal sValue As String)
            msClientID = sValue
        End Set
    End Property


    Public Property sClientInfo() As String
        'client info
        Get
            Return msClientInfo
        End Get
        Set(ByVal Value As String)
            msClientInfo = Value
            If Not (moClientProp Is Nothing) Then
                moClientProp.SetClientInfo = sClientInfo
            End If
        End Set
    End Property

    Property sAppName() As String
        'application name (used for pdf generation etc)
        Get
            Return msAppName
        End Get
        Set(ByVal Value As String)
            msAppName = Value
        End Set
    End Property


    Property sAppPath() As String
        'application path (used for pdf generation)
        Get
            Return msAppPath
        End Get
        Set(ByVal Value As String)
            msAppPath = Value
        End Set
    End Property

    ''' <summary>
    ''' The location where any documents will be saved to
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property sDocPath As String
        'location for documents
        Get
            Return msDocPath
        End Get
        Set(ByVal Value As String)
            msDocPath = Value
        End Set
    End Property

    Property sWebPageRoot() As String
        'web to point at when emailing links, taken from the web.config
        'there is no request object at this level
        Get
            Return msWebPageRoot
        End Get
        Set(ByVal Value As String)
            msWebPageRoot = Value
        End Set

    End Property


    Property bSSLRequest() As Boolean
        'use ssl to secure web pages
        'no access from here to the request object
        Get
            Return mbSSLRequest
        End Get
        Set(ByVal Value As Boolean)
            mbSSLRequest = Value
        End Set
    End Property

    ''' <summary>
    ''' Read once per instance from tsClientValues and then cached. With no stored value the
    ''' default is 0, which gives False.
    ''' </summary>
    Public Property bTabletMode() As Boolean
        Get
            If Not mbTabletModeRead Then
                'not worked out tablet mode for this user, so get it now
                mbTabletMode = DataTypeFunctions.gbCBool(ClientValues.glGetClientValue(Me, "ClientInfoTabletMode", 0))
                mbTabletModeRead = True
            End If
            Return mbTabletMode
        End Get
        Set(value As Boolean)
            Call ClientValues.gbSetClientValue(Me, "ClientInfoTabletMode", DataTypeFunctions.glCInt(value))
            ' Marks the value as read so the next Get does not query again.
            mbTabletMode = value : mbTabletModeRead = True
        End Set
    End Property

#Region "Logging Data to Events and Database"
    Public Sub LogSysEvent(ByVal sMessage As String)
        LogSysEvent(sMessage, Tools.wfEnumEventLogEntryTypes.Error)
    End Sub
    Public Sub LogSysEvent(ByVal sMessage As String, ByVal lEventType As Tools.wfEnumEventLogEntryTypes)
        Call LogSysEvent(sMessage, lEventType, PublicEnums.wfEnumLogEventCategories.wfLogEventUnknown)
    End Sub

    Public Sub LogSysEvent(ByVal sMessage As String, ByVal lEventType As Tools.wfEnumEventLogEntryTypes, ByVal lEventID As PublicEnums.wfEnumLogEventCategories)
        Call LogSysEvent(sMessage, lEventType, CInt(lEventID))
    End Sub


    ''' <summary>
    ''' The message is prefixed with database and user, for example "Sales,admin" followed by a
    ''' line break and the text. The same text then goes to the event log and to tsErrorLog.
    ''' </summary>
    Public Sub LogSysEvent(ByVal sMessage As String, ByVal lEventType As Tools.wfEnumEventLogEntryTypes, ByVal lEventID As Integer)
        'log the error to the windows event log
        Dim sLogEventModule As String = "dorrador"
        Dim sDatabase As String, sUser As String

        sDatabase = oClientProperties.sCurrentDatabase(False)
        sUser = oClientProperties.sCurrentUser

        sMessage = sDatabase & "," & sUser & StringFunctions.vbCrLf & sMessage

        Call BasicFunctions.LogSysEvent(sMessage, sLogEventModule, lEventType, lEventID)
        'write log to database
        Call mLogEventDB(sMessage, 0, Nothing)
    End Sub 'LogSysEvent
    Public Sub LogSysEvent(ByVal oException As Exception, ByVal sProlog As String)
        'log the exception to the windows event log
        LogSysEvent(oException, sProlog, Tools.wfEnumEventLogEntryTypes.Error, PublicEnums.wfEnumLogEventCategories.wfLogEventUnknown)
    End Sub
    ''' <summary>
    ''' The final text is the database line, then "User: name", then the prolog followed by " :"
    ''' and the exception text. User is prepended first so that the database ends up on top.
    ''' </summary>
    Public Sub LogSysEvent(ByVal oException As Exception, ByVal sProlog As String, ByVal lEventType As Tools.wfEnumEventLogEntryTypes, ByVal lEventID As PublicEnums.wfEnumLogEventCategories)
        'log the exception to the windows event log

        Dim sLogEventModule As String = "dorrador"

        If sProlog <> "" Then sProlog = sProlog & " :" & StringFunctions.vbCrLf
        If Not (oException Is Nothing) Then
            sProlog = sProlog & oException.ToString
        End If
        sProlog = "User: " & oClientProperties.sCurrentUser & StringFunctions.vbCrLf & sProlog
        sProlog = oClientProperties.sCurrentDatabase(False) & StringFunctions.vbCrLf & sProlog

        Call BasicFunctions.LogSysEvent(sProlog, sLogEventModule, lEventType, CInt(lEventID))

        'write log to database
        Call mLogEventDB(sProlog, 0, Nothing)
    End Sub
    Public Sub LogSysEvent(ByVal sKey As String, ByVal sHeader As String, ByVal oEx As Exception)
        'log the exception to the windows event log
        LogSysEvent(oEx, sKey & " " & sHeader)
    End Sub


    <ThreadStatic> Private Shared mbInLogEventDB As Boolean

    ''' <summary>
    ''' Never raises to the caller, because the outer Catch swallows every failure. lType 0
    ''' checks the setting 'ErrorLogDB'; lType 3 checks 'ErrorLogDB3'. A missing setting or 0
    ''' means nothing is written.
    ''' </summary>
    Friend Sub mLogEventDB(ByVal sMessage As String, ByVal lType As Integer, ByVal oQP As QueryParams)
        Dim lLogID As Integer
        Dim sSql As String
        ' A query of the log that fails is logged through here again: that one is not written.
        If mbInLogEventDB Then Exit Sub
        mbInLogEventDB = True
        Try
            Dim lEnabled As Integer
            If lType > 0 Then
                lEnabled = DataMethods.glGetDBValue(Me, "SettingValue", "tsSettings", "Setting='ErrorLogDB" & lType & "'", 0, PublicEnums.wfEnumDataSources.wfDataSourceGlobal)
            Else
                lEnabled = DataMethods.glGetDBValue(Me, "SettingValue", "tsSettings", "Setting='ErrorLogDB'", 0, PublicEnums.wfEnumDataSources.wfDataSourceGlobal)
            End If

            If lEnabled = 0 Then Exit Sub
            If Not (oQP Is Nothing) Then
                sMessage = sMessage & StringFunctions.vbCrLf
                ' Each query parameter is appended as a line such as "@ClientID: 42".
                For Each oParam As QueryParam In oQP.oParams
                    sMessage = sMessage & StringFunctions.vbCrLf & "@" & oParam.sName & ": " & DataTypeFunctions.gsCStr(oParam.oValue)
                Next
            End If

            'first create an entry in ErrorLog table
            lLogID = RecordID.glGetNextRecordID(Me, "tsErrorLog", PublicEnums.wfEnumDataSources.wfDataSourceGlobal)
            ' The row must exist before the two memo updates, which find it by LogID.
            sSql = " INSERT INTO tsErrorLog(LogID,LogDate,DatabaseName,UserName) " & "VALUES(" & lLogID & ", " & DataTools.gsDateTime2Sql(Date.Now) & ", " & DataTools.gsStr2Sql(oClientProperties.sCurrentDatabase(False)) & ", " & DataTools.gsStr2Sql(oClientProperties.sCurrentUser) & ")"
            Call DataMethods2.glDBExecuteNoTrans(Me, sSql, PublicEnums.wfEnumDataSources.wfDataSourceGlobal)
            Call DataMethods2.gbUpdateMemo(Me, "tsErrorLog", "MessageText", sMessage, "LogID=" & lLogID, PublicEnums.wfEnumDataSources.wfDataSourceGlobal)

            'add stack trace

            Try
                ' True requests file and line information. Frame 0 is this method itself.
                Dim oSt As New System.Diagnostics.StackTrace(True)
                Dim lCount As Integer
                sMessage = ""
                For lCount = 0 To oSt.FrameCount - 1
                    Dim oSf As System.Diagnostics.StackFrame = oSt.GetFrame(lCount)
                    sMessage = sMessage & oSf.GetFileName & " Line " & oSf.GetFileLineNumber & " " & oSf.GetMethod().Name & StringFunctions.vbCrLf
                Next
            Catch ex As Exception
                'get silly crashes here
            End Try

            Call DataMethods2.gbUpdateMemo(Me, "tsErrorLog", "CallStack", sMessage, "LogID=" & lLogID, PublicEnums.wfEnumDataSources.wfDataSourceGlobal)

            'store lastLogID in Cache
            Call oSessionCache.gbSetValue("ClientSession", "ErrorLog", "LastLogID", lLogID)

        Catch
        Finally
            mbInLogEventDB = False
        End Try
    End Sub

#End Region
    ''' <summary>
    ''' Only the data connection is disposed.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Not moDataConn Is Nothing Then
            moDataConn.Dispose()
        End If
    End Sub

End Class
