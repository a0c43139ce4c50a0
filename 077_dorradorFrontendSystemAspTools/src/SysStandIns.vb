Imports dorrador.Sys.Data

Namespace Global.dorrador.Sys.Main

    ''' <summary>
    ''' Built-in combo lists, named by a data combo whose SourceQuery is "$" and the list name.
    ''' No built-in list is known to this build: every name gives an empty list (Value,
    ''' Description).
    ''' </summary>
    Public Class DataCombo
        Public Shared Function grsDataComboList(ByVal oClientInfo As ClientInfo, ByVal sListName As String) As Recordset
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
        ''' Stores an X.509 certificate file in the binary store under its subject and returns
        ''' the new ID; a file that is no certificate throws.
        ''' </summary>
        Public Shared Function glAddCert(ByVal oClientInfo As ClientInfo, ByVal abyCert() As Byte) As Integer
            Dim oCert As New System.Security.Cryptography.X509Certificates.X509Certificate2(abyCert)
            Return dorrador.Sys.Document.DocStorage.glStoreBinary(oClientInfo, abyCert, oCert.Subject)
        End Function
    End Class

End Namespace
