''' <summary>
''' Returns the named app's edition for the client's current database, using the licence library.
''' </summary>
Public Class Licence

    Public Function gsGetBaseEdition(ByVal oClientInfo As ClientInfo, ByVal sAppName As String) As String
        Return dorrador.Sys.License.License.gsGetAppEdition(sAppName, oClientInfo.oClientProperties.sCurrentDatabase(False))
    End Function

End Class
