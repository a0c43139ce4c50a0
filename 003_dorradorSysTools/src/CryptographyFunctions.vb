' Hashes text with MD5 and compares hashes as lowercase hex strings. The input is turned into
' bytes with the system default encoding, so the same text can hash differently on machines with
' different code pages.
Imports System.Security.Cryptography

Public Class CryptographyFunctions

    Public Shared Function gsGetMd5Hash(ByVal sInput As String) As String


        Dim oMd5Hasher As MD5 = System.Security.Cryptography.MD5.Create()

        Dim Data() As Byte = oMd5Hasher.ComputeHash(System.Text.Encoding.Default.GetBytes(sInput))
        Dim sHash As System.Text.StringBuilder = New System.Text.StringBuilder()
        Dim i As Integer

        For i = 0 To Data.Length - 1
            ' Two lowercase hex digits per byte give a 32-character result for MD5's 16 bytes.
            sHash.Append(Data(i).ToString("x2"))
        Next

        Return sHash.ToString()

    End Function


    Public Shared Function gbVerifyMd5Hash(ByVal sInput As String, ByVal sHash As String) As Boolean
        Dim sNewHash As String

        sNewHash = gsGetMd5Hash(sInput)
        ' Ignores case, so an uppercase stored hash still matches.
        Dim oComparer As StringComparer = StringComparer.OrdinalIgnoreCase

        If oComparer.Compare(sNewHash, sHash) = 0 Then
            Return True
        Else
            Return False
        End If

    End Function

End Class
