Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Data.PublicEnums.wfEnumDataSources
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.BasicFunctions

''' <summary>
''' Manages document records in tdDocuments: it adds them with an optional entity reference, records
''' versions, reports sizes, builds URLs or HTML tags for them, expands placeholders in text into
''' links, and deletes them with their references, files or binary data. Every method is shared and
''' takes a ClientInfo, which supplies the connection and transaction, the current user, division,
''' web and file roots, and the error list. glAddDocument and gbDeleteDocument each run inside one
''' transaction on that connection and raise after-events through SysEvents, while link building and
''' size lookup first raise before-events whose handlers may supply the link or the size. Text
''' expansion runs gsFillDocuments, then gsDataCodeToDocLink, then gsGetDocumentLink, and document
''' deletion runs gbDeleteDocument, then gbDeleteDocumentRef. The class also implements ISysEvents
''' and deletes a document whenever it receives a before-event.
''' </summary>
Public Class DocDocumentsT
    Implements dorrador.Sys.Main.ISysEvents

    Public Shared Function gbCheckDocIsLink(oClientInfo As ClientInfo, _
                                lDocumentID As Integer) As Boolean

        ' Für die Berechtigungsprüfung wird oft die Fremdschlüsseltabelle gefiltert
        ' daher müssen die Werte aus der Originaltabelle gelesen werden!!!
        ' Daher keine Filterragen übergeben

        Dim sDocumentType As String = gsGetDBValue(oClientInfo, "DocumentTypeDesc", "tdDocuments", "DocumentID=" & lDocumentID, "", DBUseObjects)

        ' Only the exact content type "Link" counts; a missing row yields the default "" and so
        ' False.
        If sDocumentType = "Link" Then
            gbCheckDocIsLink = True
        Else
            gbCheckDocIsLink = False
        End If
    End Function

    ''' <summary>
    ''' Shortest add overload: no DMS id, no DMS document id and a size of 0 KB. lDocType is ByRef,
    ''' so a type resolved inside reaches the caller.
    ''' </summary>
    Public Shared Function glAddDocument(oClientInfo As ClientInfo, sPath As String, sDesc As String, sType As String, ByRef lDocType As Integer, lRefType As Integer, lEntityID As Integer, Optional bAllDivisions As Boolean = True, Optional lPrivateDocID As Integer = 0, Optional bAsLink As Boolean = False, Optional lSystem As Integer = 0) As Integer

        Return glAddDocument(oClientInfo, "", sPath, sDesc, sType, lDocType, lRefType, lEntityID, bAllDivisions, lPrivateDocID, bAsLink, "", lSystem, 0)

    End Function


    ''' <summary>
    ''' Same as the full overload with a document size of 0 KB.
    ''' </summary>
    Public Shared Function glAddDocument(oClientInfo As ClientInfo, ByVal sDMSID As String, sPath As String, sDesc As String, sType As String, ByRef lDocType As Integer, lRefType As Integer, _
                                                lEntityID As Integer, Optional bAllDivisions As Boolean = True, Optional lPrivateDocID As Integer = 0, _
                                                Optional bAsLink As Boolean = False, Optional ByVal sDMSDocumentID As String = "", Optional ByVal lSystem As Integer = 0) As Integer
        Return glAddDocument(oClientInfo, sDMSID, sPath, sDesc, sType, lDocType, lRefType, lEntityID, bAllDivisions, lPrivateDocID, bAsLink, sDMSDocumentID, lSystem, 0)
    End Function


    ''' <summary>
    ''' Full add: inserts one tdDocuments row and, when lRefType &gt; 0, one reference row in the
    ''' same transaction, then raises the "Document"/"Add" after-event. Returns the new DocumentID,
    ''' or 0 when the reference could not be added or the commit failed. Any exception rolls back
    ''' and is rethrown.
    ''' </summary>
    Public Shared Function glAddDocument(oClientInfo As ClientInfo, ByVal sDMSID As String, sPath As String, sDesc As String, sType As String, ByRef lDocType As Integer, lRefType As Integer, _
                                               lEntityID As Integer, bAllDivisions As Boolean, lPrivateDocID As Integer, bAsLink As Boolean, ByVal sDMSDocumentID As String, ByVal lSystem As Integer, cDocumentSizeKB As Decimal) As Integer

        Dim lDocId As Integer

        Dim sDoNames As String
        Dim sDoValues As String
        Dim sQuery As String
        Dim sUser As String
        Dim lDivNr As Integer

        Dim oParams As New QueryParams

        Try

            ' A content type of "Link" always forces link handling, whatever bAsLink says, so the
            ' path is stored unshortened.
            If sType = "Link" Then
                bAsLink = True
            End If

            ' A caller type of 0 or less is resolved from the content type and file name by
            ' glGetDocType, and the result is written back through the ByRef parameter; it stays
            ' -1 when nothing matches.
            If lDocType <= 0 Then

                lDocType = glGetDocType(oClientInfo, sType, sPath)

            End If

            ' The transaction begins before the ID is taken, so a failure in the insert or the
            ' reference rolls back the whole add.
            oClientInfo.oDataConn.gbBeginTrans(oClientInfo)

            lDocId = RecordID.glGetNextRecordID(oClientInfo, "tdDocuments")
            sUser = oClientInfo.oClientProperties.sCurrentUser
            ' Division 0 marks a document for all divisions; otherwise the current user's division
            ' is stored.
            If bAllDivisions Then
                lDivNr = 0
            Else
                lDivNr = oClientInfo.oClientProperties.lDivisionNr
            End If

            ' Uploaded files keep only their last "/" segment, e.g. "upload/tmp/a.pdf" becomes
            ' "a.pdf", because gsGetDocumentLink and gbDeleteDocument later rebuild the full
            ' location from the client's document root and database name. Link targets are kept
            ' whole.
            If Not bAsLink Then
                sPath = msRemovePathPrefix(sPath)
            End If

            ' Column list and the parameter list below must stay in the same order and count; the
            ' VersionDate pair is appended to both together.
            sDoNames = "DocumentID, UserName, CreationUser, CreationDate, DocumentPath, DocumentType, DocumentDesc, DivisionNr, DocumentTypeDesc, PrivateDocID, DMSID, DMSDocumentID, SystemDoc, DocumentSizeKB "

            oParams.AddParamInt("DocumentID", lDocId)
            oParams.AddParamString("UserName", sUser)
            oParams.AddParamString("CreationUser", sUser)
            oParams.AddParamDateTime("CreationDate", System.DateTime.Now)
            ' Path is cut to 255 characters and the description to 100 before being stored.
            oParams.AddParamString("DocumentPath", Left(sPath, 255))
            oParams.AddParamInt("DocumentType", lDocType)
            oParams.AddParamString("DocumentDesc", Left(sDesc, 100))
            oParams.AddParamInt("DivisionNr", lDivNr)
            oParams.AddParamString("DocumentTypeDesc", sType)
            oParams.AddParamInt("PrivateDocID", lPrivateDocID)
            ' DMSID is stored as an integer converted with glCInt, while DMSDocumentID stays a
            ' string.
            oParams.AddParamInt("DMSID", glCInt(sDMSID))
            oParams.AddParamString("DMSDocumentID", sDMSDocumentID)
            oParams.AddParamInt("SystemDoc", lSystem)
            oParams.AddParamCurr("DocumentSizeKB", cDocumentSizeKB)

            sDoValues = "@DocumentID,@UserName,@CreationUser,@CreationDate,@DocumentPath,@DocumentType,@DocumentDesc,@DivisionNr,@DocumentTypeDesc,@PrivateDocID,@DMSID,@DMSDocumentID,@SystemDoc,@DocumentSizeKB"


            'Wenn bereits Private Documents da sind, den Historystatus setzen
            If lPrivateDocID > 0 Then
                ' Only versioned documents (PrivateDocID > 0) get a VersionDate;
                ' glCreateDocumentVersion later reads it as the creation date of the version row.
                sDoNames = sDoNames & ", VersionDate"
                sDoValues = sDoValues & ",@VersionDate"
                oParams.AddParamDate("VersionDate", System.DateTime.Now)
            End If

            sQuery = "INSERT INTO tdDocuments(" & sDoNames & ") VALUES(" & _
                           sDoValues & ")"

            DataMethods2.glDBExecutePQ(oClientInfo, sQuery, oParams)

            ' gbAddDocumentRef returns False for document ID 0 or for an already existing
            ' reference; either case rolls the whole add back and returns 0.
            If lRefType > 0 Then
                If Not gbAddDocumentRef(oClientInfo, lDocId, lEntityID, lRefType) Then
                    oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
                    glAddDocument = 0
                    Exit Function
                End If
            End If

            ' The after-event below is raised after the commit attempt, and its DocumentPath
            ' carries the shortened path that was stored.
            If oClientInfo.oDataConn.gbCommitTrans(oClientInfo) Then
                glAddDocument = lDocId
            Else
                glAddDocument = 0
            End If

            Dim oParam As New Tools.DynamicObject
            oParam.Prop("DocumentPath") = sPath
            oParam.Prop("DocumentID") = lDocId
            oParam.Prop("DocumentType") = lDocType
            oParam.Prop("PrivateDocID") = lPrivateDocID
            oParam.Prop("DMSID") = glCInt(sDMSID)
            oParam.Prop("System") = lSystem
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "Document", "Add", gsCStr(lDocId), oParam)
        Catch
            ' Rolls back whatever part of the add ran and rethrows, so callers never get a partly
            ' stored document silently.
            glAddDocument = 0
            oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)

            Throw
        End Try
    End Function


    ''' <summary>
    ''' Copies the current state of a versioned document into tdDocumentVersions and returns the new
    ''' VersionID, or 0 when the document is missing, has no positive PrivateDocID or has an empty
    ''' content type.
    ''' </summary>
    Public Shared Function glCreateDocumentVersion(oClientInfo As ClientInfo, lDocumentID As Integer) As Integer
        Dim oRs As Recordset

        oRs = grsGetDBRecordset(oClientInfo, "PrivateDocID, CreationDate, UserName, DocumentTypeDesc, DocumentPath, VersionText, VersionDate, VersionUser", "tdDocuments", _
                    "DocumentID= " & lDocumentID, "", "", DBUseObjects)

        If Not oRs.EOF Then
            Dim lDocPrivateID As Integer = oRs("PrivateDocID").lValue
            ' Next number is the highest stored VersionNumber plus one; with no versions yet the
            ' default 0 gives version 1.
            Dim lVersionNr As Integer = glCInt(glGetDBValue(oClientInfo, "MAX(VersionNumber)", "tdDocumentVersions", _
               "DocumentID=" & lDocumentID, 0, DBUseObjects))
            lVersionNr += 1

            'Nur bei verschiedenen Typen ein Dokument anlegen
            If lDocPrivateID > 0 AndAlso oRs("DocumentTypeDesc").sValue <> "" Then
                ' Version author is VersionUser when set, otherwise the document's UserName.
                Dim sVersionUser As String = oRs("VersionUser").sValue
                If sVersionUser = "" Then sVersionUser = oRs("UserName").sValue
                Dim ldocVersionID As Integer = RecordID.glGetNextRecordID(oClientInfo, "tdDocumentVersions")
                ' Values are placed into the SQL text: numbers directly, dates and strings through
                ' gs2Sql. The version's CreationDate is the document's VersionDate, not the
                ' current time.
                Dim sSQL As String = "INSERT INTO tdDocumentVersions (VersionID, " & _
                                "DocumentID, PrivateDocID, CreationDate, CreationUser, " & _
                                "DocumentTypeDesc, DocumentPath, VersionText, VersionNumber) " & _
                                "VALUES (" & ldocVersionID & "," & lDocumentID & "," & lDocPrivateID & _
                                "," & gs2Sql(oRs("VersionDate").dtValue, True) & _
                                "," & gs2Sql(sVersionUser) & _
                                "," & gs2Sql(oRs("DocumentTypeDesc").sValue) & _
                                "," & gs2Sql(oRs("DocumentPath").sValue) & _
                                "," & gs2Sql(oRs("VersionText").sValue) & _
                                ", " & lVersionNr & ")"
                DataMethods2.glDBExecute(oClientInfo, sSQL)
                Return ldocVersionID
            End If
        End If

        Return 0
    End Function


    ''' <summary>
    ''' Size in KB with the PrivateDocID left at 0, so the longer overload reads it from
    ''' tdDocuments.
    ''' </summary>
    Public Shared Function glGetDocumentSize(oClientInfo As ClientInfo, _
                               lDocumentID As Integer) As Integer

        Return glGetDocumentSize(oClientInfo, lDocumentID, 0)

    End Function

    ''' <summary>
    ''' Stored DocumentPath for a document, or "" when none exists; with bIsPrivID the ID is matched
    ''' against PrivateDocID instead of DocumentID.
    ''' </summary>
    Public Shared Function gsGetDocumentName(oClientInfo As ClientInfo, _
                                lDocumentID As Integer, Optional bIsPrivID As Boolean = False) As String

        If Not bIsPrivID Then
            gsGetDocumentName = gsGetDBValue(oClientInfo, "DocumentPath", "tdDocuments", _
            "DocumentID=" & lDocumentID, "", DBUseObjects)
        Else
            gsGetDocumentName = gsGetDBValue(oClientInfo, "DocumentPath", "tdDocuments", _
           "PrivateDocID=" & lDocumentID, "", DBUseObjects)

        End If
        Exit Function

    End Function

    ''' <summary>
    ''' Each shorter gsGetDocumentLink overload forwards to the next one, filling in defaults in
    ''' turn: no extra tag, non-local mode, the ClientInfo's own client ID, no link suffix and
    ''' output mode 0.
    ''' </summary>
    Public Shared Function gsGetDocumentLink(oClientInfo As ClientInfo, ByVal bSSL As Boolean, _
                                    lDocumentID As Integer, Optional ByVal bWithTag As Boolean = False, Optional ByVal sLinkDesc As String = "", Optional ByRef sTarget As String = "_blank") As String

        Return gsGetDocumentLink(oClientInfo, bSSL, lDocumentID, bWithTag, sLinkDesc, sTarget, "")
    End Function

    Public Shared Function gsGetDocumentLink(oClientInfo As ClientInfo, ByVal bSSL As Boolean, _
                                    lDocumentID As Integer, ByVal bWithTag As Boolean, sLinkDesc As String, ByRef sTarget As String, _
                                    ByVal sAdditionTag As String) As String
        Return gsGetDocumentLink(oClientInfo, bSSL, lDocumentID, bWithTag, sLinkDesc, sTarget, sAdditionTag, False)
    End Function


    Public Shared Function gsGetDocumentLink(oClientInfo As ClientInfo, ByVal bSSL As Boolean, _
                                    lDocumentID As Integer, ByVal bWithTag As Boolean, sLinkDesc As String, ByRef sTarget As String, _
                                    ByVal sAdditionTag As String, ByVal bLocalMode As Boolean) As String
        Return gsGetDocumentLink(oClientInfo, bSSL, lDocumentID, bWithTag, sLinkDesc, sTarget, sAdditionTag, bLocalMode, oClientInfo.sClientID)
    End Function


    Public Shared Function gsGetDocumentLink(oClientInfo As ClientInfo, ByVal bSSL As Boolean, _
                                    lDocumentID As Integer, ByVal bWithTag As Boolean, sLinkDesc As String, ByRef sTarget As String, _
                                    ByVal sAdditionTag As String, ByVal bLocalMode As Boolean, ByVal sClientID As String) As String
        Return gsGetDocumentLink(oClientInfo, bSSL, lDocumentID, bWithTag, sLinkDesc, sTarget, sAdditionTag, bLocalMode, sClientID, "")
    End Function


    Public Shared Function gsGetDocumentLink(oClientInfo As ClientInfo, ByVal bSSL As Boolean,
                                     lDocumentID As Integer, ByVal bWithTag As Boolean, sLinkDesc As String, ByRef sTarget As String,
                                     ByVal sAdditionTag As String, ByVal bLocalMode As Boolean, ByVal sClientID As String,
                                    ByVal sLinkAdd As String) As String
        Return gsGetDocumentLink(oClientInfo, bSSL, lDocumentID, bWithTag, sLinkDesc, sTarget, sAdditionTag, bLocalMode, sClientID, sLinkAdd, 0)
    End Function


    ''' <summary>
    ''' Builds the URL, or with bWithTag an IMG or A tag, for a document. A negative ID names an
    ''' entry in tsImages instead of tdDocuments. For stored documents the URL source is chosen in
    ''' order: a link supplied by a before-event handler, the stored path of a "Link" document, the
    ''' output handler page for private documents or a non-zero output mode, else a direct file URL.
    ''' Returns "" for a missing document.
    ''' </summary>
    Public Shared Function gsGetDocumentLink(oClientInfo As ClientInfo, ByVal bSSL As Boolean,
                                     lDocumentID As Integer, ByVal bWithTag As Boolean, sLinkDesc As String, ByRef sTarget As String,
                                     ByVal sAdditionTag As String, ByVal bLocalMode As Boolean, ByVal sClientID As String,
                                     ByVal sLinkAdd As String, ByVal lDocOutputMode As Integer) As String

        Dim sDocumentPath As String = String.Empty
        Dim sQuery As String

        Dim oRs As Recordset = Nothing
        Dim bWithinWebsite As Boolean
        Dim bIsImage As Boolean
        Dim bIsLink As Boolean
        Dim oParfile As New dorrador.Sys.Tools.DynamicObject

        Try
            ' Negative IDs, e.g. -7, select website image 7; zero or positive IDs are read from
            ' tdDocuments.
            If lDocumentID < 0 Then
                bWithinWebsite = True
            End If

            Dim sImageLink As String
            Dim sIconString As String
            Dim sLinkText As String

            If Not bWithinWebsite Then

                ' Queried before the existence check; a missing document gives False here and then
                ' returns "" below.
                bIsLink = gbCheckDocIsLink(oClientInfo, lDocumentID)

                sQuery = "Select * FROM tdDocuments WHERE DocumentID=" & lDocumentID

                ' Whole row is kept because the tag building further down reads DocumentTypeDesc,
                ' DocumentType, DocumentDesc and DocumentIDAdd from it.
                oRs = grsGetDBRecordsetDirect(oClientInfo, sQuery)

                ' Missing document returns "" at once, skipping SSL rewriting and tag building.
                If oRs.EOF Then
                    gsGetDocumentLink = ""
                    Exit Function
                End If

                'Parameterfile zuweisen um Linkadresse zurückzugeben
                oParfile.Prop("DocumentID") = lDocumentID
                ' Handlers of the "GetLink" before-event receive these values and may answer by
                ' setting DocumentLink; any other property they change is ignored.
                oParfile.Prop("PrivateDocID") = oRs.Fields("PrivateDocID").Value
                oParfile.Prop("ContentType") = oRs.Fields("DocumentTypeDesc").sValue
                oParfile.Prop("DMSID") = oRs.Fields("DMSID").sValue
                oParfile.Prop("DMSDocumentID") = oRs.Fields("DMSDocumentID").sValue
                oParfile.Prop("System") = oRs.Fields("SystemDoc").lValue

                'Before-Event für Linkänderung
                SysEvents.gbRaiseBeforeEventObject(oClientInfo, "Document", "GetLink", CStr(lDocumentID), oParfile)

                'DocumentLink auslesen, ReadOnly Werte werden weggeworfen!!
                sDocumentPath = oParfile.sProp("DocumentLink", "")

                'Defaultrichtlinien für Direktlink überprüfen
                If GeneralProperties.gbGetGeneralProperty(oClientInfo, "DocumentLinksPublicForceDirect", False, 0, 0) Then
                    ' General property forces direct mode 0, so the handler page is then used only
                    ' for private documents.
                    lDocOutputMode = 0
                End If

                ' Only output mode 1 is narrowed: content types containing "image" or "pdf", e.g.
                ' "image/png" or "application/pdf", are sent as direct links. Other non-zero modes
                ' stay unchanged.
                Dim sDocMime As String = oRs.Fields("DocumentTypeDesc").sValue
                'JPG-Format sollte immer direktgelinkt werden
                If lDocOutputMode = 1 Then
                    If InStr(1, sDocMime, "image") Then
                        lDocOutputMode = 0
                    ElseIf InStr(1, sDocMime, "pdf") Then
                        lDocOutputMode = 0
                    End If
                End If


                'Check filename wenn das Doc als default
                If sDocumentPath <> "" Then

                    'Handlereuteine oder SQL-Link
                ElseIf bIsLink Then
                    ' "Link" documents use their stored target as the URL, with no web root or
                    ' upload folder added.
                    sDocumentPath = oRs.Fields("DocumentPath").sValue

                ElseIf lDocOutputMode <> 0 _
                  OrElse gbCheckDocIsPrivate(oClientInfo, lDocumentID) Then

                    ' Local mode builds on the client's web page root; otherwise the configured
                    ' web root of the application is used. The handler URL carries client ID,
                    ' PrivateDocID, DocumentID and the URL-encoded content type, with sLinkAdd
                    ' appended unchanged.
                    If bLocalMode Then
                        sDocumentPath = oClientInfo.sWebPageRoot
                    Else
                        sDocumentPath = SysOptions.sWebRootName(False, oClientInfo.sAppName)
                    End If
                    'Neue Struktur mit ClientID
                    sDocumentPath = sDocumentPath & "/ie50/base/documents/document_output.aspx?ClientID=" & sClientID & _
                            "&PrivDocumentID=" & oRs.Item("PrivateDocID").sValue & _
                            "&DocumentID=" & lDocumentID & _
                            "&ContentType=" & gsEncodeStringURL(sDocMime) & sLinkAdd

                Else
                    If bLocalMode Then
                        sDocumentPath = oClientInfo.sWebPageRoot
                    Else
                        sDocumentPath = SysOptions.sWebRootName(False, oClientInfo.sAppName)
                    End If

                    Dim sFullPath As String
                    ' Direct link pattern: root & "/CustomUpload/" & database name & "/" & stored
                    ' file name, matching the shortened path glAddDocument stores.
                    sFullPath = oRs.Fields("DocumentPath").sValue
                    sDocumentPath = sDocumentPath & "/CustomUpload/" & oClientInfo.oClientProperties.sCurrentDatabase(True) & "/" & _
                                                     sFullPath

                    ' Only the exact suffix "&DocMail=-1" is kept on a direct link, e.g.
                    ' ".../a.pdf?dp=1&DocumentID=42&DocMail=-1"; any other sLinkAdd is dropped
                    ' here.
                    If sLinkAdd = "&DocMail=-1" Then
                        sDocumentPath = sDocumentPath & "?dp=1&DocumentID=" & lDocumentID & sLinkAdd
                    End If
                End If

            Else
                ' Image ID is the negated document ID, read from the system data source.
                Dim sImagePath As String = gsGetDBValue(oClientInfo, "ImagePath", "tsImages", _
                        "ImageID=" & -lDocumentID, "", wfDataSourceSystem)

                ' Bare names are placed under "/images/", e.g. "logo.gif" becomes
                ' "/images/logo.gif"; a leading "/" means the path is already rooted.
                If Left(sImagePath, 1) <> "/" Then
                    sImagePath = "/images/" & sImagePath
                End If

                If bLocalMode Then
                    sDocumentPath = oClientInfo.sWebPageRoot
                Else
                    sDocumentPath = SysOptions.sWebRootName(False, oClientInfo.sAppName)
                End If
                sDocumentPath = sDocumentPath & sImagePath

            End If

            ' SSL rewriting applies only to non-local links, whether the caller asks for it or the
            ' ForceDocumentsSSL option reads "true" in any letter case.
            If Not bLocalMode Then
                'Überprüfen ob SSL erforderlich ist
                Dim bForceSSL As Boolean = (LCase(SysOptions.sOption("ForceDocumentsSSL", oClientInfo.sAppName)) = "true")
                Dim sWebRootNameSSL As String = SysOptions.sOption("WebRootNameSSL", oClientInfo.sAppName)
                If bSSL Or bForceSSL Then
                    ' Without a WebRootNameSSL option only the scheme is swapped; with one, every
                    ' occurrence of the normal web root name is replaced by it. Both are plain
                    ' text replacements, so they also touch event-supplied and "Link" URLs that
                    ' contain the text.
                    If sWebRootNameSSL = "" Then
                        sDocumentPath = Replace(sDocumentPath, "http://", "https://")
                    Else
                        sDocumentPath = Replace(sDocumentPath, SysOptions.sWebRootName(False, oClientInfo.sAppName), sWebRootNameSSL)
                    End If
                End If
            End If

            If bWithTag Then

                ' Website images are always rendered as IMG tags.
                If bWithinWebsite Then
                    bIsImage = True
                Else
                    sImageLink = oRs.Fields("DocumentTypeDesc").sValue
                    If InStr(1, sImageLink, "image") > 0 Then
                        bIsImage = True
                    Else
                        bIsImage = False
                    End If
                    ' A document type flagged ShowAsHTML in tsDocumentTypes is rendered as an IMG
                    ' tag too, matching the rule gbStatAttributIsImage uses.
                    If gbGetDBValue(oClientInfo, "ShowAsHTML", "tsDocumentTypes", "DocumentTypeID=" & oRs.Item("DocumentType").lValue, False, DBUseObjects) Then
                        bIsImage = True
                    End If
                End If

                If bIsImage Then
                    If bWithinWebsite Then
                        sDocumentPath = "<IMG SRC='" & System.Net.WebUtility.HtmlEncode(sDocumentPath) & "' BORDER=0 " & sAdditionTag & ">"
                    Else
                        ' An image with a DocumentIDAdd is wrapped in an anchor that opens the
                        ' other document's uploaded file in a new window, e.g. a thumbnail linking
                        ' to its full-size file.
                        If oRs.Fields("DocumentIDAdd").lValue <> 0 Then
                            If bLocalMode Then
                                sIconString = oClientInfo.sWebPageRoot
                            Else
                                sIconString = SysOptions.sWebRootName(False, oClientInfo.sAppName)
                            End If
                            sIconString = sIconString & "/customupload/" & oClientInfo.oClientProperties.sCurrentDatabase(True) & "/" & _
                                                       gsGetDBValue(oClientInfo, "DocumentPath", "tdDocuments", "DocumentID=" & _
                                                       oRs.Fields("DocumentIDAdd").lValue, "", DBUseObjects)
                            ' Only here and in the IMG SRC values is the URL HTML-encoded; the raw
                            ' URL is returned when no tag is requested.
                            sIconString = "<A HREF=" & Chr(34) & System.Net.WebUtility.HtmlEncode(sIconString) & Chr(34) & " Target=" & Chr(34) & "_blank" & Chr(34) & " >"

                            sIconString = sIconString & "<IMG SRC='" & System.Net.WebUtility.HtmlEncode(sDocumentPath) & "' BORDER=0 " & sAdditionTag & ">"
                            sIconString = sIconString & "</A>"

                            ' Handlers of the "GetAddLink" after-event may replace the generated
                            ' markup through SubURL; whatever SubURL holds afterwards becomes the
                            ' result.
                            Dim oFile As New dorrador.Sys.Tools.DynamicObject
                            oFile.Prop("SubURL") = sIconString
                            oFile.Prop("DocumentID") = lDocumentID
                            oFile.Prop("DocumentIDAdd") = oRs.Item("DocumentIDAdd").lValue
                            oFile.Prop("AdditionTag") = sAdditionTag

                            SysEvents.gbRaiseAfterEventObject(oClientInfo, "Document", "GetAddLink", CStr(lDocumentID), oFile)
                            sIconString = oFile.sProp("SubURL", "")

                            sDocumentPath = sIconString
                        Else
                            ' sAdditionTag, e.g. a style attribute from a placeholder, is used
                            ' only inside IMG tags, never in the anchor below.
                            sDocumentPath = "<IMG SRC='" & System.Net.WebUtility.HtmlEncode(sDocumentPath) & "' BORDER=0 " & sAdditionTag & ">"
                        End If
                    End If
                Else
                    ' Caller text is used as given; the fallback is the HTML-encoded DocumentDesc,
                    ' or "Document" when that is empty.
                    If sLinkDesc <> "" Then
                        sLinkText = sLinkDesc
                    Else
                        sLinkText = System.Net.WebUtility.HtmlEncode(CStr(IIf(oRs.Fields("DocumentDesc").sValue <> "", oRs.Fields("DocumentDesc").sValue, "Document")))
                    End If
                    ' sTarget is ByRef, so a caller that passed "" sees "_blank" afterwards.
                    If sTarget = "" Then sTarget = "_blank"
                    sDocumentPath = "<A HREF='" & System.Net.WebUtility.HtmlEncode(sDocumentPath) & "' TARGET='" & sTarget & "' BORDER=0>" & sLinkText & "</A>"
                End If
            End If

        Catch
            ' Logs the document ID before rethrowing, because the exception itself does not carry
            ' it.
            oClientInfo.LogSysEvent("Error getting Documentlink, DocumentID=" & lDocumentID)
            Throw
        End Try

        ' Plain URL when bWithTag is False, otherwise the IMG or A markup.
        gsGetDocumentLink = sDocumentPath
        Exit Function

    End Function


    ''' <summary>
    ''' Shorter gsDataCodeToDocLink overloads forward with tags on, non-local mode and no link
    ''' suffix.
    ''' </summary>
    Public Shared Function gsDataCodeToDocLink(oClientInfo As ClientInfo, ByVal sDataCode As String, ByVal bSSL As Boolean) As String
        Return gsDataCodeToDocLink(oClientInfo, sDataCode, bSSL, True)
    End Function


    Public Shared Function gsDataCodeToDocLink(oClientInfo As ClientInfo, _
                                       sDataCode As String, _
                                       bSSL As Boolean, ByVal bWithTag As Boolean) As String
        Return gsDataCodeToDocLink(oClientInfo, sDataCode, bSSL, bWithTag, False)
    End Function


    Public Shared Function gsDataCodeToDocLink(oClientInfo As ClientInfo, _
                                       sDataCode As String, _
                                       bSSL As Boolean, ByVal bWithTag As Boolean, ByVal bLocalMode As Boolean) As String
        Return gsDataCodeToDocLink(oClientInfo, sDataCode, bSSL, bWithTag, bLocalMode, "")
    End Function


    ''' <summary>
    ''' Turns a placeholder body such as "Doc,42" or "Doc,42,100px,50px" into a link: the second
    ''' comma field is the document ID and optional third and fourth fields become width and height
    ''' in a style attribute. Returns "" when the code has no comma.
    ''' </summary>
    Public Shared Function gsDataCodeToDocLink(oClientInfo As ClientInfo, _
                                       sDataCode As String, _
                                       bSSL As Boolean, ByVal bWithTag As Boolean, ByVal bLocalMode As Boolean, ByVal sLinkAdd As String) As String

        Dim lID As Integer
        Dim lPos As Integer = 0
        Dim lPos2 As Integer = 0
        Dim lPos3 As Integer = 0
        Dim sTag As String = ""
        Try

            lPos = InStr(1, sDataCode, ",", 1)

            If lPos = 0 Then
                gsDataCodeToDocLink = ""
                Exit Function
            End If


            ' Sizing is parsed in its own Try whose errors are ignored, so a malformed size never
            ' prevents the link.
            Try
                lPos2 = InStr(lPos + 1, sDataCode, ",", 1)
                If lPos2 > 0 Then
                    lPos3 = InStr(lPos2 + 1, sDataCode, ",", 1)

                    If lPos3 > 0 Then

                        ' Four or more fields give both sizes, e.g. "Doc,42,100px,50px" becomes "
                        ' style='width:100px;height:50px; ' "; exactly three give width only.
                        sTag = " style='width:" & Split(sDataCode, ",")(2) & ";height:" & Split(sDataCode, ",")(3) & "; ' "
                    Else
                        sTag = Split(sDataCode, ",")(2)
                        sTag = " style='width:" & sTag & "' "
                    End If
                End If
            Catch ex As Exception

            End Try

            ' "$" characters are stripped so a code still carrying its delimiter, e.g. "Doc,42$",
            ' parses to ID 42.
            sDataCode = Replace(sDataCode, "$", "")
            ' A negative ID here, e.g. "Doc,-7", selects website image 7 in gsGetDocumentLink.
            lID = glCInt(Split(sDataCode, ",")(1))

            gsDataCodeToDocLink = gsGetDocumentLink(oClientInfo, bSSL, lID, bWithTag, "", "_blank", sTag, bLocalMode, _
                oClientInfo.sClientID, sLinkAdd)


        Catch ex As Exception
            oClientInfo.LogSysEvent("Error in gsDataCodeToDocLink: " & ex.Message)
            Throw
        End Try

    End Function 'gsDataCodeToDocLink


    ''' <summary>
    ''' Shorter gsFillDocuments overloads forward with tags on, the "$Doc" placeholder, non-local
    ''' mode and no link suffix.
    ''' </summary>
    Public Shared Function gsFillDocuments(oClientInfo As ClientInfo, sText As String, bSSL As Boolean) As String

        Return gsFillDocuments(oClientInfo, sText, bSSL, True, "$Doc")

    End Function 'gsFillDocuments


    Public Shared Function gsFillDocuments(oClientInfo As ClientInfo, _
                                       sText As String, _
                                       bSSL As Boolean, _
                                       bWithTag As Boolean, _
                                    sDocTag As String) As String

        Return gsFillDocuments(oClientInfo, sText, bSSL, bWithTag, sDocTag, False)


    End Function


    Public Shared Function gsFillDocuments(oClientInfo As ClientInfo, _
                                       sText As String, _
                                       bSSL As Boolean, _
                                       bWithTag As Boolean, _
                                    sDocTag As String, ByVal bLocalMode As Boolean) As String
        Return gsFillDocuments(oClientInfo, sText, bSSL, bWithTag, sDocTag, bLocalMode, "")
    End Function


    ''' <summary>
    ''' Replaces each placeholder of the form sDocTag &amp; ",id[,width[,height]]$" in sText with
    ''' the document's link or tag, handling one placeholder per call and recursing on the rest of
    ''' the text. Text without the tag is returned unchanged.
    ''' </summary>
    Public Shared Function gsFillDocuments(oClientInfo As ClientInfo, _
                                       sText As String, _
                                       bSSL As Boolean, _
                                       bWithTag As Boolean, _
                                    sDocTag As String, ByVal bLocalMode As Boolean, _
                                    ByVal sLinkAdd As String) As String

        Dim lFPos As Integer
        Dim sLink As String
        Dim sDataCode As String
        Dim lPos2 As Integer

        'Default-Tag einsetzen
        If sDocTag = "" Then sDocTag = "$Doc"

        ' Binary compare, so the tag must match in letter case.
        lFPos = InStr(1, sText, sDocTag, 0)

        If lFPos = 0 Then
            gsFillDocuments = sText
            Exit Function
        End If

        ' Closing "$" is searched from the character after the tag's start, so the tag's own
        ' leading "$" is not taken as the end.
        lPos2 = InStr(lFPos + 1, sText, "$", 1)

        If lPos2 Then
            ' Body excludes both delimiters. E.g. "see $Doc,42$ here": tag at 5, closing "$" at
            ' 12, body = Mid(text, 6, 6) = "Doc,42".
            sDataCode = Mid(sText, lFPos + 1, (lPos2 - lFPos - 1))

            sLink = gsDataCodeToDocLink(oClientInfo, sDataCode, bSSL, bWithTag, bLocalMode, sLinkAdd)
        Else
            ' With no closing "$" the text before the tag is kept, the error marker replaces the
            ' placeholder and everything after it is dropped.
            sLink = "DataCodeError: missing $"
            gsFillDocuments = Mid(sText, 1, lFPos - 1) & sLink
            Exit Function
        End If

        If Len(sText) > lPos2 Then
            ' Continuing the example, the remaining " here" is processed recursively, giving "see
            ' " & link & " here".
            gsFillDocuments = Mid(sText, 1, lFPos - 1) & sLink & gsFillDocuments(oClientInfo, Mid(sText, lPos2 + 1), bSSL, bWithTag, sDocTag, bLocalMode, sLinkAdd)
        Else
            gsFillDocuments = Mid(sText, 1, lFPos - 1) & sLink
        End If

    End Function 'gsFillDocuments


    ''' <summary>
    ''' Type ID for a content type via DocumentTypeDescIIS; an empty type gives -1 without a query,
    ''' and an unknown type also gives -1.
    ''' </summary>
    Public Shared Function glGetDocType(oClientInfo As ClientInfo, sDocType As String) As Integer
        If sDocType = "" Then
            glGetDocType = -1
        Else
            glGetDocType = glGetDBValue(oClientInfo, "DocumentTypeID", "tsDocumentTypes", "DocumentTypeDescIIS=" & gsStr2Sql(sDocType), -1, DBUseObjects)
        End If
    End Function


    ''' <summary>
    ''' Resolves the type ID from the content type, falling back to the file extension. Unknown
    ''' content type: type by extension only. Content type shared by several rows: the row matching
    ''' both, or the first content-type match when none does.
    ''' </summary>
    Public Shared Function glGetDocType(oClientInfo As ClientInfo, sDocType As String, sFilename As String) As Integer

        Dim sExtension As String = ""
        Dim lReturn As Integer
        Dim lCount As Integer = 0

        lReturn = glGetDocType(oClientInfo, sDocType)

        If lReturn <> -1 Then
            ' Count is taken only for a known content type, to detect that several types share it.
            lCount = glGetDBCount(oClientInfo, "tsDocumentTypes", "DocumentTypeDescIIS=" & gsStr2Sql(sDocType), "*", DBUseObjects)
        End If


        'Sonderfall wenn lReturn = -1 oder lCount > 1
        If lReturn = -1 OrElse lCount > 1 Then
            Dim sFileSplit() As String
            ' Extension is the text after the last dot, e.g. "report.final.pdf" gives ".pdf"; a
            ' name without a dot gives "".
            sFileSplit = Split(sFilename, ".")
            If UBound(sFileSplit) > 0 Then
                sExtension = "." & sFileSplit(UBound(sFileSplit))
            End If

            If lCount > 1 Then
                Dim lTypeRes As Integer

                ' Narrowing by extension and content type; 0 means no such row and keeps the first
                ' content-type match.
                lTypeRes = glGetDBValue(oClientInfo, "DocumentTypeID", "tsDocumentTypes", "DocumentExtension=" & gsStr2Sql(sExtension) & _
                    " AND DocumentTypeDescIIS=" & gsStr2Sql(sDocType), 0, DBUseObjects)
                If lTypeRes <> 0 Then
                    lReturn = lTypeRes
                End If
            Else

                ' Unknown content type: extension alone decides, -1 when it matches nothing.
                lReturn = glGetDBValue(oClientInfo, "DocumentTypeID", "tsDocumentTypes", "DocumentExtension=" & gsStr2Sql(sExtension), -1, DBUseObjects)
            End If
        End If

        glGetDocType = lReturn

    End Function 'glGetDocType


    ''' <summary>
    ''' Links a document to an entity in tdDocumentReferences and raises the "DocumentRef"/"Add"
    ''' after-event. Returns True only when a new row was inserted.
    ''' </summary>
    Public Shared Function gbAddDocumentRef(oClientInfo As ClientInfo, _
                                 lDocumentID As Integer, _
                                 lReferenceID As Integer, _
                                 lRefType As Integer) As Boolean

        Dim sDocRef As String
        Dim sDocRefValue As String
        Dim sDocRefQuery As String

        'Test if the function is literaly called with LDocumentID = 0

        If lDocumentID = 0 Then
            ' Returns the default False for document ID 0, touching no table.
            Exit Function
        End If


        sDocRef = "ReferenceID, DocumentID, TypeID"

        sDocRefValue = lReferenceID & "," & lDocumentID & "," & lRefType

        ' An existing identical reference also returns False, which glAddDocument treats as
        ' failure and rolls back.
        If gbDBExists(oClientInfo, "ReferenceID", "tdDocumentReferences", " DocumentID=" & lDocumentID & " AND TypeID=" _
                    & lRefType & " AND ReferenceID=" & lReferenceID, DBUseObjects) Then

            Exit Function

        End If

        ' Values are joined into the statement text directly, reference first to match the column
        ' order above.
        sDocRefQuery = "INSERT INTO tdDocumentReferences(" & sDocRef & ") VALUES(" & _
                       sDocRefValue & ")"

        DataMethods2.glDBExecute(oClientInfo, sDocRefQuery)

        Dim oParam As New Tools.DynamicObject
        oParam.Prop("DocumentID") = lDocumentID
        oParam.Prop("ReferenceID") = lReferenceID
        oParam.Prop("RefType") = lRefType
        SysEvents.gbRaiseAfterEventObject(oClientInfo, "DocumentRef", "Add", gsCStr(lDocumentID), oParam)

        Return True

    End Function


    ''' <summary>
    ''' Deletes a document with no entity reference, so the reference step is skipped.
    ''' </summary>
    Public Shared Function gbDeleteDocument(oClientInfo As ClientInfo, _
                                   lDocumentID As Integer) As Boolean
        Return gbDeleteDocument(oClientInfo, lDocumentID, 0, 0)
    End Function


    Public Shared Function gbDeleteDocument(oClientInfo As ClientInfo, _
                                   lDocumentID As Integer, ByVal lEntityID As Integer, ByVal lRefType As Integer) As Boolean
        Return gbDeleteDocument(oClientInfo, lDocumentID, lEntityID, lRefType, False)
    End Function


    ''' <summary>
    ''' Deletes a document with its file or binary data and its rows. When lRefType is non-zero only
    ''' that reference goes first, and the document itself is kept while any other reference
    ''' remains. Returns True after a successful commit, False on a refused permission or failed
    ''' reference removal; exceptions roll back and are rethrown.
    ''' </summary>
    Public Shared Function gbDeleteDocument(oClientInfo As ClientInfo, _
                                    lDocumentID As Integer, ByVal lEntityID As Integer, ByVal lRefType As Integer, _
                                 ByVal bOverwritePermissionCheck As Boolean) As Boolean

        Dim sDocPath As String = String.Empty

        Try
            oClientInfo.oDataConn.gbBeginTrans(oClientInfo)

            If lRefType <> 0 Then
                ' Reference removal checks the change permission unless overridden; a refusal
                ' leaves its message in oErrors and rolls back.
                If Not gbDeleteDocumentRef(oClientInfo, lDocumentID, lEntityID, lRefType, False, bOverwritePermissionCheck) Then
                    oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
                    Exit Function
                End If
                ' Still referenced elsewhere: only this reference is dropped, and the result is
                ' that of the commit.
                If gbDBExists(oClientInfo, "DocumentID", "tdDocumentReferences", "DocumentID=" & lDocumentID, DBUseObjects) Then
                    gbDeleteDocument = oClientInfo.oDataConn.gbCommitTrans(oClientInfo)
                    Exit Function
                End If
            End If

            If Not gbCheckDocIsPrivate(oClientInfo, lDocumentID) Then
                ' Link documents own no stored file, so nothing is deleted from disk for them.
                If gbCheckDocIsLink(oClientInfo, lDocumentID) Then

                Else

                    'Document aus dem Dateisystem löschen.....
                    sDocPath = gsGetDBValue(oClientInfo, "DocumentPath", "tdDocuments", _
                            "DocumentID = " & lDocumentID, "", DBUseObjects)


                    If sDocPath <> "" Then

                        ' Stored web path is turned into a file path under the client's document
                        ' folder and database name, e.g. "a.pdf" becomes sDocPath & "\" & db &
                        ' "\a.pdf".
                        sDocPath = Replace(sDocPath, "/", "\")

                        sDocPath = oClientInfo.sDocPath & "\" & oClientInfo.oClientProperties.sCurrentDatabase(True) & _
                                                "\" & sDocPath

                        ' Failures deleting the file are ignored so the database rows are still
                        ' removed.
                        Try
                            FileObjects.FileSystem.DeleteFile(sDocPath, True)
                        Catch ex As Exception
                            'Datei wurde wohl schon verschoben oder gelöscht
                        End Try
                    End If

                End If

            Else
                'Ist eine Berechtigung da?
                If bOverwritePermissionCheck OrElse DocPermissions.gbCheckDocPermission(oClientInfo, lDocumentID, DocPermissions.AccessRightsEnum.PermAll, "") Then
                    ' Private documents keep their content in binary storage, removed here after
                    ' the permission check or override.
                    DocStorage.gbDeleteBinaryData(oClientInfo, lDocumentID, False)
                Else
                    ' Permission refused: rollback, translated message in oErrors, False to the
                    ' caller.
                    oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)

                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Sie haben keine Berechtigung, dieses Dokument zu löschen."))
                    Return False
                End If

            End If

            ' Dependent rows go before the document row; catalog columns pointing to the document
            ' are reset to 0 rather than deleted.
            DataMethods2.glDBDelete(oClientInfo, "tdWebShopProductDocuments", _
                        "DocumentID=" & lDocumentID)
            DataMethods2.glDBDelete(oClientInfo, "tdDocumentReferences", _
                         "DocumentID=" & lDocumentID)
            DataMethods2.glDBDelete(oClientInfo, "tdDocuments", _
                          "DocumentID=" & lDocumentID)

            'Falls Fremdschlüssel in einer anderen Tabelle benötigt wird
            DataMethods2.glDBUpdate(oClientInfo, "tdProductCatalogs", _
                                    "DocumentIDLarge=0", "DocumentIDLarge=" & lDocumentID)

            DataMethods2.glDBUpdate(oClientInfo, "tdProductCatalogs", _
                                    "DocumentIDSmall=0", "DocumentIDSmall=" & lDocumentID)


            ' After-event is raised only after a successful commit; a failed commit leaves the
            ' default False.
            If oClientInfo.oDataConn.gbCommitTrans(oClientInfo) Then

                Dim oParam As New Tools.DynamicObject
                oParam.Prop("DocumentID") = lDocumentID
                oParam.Prop("EntityID") = lEntityID
                oParam.Prop("RefType") = lRefType
                SysEvents.gbRaiseAfterEventObject(oClientInfo, "Document", "Delete", gsCStr(lDocumentID), oParam)
                Return True
            End If
        Catch
            oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
            gbDeleteDocument = False
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Shorter gbDeleteDocumentRef overloads forward with bOnlyReference and the permission
    ''' override set to False.
    ''' </summary>
    Public Shared Function gbDeleteDocumentRef(oClientInfo As ClientInfo, lDocumentID As Integer, ByVal lEntityID As Integer, ByVal lRefType As Integer) As Boolean
        Return gbDeleteDocumentRef(oClientInfo, lDocumentID, lEntityID, lRefType, False, False)
    End Function


    Public Shared Function gbDeleteDocumentRef(oClientInfo As ClientInfo, _
                                       lDocumentID As Integer, ByVal lEntityID As Integer, ByVal lRefType As Integer, ByVal bOnlyReference As Boolean) As Boolean
        Return gbDeleteDocumentRef(oClientInfo, lDocumentID, lEntityID, lRefType, bOnlyReference, False)
    End Function


    ''' <summary>
    ''' Removes one document-to-entity reference and, unless only the reference is wanted, the rows
    ''' that the reference type lists for that entity. Returns True also when nothing matched or a
    ''' handler vetoed the delete; False only when the permission check fails.
    ''' </summary>
    Public Shared Function gbDeleteDocumentRef(oClientInfo As ClientInfo, _
                                       lDocumentID As Integer, ByVal lEntityID As Integer, ByVal lRefType As Integer, _
                                         ByVal bOnlyReference As Boolean, ByVal bOverwritePermissionCheck As Boolean) As Boolean

        Dim sSQL As String
        Dim vDelRes As Boolean
        Dim sRefToDelete As String
        Dim saRefToDelete() As String
        Dim lRefCounter As Integer

        'Referenzlink löschen
        If lRefType = 0 Then
            ' Reference type 0 means there is nothing to remove and counts as success.
            gbDeleteDocumentRef = True
            Exit Function
        End If

        ' Change permission (PermAll) is required unless the caller overrides the check; the
        ' refusal message goes to oErrors.
        If Not bOverwritePermissionCheck Then
            If Not DocPermissions.gbCheckDocPermission(oClientInfo, lDocumentID, DocPermissions.AccessRightsEnum.PermAll, "") Then
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Für diese Aktion wird das Änderungsrecht auf das Dokument benötigt."))
                Return False
            End If
        End If

        Dim oParam As New Tools.DynamicObject
        oParam.Prop("DocumentID") = lDocumentID
        oParam.Prop("EntityID") = lEntityID
        oParam.Prop("RefType") = lRefType
        oParam.Prop("OnlyReference") = bOnlyReference
        ' Before-event handlers may set NoDelete to skip the whole removal while still reporting
        ' success, or change OnlyReference.
        SysEvents.gbRaiseBeforeEventObject(oClientInfo, "DocumentRef", "Delete", gsCStr(lDocumentID), oParam)
        If oParam.bProp("NoDelete", False) Then
            Return True
        End If
        ' Handler's value replaces the caller's; an absent property reads as False.
        bOnlyReference = oParam.bProp("OnlyReference", False)

        ' Placeholders $1 to $3 are replaced by the integer values as text.
        sSQL = "DELETE tdDocumentReferences WHERE DocumentID=$1 AND ReferenceID=$2 AND TypeID=$3"


        sSQL = Replace(sSQL, "$1", lDocumentID)
        sSQL = Replace(sSQL, "$2", lEntityID)
        sSQL = Replace(sSQL, "$3", lRefType)

        vDelRes = DataMethods2.glDBExecute(oClientInfo, sSQL) > 0

        If bOnlyReference Then
            gbDeleteDocumentRef = True
            Exit Function
        End If

        'Jetzt kommt noch die Löschroutine für die referenzierte Tabelle......!!!
        Dim bDeleteRefResult As Boolean = True
        ' RefToDelete of the reference type lists further tables separated by ";"; empty means
        ' only the reference row is removed.
        sRefToDelete = gsGetDBValue(oClientInfo, "RefToDelete", "tsDocumentReferenceTypes", "TypeID=" & lRefType, "", DBUseObjects)

        If sRefToDelete = "" Then bDeleteRefResult = False

        If bDeleteRefResult Then

            Dim sEntityName As String
            Dim sDBIndexField As String

            ' Entity's key column comes from tsEntities through the entity name of the reference
            ' type, read from the system data source.
            sEntityName = gsGetDBValue(oClientInfo, "EntityName", "tsDocumentReferenceTypes", "TypeID=" & lRefType, "", DBUseObjects)
            sDBIndexField = gsGetDBValue(oClientInfo, "DBIndexField",
                                     "tsEntities", "EntityName=" & gsStr2Sql(sEntityName), "", wfDataSourceSystem)

            ' One DELETE per listed table, e.g. "tA;tB" yields two statements, each matching
            ' DocumentID and the entity key column.
            saRefToDelete = Split(sRefToDelete, ";")
            For lRefCounter = 0 To UBound(saRefToDelete)
                sSQL = "DELETE " & saRefToDelete(lRefCounter) & " WHERE DocumentID=$1 AND " & sDBIndexField & "=$2 "
                sSQL = Replace(sSQL, "$1", lDocumentID)
                sSQL = Replace(sSQL, "$2", lEntityID)

                vDelRes = DataMethods2.glDBExecute(oClientInfo, sSQL) > 0
            Next
        End If

        ' Fresh parameter object for the after-event, carrying the OnlyReference value actually
        ' used.
        oParam = New Tools.DynamicObject
        oParam.Prop("DocumentID") = lDocumentID
        oParam.Prop("EntityID") = lEntityID
        oParam.Prop("RefType") = lRefType
        oParam.Prop("OnlyReference") = bOnlyReference
        SysEvents.gbRaiseAfterEventObject(oClientInfo, "DocumentRef", "Delete", gsCStr(lDocumentID), oParam)

        gbDeleteDocumentRef = True
    End Function


    ''' <summary>
    ''' Stored path prefixed with the encrypted current database name, e.g. enc &amp; "/a.pdf".
    ''' </summary>
    Public Shared Function gsGetDocumentPath(oClientInfo As ClientInfo, _
                               lDocumentID As Integer) As String

        Dim sDatabasePath As String

        gsGetDocumentPath = gsGetDBValue(oClientInfo, "DocumentPath", "tdDocuments", _
        "DocumentID=" & lDocumentID, "", DBUseObjects)

        sDatabasePath = oClientInfo.oClientProperties.sCurrentDatabase(False)

        sDatabasePath = gsEncryptString(sDatabasePath)

        gsGetDocumentPath = sDatabasePath & "/" & gsGetDocumentPath

        Exit Function

    End Function


    Public Shared Function gbCheckDocIsPrivate(oClientInfo As ClientInfo, _
                                     lDocumentID As Integer) As Boolean

        Dim lPrivateDocID As Integer

        ' A missing document reads as 0 and counts as not private.
        lPrivateDocID = glGetDBValue(oClientInfo, "PrivateDocID", "tdDocuments", _
                    "DocumentID=" & lDocumentID, 0, DBUseObjects)

        ' 2007-03-20 auch Verknüpfungen behandeln (zB. Bild)
        If (lPrivateDocID <> 0) And (lPrivateDocID <> -1) Then
            ' Any PrivateDocID other than 0 or -1 marks binary-stored content, so -1 is treated
            ' like 0.
            gbCheckDocIsPrivate = True
        Else
            gbCheckDocIsPrivate = False
        End If

    End Function


    ''' <summary>
    ''' True when SystemDoc is non-zero; a missing row reads as 0.
    ''' </summary>
    Public Shared Function gbCheckDocIsSystem(oClientInfo As ClientInfo, _
                                     lDocumentID As Integer) As Boolean

        Dim lSystemDoc As Integer

        lSystemDoc = glGetDBValue(oClientInfo, "SystemDoc", "tdDocuments", _
                    "DocumentID=" & lDocumentID, 0, DBUseObjects)

        If lSystemDoc <> 0 Then
            gbCheckDocIsSystem = True
        Else
            gbCheckDocIsSystem = False
        End If
    End Function


    ''' <summary>
    ''' Deletes a system document's reference and document rows without a transaction, without
    ''' touching files or binary data, then raises "Document"/"DeleteSys". Ordinary documents are
    ''' left alone and give False.
    ''' </summary>
    Public Shared Function gbDeleteSysDocument(oClientInfo As ClientInfo, lDocID As Integer) As Boolean

        Dim bDeleteOK As Boolean = False

        'Nur wenn das Dokument auch ein SysDoc ist
        If gbCheckDocIsSystem(oClientInfo, lDocID) Then
            DataMethods2.glDBDelete(oClientInfo, "tdDocumentReferences", _
                       "DocumentID=" & lDocID)
            DataMethods2.glDBDelete(oClientInfo, "tdDocuments", _
                      "DocumentID=" & lDocID)

            SysEvents.gbRaiseAfterEvent(oClientInfo, "Document", "DeleteSys", gsCStr(lDocID))

            bDeleteOK = True
        End If

        Return bDeleteOK

    End Function


    ''' <summary>
    ''' Marks a document as system document (SystemDoc=-1) when the user holds PermAll on it; False
    ''' otherwise.
    ''' </summary>
    Public Shared Function gbConvert2SysDoc(oClientInfo As ClientInfo, lDocID As Integer) As Boolean

        Dim bReturn As Boolean = False

        'Ist eine Berechtigung da?
        If DocPermissions.gbCheckDocPermission(oClientInfo, lDocID, DocPermissions.AccessRightsEnum.PermAll, "") Then
            DataMethods2.glDBUpdate(oClientInfo, "tdDocuments", "SystemDoc=-1", "DocumentID=" & lDocID)
            bReturn = True
        End If

        Return bReturn

    End Function


    ''' <summary>
    ''' Clears the system flag (SystemDoc=0) under the same PermAll check.
    ''' </summary>
    Public Shared Function gbConvert2Doc(oClientInfo As ClientInfo, lDocID As Integer) As Boolean

        Dim bReturn As Boolean = False

        If DocPermissions.gbCheckDocPermission(oClientInfo, lDocID, DocPermissions.AccessRightsEnum.PermAll, "") Then
            DataMethods2.glDBUpdate(oClientInfo, "tdDocuments", "SystemDoc=0", "DocumentID=" & lDocID)
            bReturn = True
        End If

        Return bReturn
    End Function

    ''' <summary>
    ''' Size in whole KB, rounded up. A before-event handler may answer with ReturnSize and
    ''' DocumentSize; link documents give 0; private documents read SizeKb from tdDocumentBinary;
    ''' others measure the file on disk.
    ''' </summary>
    Public Shared Function glGetDocumentSize(oClientInfo As ClientInfo, _
                                   lDocumentID As Integer, ByVal lPrivateDocID As Integer) As Integer
        Dim sSize As String
        Dim lSize As Integer = 0

        Dim sPath As String

        Dim sFile As String

        ' Values below 1 are replaced by the stored PrivateDocID.
        If lPrivateDocID < 1 Then
            lPrivateDocID = glGetDBValue(oClientInfo, "PrivateDocID", "tdDocuments", _
                                             "DocumentID=" & lDocumentID, 0, DBUseObjects)

        End If
        'Eventauslesen
        Dim oParfile As New dorrador.Sys.Tools.DynamicObject

        oParfile.Prop("DocumentID") = lDocumentID
        oParfile.Prop("PrivateDocID") = lPrivateDocID

        SysEvents.gbRaiseBeforeEventObject(oClientInfo, "Documents", "GetDocumentSize", "", oParfile)
        ' Handler-supplied size is returned as is, skipping all checks below.
        If oParfile.bProp("ReturnSize", False) Then
            Return oParfile.lProp("DocumentSize", 0)
        End If
        'Doklinks liefern die Dokumentgröße nicht zurück!!
        If gbCheckDocIsLink(oClientInfo, lDocumentID) Then
            Return 0
        End If

        If lPrivateDocID > 0 Then
            'In TDDocumentBinary suchen.....
            'Falls der Documenttabledata-Server aktiviert ist

            If Not DocStorage.gbCheckAndCreateDocumentsDB(oClientInfo) Then
                ' Binary documents database unavailable: size 0.
                Return 0
            End If

            ' Binary row is keyed by the private ID, not the DocumentID.
            sSize = gsGetDBValue(oClientInfo, "SizeKb", "tdDocumentBinary", "DocumentID=" & lPrivateDocID, "", wfDataSourceDocuments)

            If InStr(1, sSize, ".", False) > 0 Then
                ' A decimal size rounds up by cutting at the dot and adding one, e.g. "12.3" gives
                ' 13; "12" stays 12.
                lSize = glCInt(Left(sSize, InStr(1, sSize, ".", False) - 1)) + 1
            Else
                lSize = glCInt(sSize)
            End If

        Else
            ' Same folder layout gbDeleteDocument uses: document root, then database name.
            sPath = oClientInfo.sDocPath & "\" & oClientInfo.oClientProperties.sCurrentDatabase(True)

            sFile = gsGetDBValue(oClientInfo, "DocumentPath", "tdDocuments", "DocumentID=" & lDocumentID, "", DBUseObjects)

            Try


                Dim result As System.IO.DirectoryInfo
                Dim files() As System.IO.FileInfo
                Dim OneFile As System.IO.FileInfo

                result = New System.IO.DirectoryInfo(sPath)

                ' Stored name is used as the search pattern, and only an exact case-insensitive
                ' name match is measured.
                files = result.GetFiles(sFile)

                For Each OneFile In files
                    If OneFile.Name.ToLower = sFile.ToLower Then
                        lSize = glCInt(OneFile.Length \ 1024)
                        ' Remainder above one byte adds a KB, e.g. 2050 bytes gives 2 + 1 = 3; a
                        ' remainder of exactly one byte does not.
                        If (OneFile.Length Mod 1024) > 1 Then
                            lSize = lSize + 1
                        End If
                    End If

                Next
            Catch ex As Exception
                ' Any file system error reports 0.
                lSize = 0
            End Try

        End If
        Return lSize


    End Function 'glGetDocumentSize


    ''' <summary>
    ''' Returns the last "/" segment of a path, e.g. "a/b/c.pdf" gives "c.pdf"; "" stays "".
    ''' Backslashes are not split.
    ''' </summary>
    Private Shared Function msRemovePathPrefix(sPath As String) As String

        Dim saSplittedPath() As String


        msRemovePathPrefix = ""

        If sPath <> "" Then

            saSplittedPath = Split(sPath, "/")

            msRemovePathPrefix = saSplittedPath(UBound(saSplittedPath))

        End If
    End Function 'msRemovePathPrefix

