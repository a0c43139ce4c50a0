' Keeps document binaries in a per-database SQL Server documents database, in table
' tdDocumentBinary, and creates that database, its user and the table on first use. It also adds
' newer columns to older tables. Store, read and recordset calls run mbCheckDocumentsDB first, so
' the schema is checked on each of those calls. Rows are addressed by a private id: a tdDocuments
' DocumentID is first mapped to its PrivateDocID, and glGetDocumentDataSource then picks the data
' source for that id. Store and read raise SysEvents whose handlers can cancel, replace or
' post-process results through a shared DynamicObject.
Option Explicit On

Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.DataConnection
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools

Public Class DocStorage
  ''' <summary>
  ''' Checks if the documents database is available and creates it if necessary.
  ''' </summary>
  ''' <param name="oClientInfo">The client info.</param>
  ''' <returns><c>true</c> if successful; otherwise <c>false</c>.</returns>
  Public Shared Function gbCheckAndCreateDocumentsDB(oClientInfo As ClientInfo) As Boolean
    ' Returns True or throws, since mbCheckDocumentsDB has no path that returns False and its
    ' handler logs and rethrows.
    Return mbCheckDocumentsDB(oClientInfo)
  End Function

  ''' <summary>
  ''' When the database is missing, it is created in one of two ways. With no DB user configured, it
  ''' goes through the normal data connection. Otherwise a direct connection with the system
  ''' credentials creates it, then creates a database user for the configured login with reader,
  ''' writer, DDL admin and backup operator roles plus EXECUTE. The column upgrade checks further
  ''' down run on every call, even for an existing database.
  ''' </summary>
  Private Shared Function mbCheckDocumentsDB(oClientInfo As ClientInfo) As Boolean

    Try

      Dim sQry As String
      Dim cf As Field
      'If the database doesn't exist create it
      If Not mbCheckDatabase(oClientInfo) Then
        'Create Database
        Dim sDBUser As String = ""

        Dim sDBAccessKey = DataMethods.gsGetDBValue(oClientInfo, "DBAccessKey", "tsDatabases",
                                                    "DatabaseName=" & oClientInfo.oClientProperties.sCurrentDatabase.gs2Sql,
                                                    nDataSource:=wfEnumDataSources.wfDataSourceData)

        ' A missing key, or one that decrypts to an empty string, leaves sDBUser empty and so
        ' leads to the plain CREATE DATABASE branch below.
        If sDBAccessKey.bIsNotNullOrEmpty() Then
          sDBAccessKey = XML.XmlFunctions.gsXMLDecrypt(sDBAccessKey, "<DB_ACCESS_KEY>")
          If sDBAccessKey = "" Then
            ' Error!?
          Else
            ' DB User and PWD divided by $;$
            Dim lstrParams() As String = StringFunctions.Split(sDBAccessKey, "$;$")
            ' Only the user part is kept; it becomes the login and user name for CREATE USER
            ' below.
            sDBUser = lstrParams(0)
          End If
        End If

        'Create Empty database
        If sDBUser = "" Then
          ' In this branch the database is created on the ordinary data connection, so that login
          ' needs CREATE DATABASE rights; no user or roles are set up here.
          sQry = "CREATE DATABASE " & msQuoteName(msGetDataBaseName(oClientInfo))
          DataMethods2.glDBExecuteNoTrans(oClientInfo, sQry, wfEnumDataSources.wfDataSourceData)
        Else

          ' The DDL runs under the system login from SysOptions, because the configured user is
          ' only mapped into the new database further down.
          Dim sDBUser2 As String = StringFunctions.gsDecryptString(SysOptions.sOption("SysUser", oClientInfo.sAppName))
          Dim sPassword As String = StringFunctions.gsDecryptString(SysOptions.sOption("SysPWD", oClientInfo.sAppName))

          Dim sServer = DataMethods.gsGetDBValue(oClientInfo, "ServerName", "tsDatabases",
                                                 "DatabaseName=" & oClientInfo.oClientProperties.sCurrentDatabase.gs2Sql,
                                                 nDataSource:=wfEnumDataSources.wfDataSourceData)
          Dim sDBName = DataMethods.gsGetDBValue(oClientInfo, "DBName", "tsDatabases",
                                                 "DatabaseName=" & oClientInfo.oClientProperties.sCurrentDatabase.gs2Sql,
                                                 nDataSource:=wfEnumDataSources.wfDataSourceData)

          ' The first connection uses the existing catalog DBName from tsDatabases, because the
          ' documents database does not exist yet and cannot be the initial catalog.
          Dim sConnString As String = "Data Source=" & sServer & ";Initial Catalog=" & sDBName _
                                      & ";User ID=" & sDBUser2 & ";Password=" & sPassword

          Dim cn As IDbConnection =
            DBConnection.GetConnection(sConnString, mlMaxPoolSize)

          cn.Open()
          ' Each connection is closed in a Finally, so a failing statement does not leave it open;
          ' the exception still reaches the outer handler.
          Try

          'We have to create the documents DB
          sQry = "CREATE DATABASE " & msQuoteName(msGetDataBaseName(oClientInfo))
          mExec(cn, sQry)
          Finally
            cn.Close()
          End Try

          ' A second connection is needed with the new database as initial catalog, because CREATE
          ' USER and ALTER ROLE act on the current database.
          sConnString = "Data Source=" & sServer & ";Initial Catalog=" & msGetDataBaseName(oClientInfo) _
                              & ";User ID=" & sDBUser2 & ";Password=" & sPassword

          cn = DBConnection.GetConnection(sConnString, mlMaxPoolSize)

          cn.Open()
          Try

          ' Names pass through msQuoteName, so a login name containing ] still forms one bracketed
          ' identifier.
          sQry = "CREATE USER " & msQuoteName(sDBUser) & " FOR LOGIN " & msQuoteName(sDBUser)
          mExec(cn, sQry)
          sQry = "ALTER ROLE db_datareader ADD MEMBER " & msQuoteName(sDBUser)
          mExec(cn, sQry)
          sQry = "ALTER ROLE db_datawriter ADD MEMBER " & msQuoteName(sDBUser)
          mExec(cn, sQry)
          sQry = "ALTER ROLE db_ddladmin ADD MEMBER " & msQuoteName(sDBUser)
          mExec(cn, sQry)
          sQry = "ALTER ROLE db_backupoperator ADD MEMBER " & msQuoteName(sDBUser)
          mExec(cn, sQry)
          sQry = "GRANT EXECUTE TO " & msQuoteName(sDBUser)
          mExec(cn, sQry)
          Finally
            cn.Close()
          End Try
        End If

        ' New tables get both the ntext DocumentData and the image DocumentData2 columns;
        ' TableVersion decides on read which one holds the content (see galGetBinaryData).
        sQry = "CREATE TABLE tdDocumentBinary " &
              "( [DocumentID] [int] IDENTITY (1, 1) NOT NULL , " &
              " [DocumentData] [ntext] NULL , " &
              " [DocumentPath] [nvarchar] (50) NULL ," &
              "[SizeKb] [nvarchar] (50) NULL , " &
              "[Creation] [nvarchar] (50) NULL , " &
              " [LastAccess] [nvarchar] (50) NULL , " &
              "[AccessCounter] [int] NULL , " &
              "[Name] [nvarchar] (50) NULL, " &
              " [TableVersion] [int] NOT NULL , " &
              " [DocumentData2] [image] NULL  " &
              ") ON [PRIMARY] TEXTIMAGE_ON [PRIMARY] "

        DataMethods2.glDBExecuteNoTrans(oClientInfo, sQry, wfEnumDataSources.wfDataSourceDocuments)

        ' WITH NOCHECK skips validating existing rows; the table was just created and is empty.
        sQry = "ALTER TABLE tdDocumentBinary WITH NOCHECK ADD " &
              "CONSTRAINT [PK_tdDocumentBinary] PRIMARY KEY  CLUSTERED " &
              "(    [DocumentID] )  ON [PRIMARY] "
        DataMethods2.glDBExecuteNoTrans(oClientInfo, sQry, wfEnumDataSources.wfDataSourceDocuments)


      End If


      ' The filter 1=2 returns no rows, so this only loads the column list used to test which
      ' columns exist.
      Dim rs As Data.Recordset = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdDocumentBinary",
                     "1=2", nDataSource:=wfEnumDataSources.wfDataSourceDocuments)

      ' A missing column makes the field lookup throw and the Catch adds it. Older tables get
      ' TableVersion with default 1, which marks their existing rows as ntext content, together
      ' with DocumentData2.
      Try
        cf = rs.Fields("TableVersion")
      Catch
        'Doesn't exist. So add it
        'Short Term workaround     
        sQry = "ALTER TABLE tdDocumentBinary  " &
              "ADD [TableVersion] [int] NOT NULL DEFAULT(1), " &
              " [DocumentData2] [image] NULL "

        DataMethods2.glDBExecuteNoTrans(oClientInfo, sQry, wfEnumDataSources.wfDataSourceDocuments)
      End Try

      ' DocumentSize is the marker for the size, date and usage columns that are added together,
      ' so a table that already has it is left unchanged.
      Try
        cf = rs.Fields("DocumentSize")
      Catch
        'Doesn't exist. So add it

        sQry = "ALTER TABLE tdDocumentBinary " &
                        " ADD DocumentSize money NULL, " &
                        " CreationDate datetime NULL, " &
                        " LastAccessDate datetime NULL,  " &
                        " UsageType int NULL"

        DataMethods2.glDBExecuteNoTrans(oClientInfo, sQry, wfEnumDataSources.wfDataSourceDocuments)
      End Try
      Return True
    Catch ex As Exception
      oClientInfo.LogSysEvent("Error in moAdoConnection: " & ex.Message)
      Throw ex
    End Try

  End Function

  ''' <summary>
  ''' Brackets an identifier and doubles any closing bracket, e.g. "a]b" becomes "[a]]b]".
  ''' </summary>
  Private Shared Function msQuoteName(sName As String) As String
    Return "[" & sName.Replace("]", "]]") & "]"
  End Function

  ''' <summary>
  ''' Runs one DDL statement on an already open connection; the scalar result is ignored and the
  ''' command is disposed even when execution fails.
  ''' </summary>
  Private Shared Sub mExec(cnn As IDbConnection, sQry As String)
    Dim cmd As IDbCommand
    cmd = Sys.DataConnection.DBConnection.GetCommand(sQry, cnn)
    Try
      cmd.ExecuteScalar()
    Finally
      cmd.Dispose()
    End Try

  End Sub


  ''' <summary>
  ''' Get max pool size from registry
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Private Shared Function mlMaxPoolSize() As Integer
    Dim lGetMaxpoolsize As Integer
    RegistryFunctions.gbGetRegistryValueLong("Options", "MaxPoolSize", lGetMaxpoolsize, True, "")
    ' A nonzero Integer converts to True, so a stored 100 returns 100, while a missing or zero
    ' value falls back to 500.
    If lGetMaxpoolsize Then
      Return lGetMaxpoolsize
    Else
      Return 500
    End If
  End Function

  ''' <summary>
  ''' Removes the "wfUser_" prefix from the current database name, e.g. "wfUser_Demo" gives
  ''' "wfUserDocuments_Demo"; a name without the prefix is appended whole.
  ''' </summary>
  Private Shared Function msGetDataBaseName(oClientInfo As ClientInfo) As String
    Return "wfUserDocuments_" & StringFunctions.ReplaceFirst(oClientInfo.oClientProperties.sCurrentDatabase, "wfUser_", "")
  End Function

  ''' <summary>
  ''' Returns True when master..sysdatabases has a row with the derived name; the query runs through
  ''' grsGetDBRecordsetDirect without a data source argument. Errors are logged and rethrown.
  ''' </summary>
  Private Shared Function mbCheckDatabase(oClientInfo As ClientInfo) As Boolean

    Dim sQry As String
    Dim sName As String
    Dim rs As New Recordset

    Try

      sName = msGetDataBaseName(oClientInfo)

      sQry = "SELECT * FROM master..sysdatabases WHERE name=" & sName.gs2Sql()
      rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sQry)

      mbCheckDatabase = Not rs.EOF

      rs = Nothing

    Catch ex As Exception
      oClientInfo.LogSysEvent("mbCheckDatabase: " & ex.Message)
      Throw ex
    End Try


  End Function


  ''' <summary>
  ''' Gets the document recorset.
  ''' </summary>
  ''' <param name="oClientInfo">The client info.</param>
  ''' <param name="sWhereClause">The where clause.</param>
  ''' <returns>Recordset.</returns>
  Public Shared Function grsGetDocRecordset(oClientInfo As ClientInfo, Optional sWhereClause As String = "") _
    As Recordset

    ' The short form always reads from the documents data source and ignores any redirection by
    ' glGetDocumentDataSource.
    Return grsGetDocRecordset(oClientInfo, sWhereClause, wfEnumDataSources.wfDataSourceDocuments)
  End Function

  ''' <summary>
  ''' Gets the document recorset.
  ''' </summary>
  ''' <param name="oClientInfo">The client info.</param>
  ''' <param name="sWhereClause">The where clause.</param>
  ''' <param name="lDataSource">The l data source.</param>
  ''' <returns>Recordset.</returns>
  Public Shared Function grsGetDocRecordset(oClientInfo As ClientInfo,
                                     sWhereClause As String, lDataSource As wfEnumDataSources) _
    As Recordset


    Dim sQry As String
    Dim rs As New Recordset
    Try

      If Not mbCheckDocumentsDB(oClientInfo) Then Return Nothing

      ' An empty where clause selects all rows; a non-empty one is appended verbatim, so callers
      ' must pass valid SQL.
      sQry = "Select * FROM tdDocumentBinary " &
        BasicFunctions.IIf(sWhereClause <> "", " WHERE " & sWhereClause, "")


      rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sQry, lDataSource)

      Return rs


    Catch ex As Exception
      oClientInfo.LogSysEvent("Error in grsGetDocRecordset: " & ex.Message)
      Throw ex
    End Try


  End Function

  ''' <summary>
  ''' Stores the binary and return Documentid
  ''' </summary>
  ''' <param name="oClientInfo">The client info.</param>
  ''' <param name="abyBin">The aby bin.</param>
  ''' <param name="sName">The name of the file without an extension.</param>
  ''' <returns>Int32.</returns>
  Public Shared Function glStoreBinary(oClientInfo As ClientInfo, abyBin() As Byte, Optional sName As String = "") As Int32

    Dim sQry As String
    Dim lDocumentID As Int32 = 0
    Dim lSource As Data.PublicEnums.wfEnumDataSources
    ' Tells the Catch whether a rollback is due; it is cleared right after commit, so a later
    ' failure does not roll back a finished transaction.
    Dim bInTrans As Boolean = False

    Try


      Dim oPubParams As New DynamicObject
      oPubParams.Prop("Bin") = abyBin
      oPubParams.Prop("Name") = sName

      ' Handlers receive the bytes and name; setting Cancel returns their Result (default 0)
      ' without storing anything.
      SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SysDocumentsDocStorage", "StoreBinary", "", oPubParams)

      If oPubParams.bProp("Cancel", False) Then
        Return oPubParams.lProp("Result", 0)
      End If

      If Not mbCheckDocumentsDB(oClientInfo) Then Return 0

      ' -1 is passed because the new row has no id yet; GetDocumentDataSource handlers can still
      ' redirect the source.
      lSource = glGetDocumentDataSource(oClientInfo, -1)

      ' Only metadata is inserted here; the bytes follow after commit via gbUpdateBinary.
      ' TableVersion 2 marks DocumentData2 content. SizeKB and DocumentSize are bytes/1024, e.g.
      ' 1536 bytes give 1.5. Creation joins the short date and short time with "/".
      sQry = "INSERT INTO tdDocumentBinary(SizeKB,Name,Creation,TableVersion, CreationDate, DocumentSize) " &
             "VALUES ( " & DataTypeFunctions.Str(abyBin.Length / 1024) & ", " &
                    DataTools.gsStr2Sql(sName) & ", " &
                    String.Concat(Date.Today.ToShortDateString(), "/", Date.Now.ToShortTimeString()).gs2Sql() & ",2," &
                    Date.Now.gs2Sql(True) & "," &
                    DataTypeFunctions.Str(abyBin.Length / 1024) & ")"

      ' The insert and the id lookup share a transaction on lSource, so a failed lookup rolls the
      ' row back.
      oClientInfo.oDataConn.gbBeginTrans(oClientInfo, lSource)
      bInTrans = True

      If DataMethods2.glDBExecute(oClientInfo, sQry, lSource) = 1 Then
        Try
          ' SCOPE_IDENTITY() is tried first; if it throws or yields 0, @@IDENTITY is read instead.
          lDocumentID = DataMethods.glGetDBValue(oClientInfo, "SCOPE_IDENTITY()", "", "", 0, lSource) 'SQL >= 2005
        Catch ex As Exception
          'Sql Server 2000
        End Try
        If lDocumentID = 0 Then
          lDocumentID = DataMethods.glGetDBValue(oClientInfo, "@@IDENTITY", "", "", 0, lSource)
        End If

        ' Only a positive id commits; the bytes are then written outside the transaction into
        ' DocumentData2 of that row.
        If lDocumentID > 0 Then
          oClientInfo.oDataConn.gbCommitTrans(oClientInfo, lSource)
          bInTrans = False
          DataMethods2.gbUpdateBinary(oClientInfo, "tdDocumentBinary", "DocumentData2", abyBin, "DocumentID =" & lDocumentID, lSource)
          Return lDocumentID
        End If
      End If

      ' Reached when the insert did not affect exactly one row or no id was found; the function
      ' then ends without a Return and yields 0.
      oClientInfo.oDataConn.gbRollbackTrans(oClientInfo, lSource)

    Catch ex As Exception
      oClientInfo.LogSysEvent("Error in gbStoreBinary: " & ex.Message)
      If bInTrans Then oClientInfo.oDataConn.gbRollbackTrans(oClientInfo, lSource)
      Throw ex
    End Try

  End Function

  ''' <summary>
  ''' Gets the binary data.
  ''' </summary>
  ''' <param name="oClientInfo">The info.</param>
  ''' <param name="lDocumentID">The document identifier.</param>
  ''' <returns>Byte().</returns>
  Public Shared Function galGetBinaryData(oClientInfo As ClientInfo, lDocumentID As Int32, Optional bIsPrivID As Boolean = False) As Byte()

    Dim rs As Recordset
    Dim sQry As String
    Dim abyData As Byte()
    Dim lPrivateID As Int32

    Dim oPubParams As New DynamicObject
    oPubParams.Prop("DocumentID") = lDocumentID
    oPubParams.Prop("IsPrivID") = bIsPrivID

    ' Handlers may set Exit with a Result to replace the whole read; a Result that is not a Byte()
    ' becomes Nothing through TryCast.
    SysEvents.gbRaiseBeforeEventObject(oClientInfo, "DocStorage", "GetBinaryData", "", oPubParams)

    If oPubParams.bProp("Exit", False) Then
      Return TryCast(oPubParams.oProp("Result", Nothing), Byte())
    End If

    Try

      If Not mbCheckDocumentsDB(oClientInfo) Then Return Nothing

      ' By default lDocumentID is a tdDocuments id mapped to its PrivateDocID (0 when not found);
      ' with bIsPrivID it already is the tdDocumentBinary DocumentID.
      If bIsPrivID = False Then
        lPrivateID = DataMethods.glGetDBValue(oClientInfo, "PrivateDocID", "tdDocuments", "DocumentID=" _
                                              & lDocumentID, 0, wfEnumDataSources.wfDataSourceData)
      Else
        lPrivateID = lDocumentID
      End If

      '' Check DataSource now
      Dim lDataSource As Data.PublicEnums.wfEnumDataSources
      lDataSource = glGetDocumentDataSource(oClientInfo, lPrivateID)

      ' Reads from the source chosen for this private id, not the fixed documents source used by
      ' the short overload.
      rs = grsGetDocRecordset(oClientInfo, "DocumentID=" & lPrivateID, lDataSource)
      If rs.EOF Then
        ' A missing row raises GetBinaryDataNotFound, so handlers can supply the bytes through
        ' Exit and Result; otherwise Nothing is returned.
        SysEvents.gbRaiseAfterEventObject(oClientInfo, "DocStorage", "GetBinaryDataNotFound", "", oPubParams)

        If oPubParams.bProp("Exit", False) Then
          Return TryCast(oPubParams.oProp("Result", Nothing), Byte())
        End If

        Return Nothing
      End If


      ' Version 2 rows written by glStoreBinary keep raw bytes in DocumentData2. Version 1 rows
      ' hold text in DocumentData, returned as UTF-16 little-endian bytes without a byte order
      ' mark, e.g. "AB" gives 4 bytes.
      If rs.Fields("TableVersion").lValue > 1 Then
        abyData = rs.Fields("DocumentData2").abyValue
      Else
        abyData = (New System.Text.UnicodeEncoding).GetBytes(rs.Fields("DocumentData").sValue)
      End If

      ' Each successful read updates the access statistics. A null AccessCounter starts at 1;
      ' otherwise the column is incremented in SQL rather than from the value read into rs.
      sQry = "LastAccess = " & String.Concat(Date.Today.ToShortDateString(), "/",
                                             Date.Now.ToShortTimeString()).gs2Sql() &
        ", AccessCounter= " & BasicFunctions.IIf(DataTypeFunctions.IsDBNull(rs.Fields("AccessCounter").Value), "1", "AccessCounter + 1") &
        ", LastAccessDate = " & Date.Now.gs2Sql(True)
      DataMethods2.glDBUpdate(oClientInfo, "tdDocumentBinary", sQry, "DocumentID=" & lPrivateID, lDataSource)


      ' Stored in oPubParams so after-event handlers can inspect the bytes and, with Exit, replace
      ' them.
      oPubParams.Prop("Result") = abyData

      SysEvents.gbRaiseAfterEventObject(oClientInfo, "DocStorage", "GetBinaryData", "", oPubParams)

      If oPubParams.bProp("Exit", False) Then
        Return TryCast(oPubParams.oProp("Result", Nothing), Byte())
      End If

      Return abyData

    Catch ex As Exception
      oClientInfo.LogSysEvent("Error in wfSysDocument.DocStorage.galGetBinaryData: " & ex.Message)
      Throw ex
    End Try
  End Function

  ''' <summary>
  ''' Deletes the binary data.
  ''' </summary>
  ''' <param name="oClientInfo">The client info.</param>
  ''' <param name="lDocumentID">The document identifier.</param>
  ''' <returns><c>true</c> if successful;<c>false</c> otherwise </returns>
  Public Shared Function gbDeleteBinaryData(oClientInfo As ClientInfo, lDocumentID As Int32, Optional bIsPrivID As Boolean = False) As Boolean

    Dim lPrivID As Int32

    Try

      ' Uses the same id mapping as galGetBinaryData, but skips the schema check and returns True
      ' whether or not a row existed, since glDBDelete's result is ignored.
      If bIsPrivID = False Then
        lPrivID = DataMethods.glGetDBValue(oClientInfo, "PrivateDocID", "tdDocuments", "DocumentID=" _
                                              & lDocumentID, 0, wfEnumDataSources.wfDataSourceData)
      Else
        lPrivID = lDocumentID
      End If


      '' Check DataSource now
      Dim lDataSource As Data.PublicEnums.wfEnumDataSources
      lDataSource = glGetDocumentDataSource(oClientInfo, lPrivID)

      DataMethods2.glDBDelete(oClientInfo, "tdDocumentBinary", "DocumentID=" & lPrivID, lDataSource)

      Return True

    Catch ex As Exception
      oClientInfo.LogSysEvent("Error in gbDeleteBinaryData: " & ex.Message)
      Throw ex
    End Try
  End Function


  ''' <summary>
  ''' Defaults to the documents data source. GetDocumentDataSource before-event handlers may change
  ''' DataSource for a private id (-1 for a row not yet inserted), and whatever they leave is
  ''' returned.
  ''' </summary>
  Public Shared Function glGetDocumentDataSource(oClientInfo As ClientInfo, lPrivateDocID As Integer) As Data.PublicEnums.wfEnumDataSources

    Dim oPubParams As New DynamicObject
    oPubParams.Prop("PrivateDocID") = lPrivateDocID
    oPubParams.Prop("DataSource") = Data.PublicEnums.wfEnumDataSources.wfDataSourceDocuments


    SysEvents.gbRaiseBeforeEventObject(oClientInfo, "DocStorage", "GetDocumentDataSource", "", oPubParams)

    Return oPubParams.lProp("DataSource")



  End Function

End Class
