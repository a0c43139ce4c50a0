Imports dorrador.Sys.Xml

''' <summary>
''' sClientInfo and sErrMsg are both passed ByRef, so an implementation can hand back a changed
''' check code and an error message. The Boolean result only reports success, so the reason for
''' a failure comes through sErrMsg.
''' </summary>
Public Interface IExternalLicenseCheck
    ''' <summary>
    ''' Extern
    ''' </summary>
    ''' <param name="oLic">die geladene Lizenz</param>
    ''' <param name="sClientInfo">Prüfcode für Lizenzierung</param>
    ''' <param name="cnn">Verbindung zur Datenbank</param>
    ''' <param name="sErrMsg">Fehlermeldung</param>
    ''' <param name="sUserEdition">UserEdition</param>
    ''' <param name="bCheckGlobal">Global prüfen, ob noch Lizenzen für gemanagete Anwendung verfügbar wären</param>
    ''' <param name="sAppName">Anwendungsnamen</param>
    ''' <returns>Erfolg</returns>
    ''' <remarks>Wenn bCheckGlobal=true ist, so wird global geprüft, d.h. ob noch 
    ''' Lizenzen für die gemanagete Anwendung frei wären, ansonsten
    ''' mit den Client- und Userdaten die in sClientInfo sind.
    ''' die Funktion ist für das direkte Ausführen in LicenseClient, DesignLicenseClient usw.
    ''' gedacht.</remarks>
    Function mbExternalCheckUserCount(ByVal oLic As XmlDocument, ByRef sClientInfo As String, ByVal cnn As System.Data.IDbConnection, ByRef sErrMsg As String, ByVal sUserEdition As String, ByVal bCheckGlobal As Boolean, ByVal sAppName As String) As Boolean
End Interface