#Region "ProviderCode"

    'Interface-Methode ISysEvents(Event)
    Private Sub ISysEvents_OnAfter(oClientInfo As ClientInfo, sPublisher As String, sEventName As String, sParams As String, ByRef bError As Boolean, ByRef sMsg As String) Implements Main.ISysEvents.OnAfter

    End Sub

    'Interface-Methode ISysEvents(Event)
    Private Sub ISysEvents_OnBefore(oClientInfo As ClientInfo, sPublisher As String, sEventName As String, sParams As String, ByRef bCancel As Boolean, ByRef sMsg As String) Implements Main.ISysEvents.OnBefore

        ' Any before-event this class receives, whatever publisher or name, deletes the document
        ' whose ID is in sParams, and cancels the event when the delete fails; CInt throws for a
        ' non-numeric sParams.
        bCancel = Not gbDeleteDocument(oClientInfo, CInt(sParams), 0, 0)
        If bCancel Then
            ' Cancel reason is the error text gathered in oErrors, e.g. the missing-permission
            ' message.
            sMsg = oClientInfo.oErrors.sErrText()
        End If
    End Sub

    'Interface-Methode ISysEvents(Event)
    Private Sub ISysEvents_OnInfo(oClientInfo As ClientInfo, sPublisher As String, sEventName As String, sParams As String, ByRef sMsg As String) Implements Main.ISysEvents.OnInfo

    End Sub

