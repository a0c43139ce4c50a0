' Parses a delimiter-separated client info string into connection strings and session settings,
' lazily. SetClientInfo stores the raw string and clears mbProperties. The next property read
' calls mSetProperties, which fills every field at once. Later reads return the cached values
' until SetClientInfo is called again.
Imports dorrador.Sys.Tools
Imports dorrador.Sys.License

Public Class ClientProperties

    ''' <summary>
    ''' Stays False until mSetProperties has parsed the current msClientInfo.
    ''' </summary>
    Private mbProperties As Boolean
    Private msClientInfo As String
    ''' <summary>
    ''' Indexed by the data source enum value; mSetProperties fills slots 1 to 4 and never assigns
    ''' slot 0.
    ''' </summary>
    Private msConn(4) As String
    Private mlDivisionNr As Integer
    Private msBookingDate As String
    Private mlFinancialPeriod As Integer
    Private msUser As String
    Private msLanguage As String
    Private msStatus As String
    Private msDataSourceType As String
    Private msDataSourceVersion As String
    Private msCommonPermissions As String
    Private msEditionFlags As String

    Public WriteOnly Property SetClientInfo() As String
        Set(ByVal Value As String)
            msClientInfo = Value
            mbProperties = False
        End Set
    End Property
    ''' <summary>
    ''' As the default property, it lets callers index an instance directly with a data source to
    ''' get the matching connection string.
    ''' </summary>
    Default Public ReadOnly Property sConnectionString(ByVal nDataSource As PublicEnums.wfEnumDataSources) As String
        Get
            If Not mbProperties Then mSetProperties()
            Return msConn(nDataSource)
        End Get
    End Property
    ReadOnly Property lDivisionNr() As Integer
        Get
            If Not mbProperties Then mSetProperties()
            Return mlDivisionNr
        End Get
    End Property
    ReadOnly Property sCurrentUser() As String
        Get
            If Not mbProperties Then mSetProperties()
            Return msUser
        End Get
    End Property
    Property sCurrentLanguage() As String
        Get
            If Not mbProperties Then mSetProperties()
            Return msLanguage
        End Get
        Set(ByVal Value As String)
            ' Parsing before the assignment keeps a later lazy parse from overwriting the new
            ' language; the value then holds until SetClientInfo.
            If Not mbProperties Then mSetProperties()
            msLanguage = Value
        End Set
    End Property
    ReadOnly Property lCurrentPeriod() As Integer
        Get
            If Not mbProperties Then mSetProperties()
            Return mlFinancialPeriod
        End Get
    End Property
    ReadOnly Property dtBookingDate() As DateTime
        Get
            If Not mbProperties Then mSetProperties()
            If msBookingDate = "" Then
                Return Date.MinValue
            Else
                ' The field is read as YYYYMMDD: the year from the first four characters, the
                ' month from characters five and six, and the day from the last two.
                Return DataTypeFunctions.DateSerial(CInt(StringFunctions.Left(Me.msBookingDate, 4)), CInt(StringFunctions.Mid(Me.msBookingDate, 5, 2)), CInt(StringFunctions.Right(Me.msBookingDate, 2)))
            End If
        End Get
    End Property
    ReadOnly Property lCommonPermissions() As Integer
        Get
            If Not mbProperties Then mSetProperties()
            ' Missing or non-numeric permissions, as in client info strings without this field,
            ' give -1.
            If Not DataTypeFunctions.IsNumeric(msCommonPermissions) Then
                Return -1
            Else
                Return msCommonPermissions
            End If
        End Get
    End Property
    ReadOnly Property sEditionFlags() As String
        Get
            If Not mbProperties Then mSetProperties()
            Return msEditionFlags
        End Get
    End Property
    ''' <summary>
    ''' Example: "Data Source=s;Initial Catalog=Sales;User ID=u" becomes "Sales;User ID=u" after
    ''' skipping the 16-character key, then "Sales" at the first semicolon. Without that key, the
    ''' text before the first semicolon is returned.
    ''' </summary>
    ReadOnly Property sCurrentDatabase(Optional ByVal bEncrypt As Boolean = False) As String
        Get
            If Not mbProperties Then mSetProperties()
            Dim s As String, lPos As Integer
            s = msConn(2)
            lPos = StringFunctions.InStr(1, s, "Initial Catalog=", True)
            If lPos > 0 Then s = StringFunctions.Mid(s, lPos + 16)
            lPos = StringFunctions.InStr(1, s, ";", True)
            If lPos > 1 Then s = StringFunctions.Left(s, lPos - 1)
            If bEncrypt Then s = StringFunctions.gsEncryptString(s)
            Return s
        End Get
    End Property
    ReadOnly Property lDatabaseType() As Integer
        Get
            If Not mbProperties Then mSetProperties()
            Return DataTypeFunctions.glCInt(Me.msDataSourceType)
        End Get
    End Property
    ReadOnly Property lDatabaseVersion() As Integer
        Get
            If Not mbProperties Then mSetProperties()
            Return DataTypeFunctions.glCInt(Me.msDataSourceVersion)
        End Get
    End Property
    ReadOnly Property bDemoDB() As Boolean
        Get
            ' LCase makes the prefix test ignore case, so any database name starting with "wfdata"
            ' in any casing matches.
            Return ("wfdata" = StringFunctions.LCase(StringFunctions.Left(Me.sCurrentDatabase, 6)))
        End Get
    End Property
    Private Sub mSetProperties()

        Dim v As String()
        ' Appending 12 delimiters guarantees at least 13 elements, so v(0) to v(12) exist for
        ' short or empty input; an empty string gives 13 empty fields.
        v = StringFunctions.Split(msClientInfo & New String(CChar(License.License.wfClientInfoDelimiter), 12), License.License.wfClientInfoDelimiter)
        ' The first 18 characters of each connection field are dropped to leave the connection
        ' string.
        msConn(1) = StringFunctions.Mid(v(0), 19)
        msConn(2) = StringFunctions.Mid(v(1), 19)
        msConn(3) = StringFunctions.Mid(v(2), 19)
        ' Example: "Initial Catalog=wfUser_Sales" becomes "Initial Catalog=wfUserDocuments_Sales".
        ' When no wfUser_ was replaced and the string contains wfData, that name gets the
        ' wfUserDocuments_ prefix instead.
        msConn(4) = StringFunctions.ReplaceFirst(msConn(2), "wfUser_", "wfUserDocuments_", False)
        If StringFunctions.InStr(1, msConn(4), "wfUserDocuments_", True) = 0 And
            StringFunctions.InStr(1, msConn(4), "wfData", True) > 0 Then
            msConn(4) = StringFunctions.Replace(msConn(4), "wfData", "wfUserDocuments_wfData", False)
        End If
        mlDivisionNr = DataTypeFunctions.glCInt(v(3))
        msBookingDate = v(4)
        mlFinancialPeriod = DataTypeFunctions.glCInt(v(5))
        msUser = v(6)
        msLanguage = v(7)
        msStatus = v(8)
        msDataSourceType = v(9)
        msDataSourceVersion = v(10)
        msCommonPermissions = v(11) 'Beginning WF2019R1
        msEditionFlags = v(12) 'Beginning WF2019Pr4
        mbProperties = True


    End Sub

End Class
