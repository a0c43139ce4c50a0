' Handles system events through ISysEvents, and only OnBefore does any work. It reads the general
' property "UpdateShopConfig", which defaults to -1. When the value is -1, it rewrites the shop
' configuration through ASPShopConfigMain. On success it sets the property to "0", so later events
' skip the rewrite. On failure it logs the error and returns a translated message in sMsg, and
' because the flag stays -1 the next event tries again.
Option Explicit On
Option Strict On

Imports dorrador.Sys.Data
Imports dorrador.Sys.Main

''' <exclude />
Public Class AutoUpdate
    Implements ISysEvents

    Public Sub OnInfo(ByVal oClientInfo As ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByRef sMsg As String) Implements ISysEvents.OnInfo
    End Sub

    Public Sub OnBefore(ByVal oClientInfo As ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByRef bCancel As Boolean, ByRef sMsg As String) Implements ISysEvents.OnBefore
        Dim lUpdateShopConfig As Integer
        Dim oShopConfig As New ASPShopConfigMain()
        lUpdateShopConfig = glGetGeneralProperty(oClientInfo, "UpdateShopConfig", -1, 0, 0)
        If lUpdateShopConfig = -1 Then
            ' Konfiguration wurde gelöscht, folglich auch neu schreiben !
            If oShopConfig.gbSaveConfiguration(oClientInfo, 1, Nothing) = False Then
                oClientInfo.LogSysEvent("Fehler bei Autoupdate vom Webshop")
                sMsg = gsTranslate(oClientInfo, "Es ist ein Fehler beim Speichern der eBusiness-Konfiguration aufgetreten")
            Else
                gbSetGeneralProperty(oClientInfo, "UpdateShopConfig", "0", 0, 0)
            End If
        End If
    End Sub

    Public Sub OnAfter(ByVal oClientInfo As ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByRef bError As Boolean, ByRef sMsg As String) Implements ISysEvents.OnAfter
    End Sub
End Class

'Class Close clsASPWebShopSysEvents
