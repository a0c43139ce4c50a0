Imports System.Data
Imports Xunit
Imports dorrador.Sys.Data
Imports dorrador.Sys.DataConnection
Imports dorrador.Sys.Document
Imports dorrador.Sys.Main
Imports dorrador.Sys.Permissions

' 009 dorrador.Sys.Document on the database that db/setup.sh prepares: documents with their
' binaries, versions and links, document permissions, the size back-fill that its tsSysEvents row
' joins to the workplace start, and the usage-type process that its tsServerProcesses row names.
Public Class SysDocumentTests

    ' The administrator's session and one of a user without administrator rights (db/schema.sql).
    Private Const sAdmin As String = "wf00000000-0000-0000-0000-000000000001"
    ''' <summary>
    ''' The second session's user is refused a private document until a grant to "EMP" is added.
    ''' </summary>
    Private Const sEmployee As String = "wf00000000-0000-0000-0000-000000000009"
    ''' <summary>
    ''' The process name that the start, item and close calls of ServerProcess look up in
    ''' tsServerProcesses.
    ''' </summary>
    Private Const sProcess As String = "DocumentUsageType"

    ' A private document: its bytes in the binary store, its row in tdDocuments.
    Private Shared Function glAddPrivateDocument(oClientInfo As ClientInfo, abyBin As Byte()) As Integer
        ' The binary is stored first because its returned ID goes into the new tdDocuments row as
        ' lPrivateDocID.
        Dim lPrivID = DocStorage.glStoreBinary(oClientInfo, abyBin, "note")
        Return DocDocumentsT.glAddDocument(oClientInfo, "letters/note.txt", "Note", "text/plain", 0, 0, 0, lPrivateDocID:=lPrivID)
    End Function

    Private Shared Function glPrivateID(oClientInfo As ClientInfo, lDocID As Integer) As Integer
        ' Reads the binary-store ID that a document row points to, so tests can reach the binary
        ' directly.
        Return DataMethods.glGetDBValue(oClientInfo, "PrivateDocID", "tdDocuments", "DocumentID=" & lDocID)
    End Function

    <Fact>
    Public Sub AddedDocumentGivesBackItsBytesAndCountsItsVersions()
        Dim oClientInfo = goSession(sAdmin)
        Dim abyBin = System.Text.Encoding.UTF8.GetBytes("Dear customer, ...")
        Dim lDocID = glAddPrivateDocument(oClientInfo, abyBin)

        Assert.True(lDocID > 0)
        ' The name comes back without the "letters/" folder part of the path.
        Assert.Equal("note.txt", DocDocumentsT.gsGetDocumentName(oClientInfo, lDocID))
        Assert.Equal(1, DataMethods.glGetDBValue(oClientInfo, "DocumentType", "tdDocuments", "DocumentID=" & lDocID))
        ' Without the third argument the call takes the document's ID; elsewhere True is passed
        ' together with a binary's own ID.
        Assert.Equal(abyBin, DocStorage.galGetBinaryData(oClientInfo, lDocID))
        ' Each new version takes the document's next number, 1 and then 2.
        Dim lFirst = DocDocumentsT.glCreateDocumentVersion(oClientInfo, lDocID)
        Dim lSecond = DocDocumentsT.glCreateDocumentVersion(oClientInfo, lDocID)
        Assert.Equal(1, DataMethods.glGetDBValue(oClientInfo, "VersionNumber", "tdDocumentVersions", "VersionID=" & lFirst))
        Assert.Equal(2, DataMethods.glGetDBValue(oClientInfo, "VersionNumber", "tdDocumentVersions", "VersionID=" & lSecond))
    End Sub

    <Fact>
    Public Sub LinkDocumentLinksToItsAddressAndPrivateOneToTheOutputPage()
        Dim oClientInfo = goSession(sAdmin)
        ' The content type "Link" makes the path itself the document, and gsGetDocumentLink
        ' returns it unchanged.
        Dim lLink = DocDocumentsT.glAddDocument(oClientInfo, "https://example.org/files/terms.pdf", "Terms", "Link", 0, 0, 0)
        Dim lPrivate = glAddPrivateDocument(oClientInfo, {1, 2, 3})

        Assert.True(DocDocumentsT.gbCheckDocIsLink(oClientInfo, lLink))
        Assert.Equal("https://example.org/files/terms.pdf", DocDocumentsT.gsGetDocumentLink(oClientInfo, False, lLink))
        ' A private document's link instead points at the output page, carrying the session, the
        ' binary ID, the document ID and the URL-encoded content type (text/plain becomes
        ' text%2fplain).
        Assert.EndsWith("/ie50/base/documents/document_output.aspx?ClientID=" & sAdmin & "&PrivDocumentID=" & glPrivateID(oClientInfo, lPrivate) &
                        "&DocumentID=" & lPrivate & "&ContentType=text%2fplain", DocDocumentsT.gsGetDocumentLink(oClientInfo, False, lPrivate))
    End Sub

    <Fact>
    Public Sub ReadingCountsTheAccessesAndAnUnknownBinaryGivesNothing()
        Dim oClientInfo = goSession(sAdmin)
        ' The binary is stored without any tdDocuments row.
        Dim lPrivID = DocStorage.glStoreBinary(oClientInfo, {9}, "count")

        ' Each read with True raises AccessCounter by one, so two reads leave 2; the counter is
        ' read from the documents data source.
        DocStorage.galGetBinaryData(oClientInfo, lPrivID, True)
        DocStorage.galGetBinaryData(oClientInfo, lPrivID, True)
        Assert.Equal(2, DataMethods.glGetDBValue(oClientInfo, "AccessCounter", "tdDocumentBinary", "DocumentID=" & lPrivID, 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceDocuments))
        ' A negated ID matches no binary, and the read returns Nothing instead of throwing.
        Assert.Null(DocStorage.galGetBinaryData(oClientInfo, -lPrivID, True))
    End Sub

    <Fact>
    Public Sub PrivateDocumentIsOpenToItsOwnerAndAsFarAsApproved()
        Dim oAdmin = goSession(sAdmin)
        Dim oEmployee = goSession(sEmployee)
        Dim lDocID = glAddPrivateDocument(oAdmin, {4, 5})
        Dim lPublic = DocDocumentsT.glAddDocument(oAdmin, "letters/public.txt", "Public", "text/plain", 0, 0, 0)

        ' The owner holds full rights on the private document, and the second user holds them on a
        ' document that has no private binary.
        Assert.True(DocPermissions.gbCheckDocPermission(oAdmin, lDocID, DocPermissions.AccessRightsEnum.PermAll))
        Assert.True(DocPermissions.gbCheckDocPermission(oEmployee, lPublic, DocPermissions.AccessRightsEnum.PermAll))
        ' Without a grant the second user is refused even at the default right.
        Assert.False(DocPermissions.gbCheckDocPermission(oEmployee, lDocID))

        ' A read-only grant opens the document to the second user for reading only; full rights
        ' stay refused.
        Assert.True(DocPermissions.gbAddDocPermission(oAdmin, lDocID, Permissions.wfEnumPermissions.wfPermissionReadOnly, "EMP"))
        Assert.True(DocPermissions.gbCheckDocPermission(oEmployee, lDocID, DocPermissions.AccessRightsEnum.PermRead))
        Assert.False(DocPermissions.gbCheckDocPermission(oEmployee, lDocID, DocPermissions.AccessRightsEnum.PermAll))
    End Sub

    <Fact>
    Public Sub OnlyWhoMayChangeAPrivateDocumentDeletesItWithItsBinary()
        Dim oAdmin = goSession(sAdmin)
        Dim oEmployee = goSession(sEmployee)
        Dim lDocID = glAddPrivateDocument(oAdmin, {6})
        Dim lPrivID = glPrivateID(oAdmin, lDocID)

        ' The refused delete returns False, leaves German "no permission" text in that user's
        ' errors and keeps the binary readable.
        Assert.False(DocDocumentsT.gbDeleteDocument(oEmployee, lDocID))
        Assert.Contains("keine Berechtigung", oEmployee.oErrors.sErrText())
        Assert.Equal(New Byte() {6}, DocStorage.galGetBinaryData(oAdmin, lPrivID, True))

        ' The owner's delete removes the row together with its binary, so reading the binary
        ' returns Nothing.
        Assert.True(DocDocumentsT.gbDeleteDocument(oAdmin, lDocID))
        Assert.False(DataMethods.gbDBExists(oAdmin, "DocumentID", "tdDocuments", "DocumentID=" & lDocID))
        Assert.Null(DocStorage.galGetBinaryData(oAdmin, lPrivID, True))
    End Sub

    <Fact>
    Public Sub WorkplaceStartFillsMissingSizesAtMostOnceInThreeHours()
        Dim oClientInfo = goSession(sAdmin)
        ' Turns the back-fill on and clears its last-call stamp, so the first WorkplaceStart event
        ' below is free to run it.
        GeneralProperties.gbSetGeneralProperty(oClientInfo, "UpdateDocumentSize", 1)
        GeneralProperties.gbClearGeneralProperty(oClientInfo, "UpdateDocumentLastCall")
        Dim lFirst = glAddPrivateDocument(oClientInfo, New Byte(2999) {})
        ' The size is set to NULL so this row counts as missing a size for the back-fill.
        DataMethods2.glDBUpdate(oClientInfo, "tdDocuments", "DocumentSizeKB=NULL", "DocumentID=" & lFirst)

        Assert.True(SysEvents.gbRaiseBeforeEvent(oClientInfo, "Workplace", "WorkplaceStart"))
        ' 3000 bytes are 2.93 KB, counted as 3.
        Assert.Equal(3, DataMethods.glGetDBValue(oClientInfo, "DocumentSizeKB", "tdDocuments", "DocumentID=" & lFirst))

        Dim lSecond = glAddPrivateDocument(oClientInfo, New Byte(2999) {})
        DataMethods2.glDBUpdate(oClientInfo, "tdDocuments", "DocumentSizeKB=NULL", "DocumentID=" & lSecond)
        ' This event follows right after the first, inside the three hours since its stamp, so the
        ' second document's size stays NULL, read as "".
        Assert.True(SysEvents.gbRaiseBeforeEvent(oClientInfo, "Workplace", "WorkplaceStart"))
        Assert.Equal("", DataMethods.gsGetDBValue(oClientInfo, "DocumentSizeKB", "tdDocuments", "DocumentID=" & lSecond))
    End Sub

    <Fact>
    Public Sub FileDocumentSizeRoundsUpToWholeKilobytes()
        Dim oClientInfo = goSession(sAdmin)
        ' A fresh folder under the temp path serves as document root, so the file cannot clash
        ' with other runs.
        oClientInfo.sDocPath = IO.Path.Combine(IO.Path.GetTempPath(), "doc" & Guid.NewGuid().ToString("N"))
        ' File documents are looked up under the root plus the current database name, so the file
        ' is written there.
        Dim sFolder = IO.Path.Combine(oClientInfo.sDocPath, oClientInfo.oClientProperties.sCurrentDatabase(True))
        IO.Directory.CreateDirectory(sFolder)
        IO.File.WriteAllBytes(IO.Path.Combine(sFolder, "size.bin"), New Byte(1535) {})
        Dim lDocID = DocDocumentsT.glAddDocument(oClientInfo, "size.bin", "Size", "application/octet-stream", 0, 0, 0)
        Try
            ' 1536 bytes are 1.5 KB, counted as 2.
            Assert.Equal(2, DocDocumentsT.glGetDocumentSize(oClientInfo, lDocID))
        Finally
            ' Deletes the row and the whole temporary root even when the assert fails.
            DocDocumentsT.gbDeleteDocument(oClientInfo, lDocID)
            IO.Directory.Delete(oClientInfo.sDocPath, True)
        End Try
    End Sub

    ' Runs the process named in tsServerProcesses from start to close, batch by batch.
    Private Shared Sub mRunUsageTypeProcess(oClientInfo As ClientInfo, sParams As String)
        ' lCount and lItem are filled by the calls and not checked; bEnd is set by gbProcessItems
        ' once nothing is left.
        Dim lCount As Integer, bEnd As Boolean, lItem As Integer
        Assert.True(ServerProcess.gbStartServerProcess(oClientInfo, sProcess, sParams, lCount))
        Try
            ' Each gbProcessItems call handles one batch, and the loop repeats until it reports
            ' the end.
            Do Until bEnd
                Assert.True(ServerProcess.gbProcessItems(oClientInfo, sProcess, bEnd, lItem))
            Loop
        Finally
            ' Closing runs in Finally, so a failing batch still leaves the process closed.
            Assert.True(ServerProcess.gbCloseServerProcess(oClientInfo, sProcess, False))
        End Try
    End Sub

    Private Shared Function gvntBinaryValue(oClientInfo As ClientInfo, sField As String, lPrivID As Integer) As Object
        ' Returns the column as Object from the documents data source, so a DBNull value stays
        ' visible to the caller.
        Return DataMethods.gvntGetDBValue(oClientInfo, sField, "tdDocumentBinary", "DocumentID=" & lPrivID, Nothing, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceDocuments)
    End Function

    <Fact>
    Public Sub UsageTypeProcessTagsEachBinaryByItsUse()
        Dim oClientInfo = goSession(sAdmin)
        ' A 2048-byte binary that a document row points to, and next a loose binary that no row
        ' points to.
        Dim lPrivID = glPrivateID(oClientInfo, glAddPrivateDocument(oClientInfo, New Byte(2047) {}))
        Dim lLoose = DocStorage.glStoreBinary(oClientInfo, {7}, "loose")

        mRunUsageTypeProcess(oClientInfo, "")

        ' The binary with a document gets UsageType 1 and DocumentSize 2, since 2048 bytes are 2
        ' KB; the loose one gets -1.
        Assert.Equal(1, CInt(gvntBinaryValue(oClientInfo, "UsageType", lPrivID)))
        Assert.Equal(2D, CDec(gvntBinaryValue(oClientInfo, "DocumentSize", lPrivID)))
        Assert.Equal(-1, CInt(gvntBinaryValue(oClientInfo, "UsageType", lLoose)))
    End Sub

    <Fact>
    Public Sub UsageTypeProcessTakesOnlyBinariesReadNoMoreThanAsked()
        Dim oClientInfo = goSession(sAdmin)
        Dim lUnread = DocStorage.glStoreBinary(oClientInfo, {1}, "unread")
        Dim lRead = DocStorage.glStoreBinary(oClientInfo, {2}, "read")
        DocStorage.galGetBinaryData(oClientInfo, lRead, True)

        ' With at most 0 reads allowed, the unread binary is tagged -1, while the binary read once
        ' keeps a NULL UsageType.
        mRunUsageTypeProcess(oClientInfo, "<p><txtMaxNumberOfAccess>0</txtMaxNumberOfAccess></p>")

        Assert.Equal(-1, CInt(gvntBinaryValue(oClientInfo, "UsageType", lUnread)))
        Assert.True(IsDBNull(gvntBinaryValue(oClientInfo, "UsageType", lRead)))
    End Sub

End Class
