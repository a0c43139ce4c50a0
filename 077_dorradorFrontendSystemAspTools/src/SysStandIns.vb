Imports dorrador.Sys.Data
Imports System.Security.Cryptography.X509Certificates

Namespace Global.dorrador.Sys.Main

    ''' <summary>
    ''' Built-in combo lists, named by a data combo whose SourceQuery is "$" and the list name:
    ''' Users, UserGroups, Divisions and Periods, as Value and Description (the users and groups
    ''' also with the edition "*" of every entry, as the SQL lists get it, and InActive for a data
    ''' combo's InActiveField). An unknown name gives an empty list and is logged.
    ''' </summary>
    Public Class DataCombo
        Public Shared Function grsDataComboList(ByVal oClientInfo As ClientInfo, ByVal sListName As String) As Recordset
            Select Case LCase(sListName)
                Case "users"
                    Return DataMethods.grsGetDBRecordset(oClientInfo, "UserInitials AS Value,UserName AS Description,'*' AS wfSysEdition,InActive", "tsUsers", "", "", "UserName", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceGlobal)
                Case "usergroups"
                    Return DataMethods.grsGetDBRecordset(oClientInfo, "UserGroupInitials AS Value,UserGroupDesc AS Description,'*' AS wfSysEdition,InActive", "tsUserGroups", "", "", "UserGroupDesc", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
                Case "divisions"
                    Return DataMethods.grsGetDBRecordset(oClientInfo, "DivisionID AS Value,MenuText AS Description", "tdDivisions", "", "", "DivisionID", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
                Case "periods"
                    Return DataMethods.grsGetDBRecordset(oClientInfo, "Period AS Value,PeriodDesc AS Description", "tdPeriods", "", "", "Period", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
            End Select
            oClientInfo.LogSysEvent("Unknown built-in combo list: " & sListName)
            Dim rs As New Recordset
            rs.AddField(New Field(rs, 0, "Value", 255, wfEnumDataTypes.wfDataTypeString))
            rs.AddField(New Field(rs, 1, "Description", 255, wfEnumDataTypes.wfDataTypeString))
            Return rs
        End Function
    End Class

End Namespace

Namespace Global.dorrador.Sys.Email

    ''' <summary>
    ''' Certificates for signed and encrypted mail.
    ''' </summary>
    Public Class MailCertificates
        ''' <summary>
        ''' Stores an X.509 certificate file in the binary store under its mail (by which a mail is
        ''' encrypted to it), else its subject, and returns the new ID. A PKCS#12 file that needs its
        ''' password (given when a mail is signed with it) is stored as it is, without a name; a file
        ''' that is no certificate throws.
        ''' </summary>
        Public Shared Function glAddCert(ByVal oClientInfo As ClientInfo, ByVal abyCert() As Byte) As Integer
            Dim sName As String = ""
            Try
                Dim oCert As New X509Certificate2(abyCert)
                sName = oCert.GetNameInfo(X509NameType.EmailName, False)
                If sName = "" Then sName = Microsoft.VisualBasic.Left(oCert.Subject, 50) ' as far as the store's name takes it
            Catch ex As System.Security.Cryptography.CryptographicException When X509Certificate2.GetCertContentType(abyCert) = X509ContentType.Pkcs12
            End Try
            Return dorrador.Sys.Document.DocStorage.glStoreBinary(oClientInfo, abyCert, sName)
        End Function
    End Class

End Namespace