#End Region

    ''' <summary>The document flagged as main picture of a reference (tdDocumentReferences.IsMainPicture), 0 if none.</summary>
    Public Shared Function glGetMainPicture(oClientInfo As ClientInfo, ByVal lReferenceID As Integer, ByVal lRefType As Integer) As Integer
        Dim oParams As New QueryParams()
        oParams.AddParam("ReferenceID", lReferenceID)
        oParams.AddParam("TypeID", lRefType)
        ' -1 is the stored true value for IsMainPicture, the same convention as SystemDoc=-1; the
        ' default 0 comes back when no reference is flagged.
        Return glGetDBValuePQ(oClientInfo, "DocumentID", "tdDocumentReferences", "ReferenceID=@ReferenceID AND TypeID=@TypeID AND IsMainPicture=-1", oParams, 0, DBUseObjects)
    End Function

    ''' <summary>True for a document shown as an image, by the rule gsGetDocumentLink tags it: an image content type or a type shown as HTML.</summary>
    Public Shared Function gbStatAttributIsImage(oClientInfo As ClientInfo, ByVal lDocumentID As Integer) As Boolean
        Dim oRs As Recordset = grsGetDBRecordsetPQ(oClientInfo, "DocumentTypeDesc,DocumentType", "tdDocuments", "DocumentID=@DocumentID", New QueryParams("DocumentID", lDocumentID.ToString()), "", "", DBUseObjects)
        ' Missing document is not an image, without querying the type table.
        If oRs.EOF Then Return False
        ' OrElse means tsDocumentTypes is queried only when the content type does not contain
        ' "image".
        Return InStr(1, oRs.Fields("DocumentTypeDesc").sValue, "image") > 0 OrElse gbGetDBValuePQ(oClientInfo, "ShowAsHTML", "tsDocumentTypes", "DocumentTypeID=@DocumentTypeID", New QueryParams("DocumentTypeID", oRs.Item("DocumentType").sValue), False, DBUseObjects)
    End Function

End Class
