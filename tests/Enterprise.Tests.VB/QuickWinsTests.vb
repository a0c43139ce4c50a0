Imports Xunit
Imports dorrador.Sys.Data
Imports dorrador.Sys.Main

' 010 FrontendApp.AspBusinessLinks: a partner's call reaches the handler that tsSysEvents names.
Public Class QuickWinsTests

    ''' <summary>
    ''' Sends a partner's memo through the business link event and then reads it back from the
    ''' address table to check that it was stored.
    ''' </summary>
    <Fact>
    Public Sub PartnerMemoIsSavedThroughTheBusinessLinkEvent()
        Dim oClientInfo = goSession("wf00000000-0000-0000-0000-000000000001")
        Dim sErr As String = ""
        ' The XML carries the target AddressID and the memo text. If the event returns False, sErr
        ' becomes the assertion's message, so the failure shows the handler's own error text.
        Assert.True(SysEvents.gbRaiseBeforeEvent(oClientInfo, "BusinessLink", "SaveAddressMemo",
            "<Memo><AddressID>9342</AddressID><MemoText>Rückruf am Montag</MemoText></Memo>", sErr), sErr)
        ' The filter uses the AddressID 9342 from the XML payload, so a match shows the handler
        ' wrote the memo to that row.
        Assert.Equal("Rückruf am Montag", DataMethods.gsGetDBValue(oClientInfo, "MemoText", "tdAddresses", "AddressID=9342"))
    End Sub
End Class
