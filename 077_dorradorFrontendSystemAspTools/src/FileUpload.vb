Imports dorrador.Sys.Tools
Imports System.Configuration
Imports System.Web.Configuration
Imports System.Collections.Generic

''' <summary>
''' Stores uploaded files either as binary records in the database (private uploads) or on disk
''' under a web path, and sanitises the file names and extensions used for them.
''' </summary>
Public Class FileUpload
	''' <summary>
	''' Anhangsdatei hochladen
	''' </summary>
	Public Shared Function glAddFile(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sWebPath As String, ByVal oRequest As System.Web.HttpRequest, ByRef sFileName As String, ByRef sContentType As String, ByVal sXMLParam As String, Optional ByVal bPrivate As Boolean = False, Optional ByVal lDMSID As Integer = 0, Optional ByVal lFileID As Integer = 0) As Integer
		' Overload that never forces the original file name. The client value checked in the main
		' overload can still force it.
		Return glAddFile(oClientInfo, sWebPath, oRequest, sFileName, sContentType, sXMLParam, bPrivate, lDMSID, lFileID, False)
	End Function
	Public Shared Function glAddFile(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sWebPath As String, ByVal oRequest As System.Web.HttpRequest, ByRef sFileName As String, ByRef sContentType As String, ByVal sXMLParam As String, ByVal bPrivate As Boolean, ByVal lDMSID As Integer, ByVal lFileID As Integer, ByVal bOrigFile As Boolean) As Integer
		Dim lID As Integer
		Dim Daten() As Byte
		Dim lSize As Integer
		Dim lNewID As Integer
		Dim oDefaults As New dorrador.Sys.Tools.DynamicObject
		Dim sPath As String
		Dim sDatabase As String

		' Dateiname vom Client
		If oRequest.Files.Count = 0 OrElse oRequest.Files(lFileID).FileName = "" Then
			' Leaving here returns 0, with sFileName and sContentType unchanged, when the request
			' has no files or the selected file has no name.
			Exit Function
		End If
		sDatabase = oClientInfo.oClientProperties.sCurrentDatabase(False)
		sFileName = dorrador.Sys.FileObjects.FileSystem.GetFileName(oRequest.Files(lFileID).FileName)
		sContentType = oRequest.Files(lFileID).ContentType

		' A client value of -1 for "DocumentUploadKeepOrigFile" keeps the client's file name, so
		' gsEncodeFileName is skipped.
		If dorrador.Sys.Data.ClientValues.glGetClientValue(oClientInfo, "DocumentUploadKeepOrigFile", 0) = -1 Then
			bOrigFile = True
		End If
		If Not bOrigFile Then
			sFileName = gsEncodeFileName(sFileName, bPrivate)
		End If

		' These values are handed to the "Document"/"Upload" before-event. A handler can read the
		' posted file and write back DMSDocumentID, PrivateDocID, ChangeFileName and FileName.
		oDefaults.Prop("FileName") = sFileName
		oDefaults.Prop("PostedFile") = oRequest.Files(lFileID)
		oDefaults.Prop("DocumentID") = -1
		oDefaults.Prop("DMSID") = lDMSID
		oDefaults.Prop("Private") = bPrivate

		'Datei ist noch nicht gespeichert, theoretisch kann die Erweiterung auch beim Event vorgenommen werden.
		If Not dorrador.Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "Document", "Upload", sFileName, oDefaults) Then
			' A handler that returns False has taken over the upload. The caller then receives the
			' handler's PrivateDocID (0 if none is set), and sFileName gets ";" plus the
			' unencrypted database name.
			sFileName &= ";" & sDatabase
			dorrador.Sys.Data.ClientValues.gbSetClientValue(oClientInfo, "LastDMSDocumentID", oDefaults.sProp("DMSDocumentID", ""))
			lID = oDefaults.lProp("PrivateDocID", 0)
			Return lID
		End If

		If oDefaults.bProp("ChangeFileName", False) Then
			sFileName = oDefaults.sProp("FileName", "")
		End If

		' From here on, the database name is encrypted. It replaces "$1$" in the target path and
		' is the value appended after ";" to sFileName.
		sDatabase = dorrador.Sys.Tools.StringFunctions.gsEncryptString(sDatabase)
		sWebPath = dorrador.Sys.Tools.StringFunctions.Replace(sWebPath, "$1$", sDatabase, True)

		'Ist der Pfad vorhanden?
		sPath = sWebPath
		' Creates every missing folder of the target path before anything is written.
		mCreatePath(sPath)

		' Hochgeladene Datei einfügen in DB
		If bPrivate Then
			' Private uploads are read fully into memory and stored in the database. The new
			' record ID is returned instead of a file being saved to disk.
			sWebPath &= sFileName
			sFileName &= ";" & sDatabase
			lSize = CInt(oRequest.Files(lFileID).InputStream.Length)
			ReDim Daten(0 To lSize - 1)
			oRequest.Files(lFileID).InputStream.Read(Daten, 0, lSize)

			' A SubDir query value of "ImportMailCertificate" sends the bytes to the certificate
			' store instead of the general binary store.
			If oRequest.QueryString.Item("SubDir") = "ImportMailCertificate" Then
				lNewID = dorrador.Sys.Email.MailCertificates.glAddCert(oClientInfo, Daten)
			Else
				lNewID = mlAddBinaryToDB(oClientInfo, Daten)
			End If

			lID = lNewID
		Else
			Dim sShortName As String = ""
			' sShortName is the text before the first dot. With an encoded name such as
			' "report_v2.pdf", it is "report_v2".
			If dorrador.Sys.Tools.StringFunctions.InStr(-1, sFileName, ".", True) > 0 Then
				Dim asFileNameParts() As String = dorrador.Sys.Tools.StringFunctions.Split(sFileName, ".")
				sShortName = asFileNameParts(0)
			Else
				sShortName = sFileName
			End If
			' Listed server-side extensions come back with ".htm" appended. For example, "x.aspx"
			' yields ".aspx.htm", so the saved file cannot keep the original extension.
			Dim Extension As String = gsGetFilenameExtension(sFileName)
			Dim iIndex As Integer
			Dim sFilenameOnly As String
			If bOrigFile Then											'Fall Originaldateiname
				' The original name is kept, apart from the ".htm" suffix for listed extensions,
				' and an existing file with that name is overwritten.
				gCheckFilenameExtension(sFileName)
				sWebPath &= sFileName
				If dorrador.Sys.FileObjects.FileSystem.FileExists(sWebPath) Then
					dorrador.Sys.FileObjects.FileSystem.DeleteFile(sWebPath, True)
				End If
			Else
				' A target folder ending in "\webshop\" (compared case-insensitively) overwrites
				' an existing file of the same name instead of numbering it.
				If dorrador.Sys.Tools.StringFunctions.LCase(dorrador.Sys.Tools.StringFunctions.Right(sWebPath, 9)) = "\webshop\" Then						'Fall Webshop
					sFilenameOnly = sShortName & Extension

					sFileName = sFilenameOnly
					sWebPath &= sFileName
					If dorrador.Sys.FileObjects.FileSystem.FileExists(sWebPath) Then
						dorrador.Sys.FileObjects.FileSystem.DeleteFile(sWebPath, True)
					End If
				Else												'Fall Anhang
					sShortName = dorrador.Sys.Tools.StringFunctions.Replace(sShortName, "+", "_", True)
					sShortName = dorrador.Sys.Tools.StringFunctions.Replace(sShortName, "#", "_", True)
					sFilenameOnly = sShortName & Extension
					' Attachments never overwrite. If "a.pdf" exists, the name "a_1.pdf" is tried,
					' then "a_2.pdf", until a free name is found.
					Do While dorrador.Sys.FileObjects.FileSystem.FileExists(sWebPath & sFilenameOnly)
						iIndex += 1
						sFilenameOnly = sShortName & "_" & iIndex & Extension
					Loop
					sFileName = sFilenameOnly
					sWebPath &= sFileName
				End If

			End If

			' sFileName returns to the caller as "name;encrypted database", and -1 signals that
			' the file went to disk rather than to the database.
			sFileName &= ";" & sDatabase
			oRequest.Files(lFileID).SaveAs(sWebPath)
			lID = -1
		End If

		Return lID

	End Function
	Public Shared Function glGetMaxUploadSize(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo) As Integer
		Dim lMaxRequestLength As Integer
		' The configured httpRuntime maxRequestLength is in kilobytes and is multiplied by 1000 to
		' give an approximate byte count. Without the section the result is 40,000 × 1000.
		lMaxRequestLength = 40000

		Try
			Dim httpRuntimeSec As HttpRuntimeSection = CType(ConfigurationManager.GetSection("system.web/httpRuntime"), HttpRuntimeSection)
			If httpRuntimeSec IsNot Nothing Then
				lMaxRequestLength = httpRuntimeSec.MaxRequestLength
			End If
			lMaxRequestLength = lMaxRequestLength * 1000
		Catch
			' Any exception gives 40,000,000. This includes the Integer overflow raised when
			' maxRequestLength × 1000 exceeds Integer.MaxValue.
			lMaxRequestLength = 40000000
		End Try
		Return lMaxRequestLength
	End Function
	Public Shared Function glGetMaxUploadSizeASLong(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo) As Long
		Dim lMaxRequestLength As Long
		lMaxRequestLength = 40000

		Try
			Dim httpRuntimeSec As HttpRuntimeSection = CType(ConfigurationManager.GetSection("system.web/httpRuntime"), HttpRuntimeSection)
			If httpRuntimeSec IsNot Nothing Then
				lMaxRequestLength = httpRuntimeSec.MaxRequestLength
			End If
			' Same calculation as glGetMaxUploadSize but in Long, so large configured limits are
			' returned without overflowing.
			lMaxRequestLength = lMaxRequestLength * 1000
		Catch
			lMaxRequestLength = 40000000
		End Try
		Return lMaxRequestLength
	End Function

	''' <summary>
	''' Binärdaten in der Datenbank speichern
	''' </summary>
	Private Shared Function mlAddBinaryToDB(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByRef alBuffer() As Byte) As Integer
		Return (dorrador.Sys.Document.DocStorage.glStoreBinary(oClientInfo, alBuffer, ""))
	End Function
	''' <summary>
	''' Fehlenden Pfad anlegen
	''' </summary>
	Private Shared Sub mCreatePath(ByVal sPath As String)
		Dim sCheckPath As String = ""
		Dim i As Integer
		Dim lStart As Integer

		Try
			' The first attempt creates the whole path in one call, and errors are ignored. Only
			' an already existing folder ends the method here; in every other case the folders are
			' then checked one level at a time.
			If Not dorrador.Sys.FileObjects.FileSystem.FolderExists(sPath) Then
				dorrador.Sys.FileObjects.FileSystem.CreateFolder(sPath)
			Else
				Exit Sub
			End If
		Catch
		End Try

		' For a UNC path such as "\\srv\share\a\", splitting gives "", "", "srv", "share", "a",
		' "". The walk therefore starts at index 3 with "\\srv" as prefix, so "\\srv" itself is
		' never created.
		Dim sFolderArray() As String = dorrador.Sys.Tools.StringFunctions.Split(sPath, "\")
		If dorrador.Sys.Tools.StringFunctions.Left(sPath, 2) = "\\" Then
			If dorrador.Sys.Tools.BasicFunctions.UBound(sFolderArray) < 2 Then Exit Sub
			sCheckPath = "\\" & sFolderArray(2)
			lStart = 3
		End If
		' Each pass extends the path by one segment. For example, "C:\a\b\" checks "C:", "C:\a",
		' "C:\a\b" and "C:\a\b\", creating whichever is missing.
		For i = lStart To dorrador.Sys.Tools.BasicFunctions.UBound(sFolderArray)
			If sCheckPath <> "" Then
				sCheckPath &= "\"
			End If
			sCheckPath &= sFolderArray(i)
			If sCheckPath <> "" Then
				If Not dorrador.Sys.FileObjects.FileSystem.FolderExists(sCheckPath) Then
					dorrador.Sys.FileObjects.FileSystem.CreateFolder(sCheckPath)
				End If
			End If
		Next

	End Sub

	''' <summary>
	''' Liste der Dateiendungen, die beim Versenden
	''' eventl. vom Mailserver gelöscht  werden
	''' </summary>
	Private Shared Function moGetBadFilenameExtensions() As List(Of String)
		Dim oList As New List(Of String)
		oList.Add(".asp")
		oList.Add(".aspx")
		oList.Add(".asm")
		oList.Add(".asmx")
		oList.Add(".ash")
		oList.Add(".ashx")
		oList.Add(".asc")
		oList.Add(".ascx")
		oList.Add(".config")
		Return oList
	End Function


	''' <summary>
	''' Dateiendung holen
	''' </summary>
	Public Shared Function gsGetFilenameExtension(ByVal sFileName As String) As String
		' An unparsable file name yields an empty extension. The match against the list ignores
		' case, but the returned extension keeps its original case.
		Dim oBadExtensions As List(Of String) = moGetBadFilenameExtensions()
		Dim oFileInfo As System.IO.FileInfo
		Try
			oFileInfo = New System.IO.FileInfo(sFileName)
		Catch localError As Exception
			Return String.Empty
		End Try

		If oBadExtensions.Contains(oFileInfo.Extension.ToLower) Then
			Return oFileInfo.Extension & ".htm"
		Else
			Return oFileInfo.Extension
		End If
	End Function

	''' <summary>
	''' Dateiendung korrigieren
	''' </summary>
	Public Shared Sub gCheckFilenameExtension(ByRef sFileName As String)
		Dim oBadExtensions As List(Of String) = moGetBadFilenameExtensions()
		Dim oFileInfo As System.IO.FileInfo
		Try
			oFileInfo = New System.IO.FileInfo(sFileName)
		Catch localError As Exception
			Exit Sub
		End Try
		' Same list check as gsGetFilenameExtension, but the suffix is appended to the whole name
		' in place.
		If oBadExtensions.Contains(oFileInfo.Extension.ToLower) Then
			sFileName &= ".htm"
		End If
	End Sub

	''' <summary>
	''' sFileName - Encode-Routine
	''' </summary>
	Public Shared Function gsEncodeFileName(ByVal sFileName As String, ByVal bPrivate As Boolean) As String
		Dim asFileNameParts() As String
		Dim lCount As Integer
		Dim sNewFileName As String = ""

		If bPrivate Then
			' Private names only lose ";", because callers append ";" plus the database name to
			' sFileName and the separator must stay unique.
			sFileName = dorrador.Sys.Tools.StringFunctions.Replace(sFileName, ";", ",", True)
			Return sFileName
		End If
		' Every dot except the last becomes "_". For example, "Mein Bericht.v2.pdf" becomes "Mein
		' Bericht_v2.pdf", and the replacements below turn it into "Mein_Bericht_v2.pdf".
		If dorrador.Sys.Tools.StringFunctions.InStr(-1, sFileName, ".", True) > 0 Then
			asFileNameParts = dorrador.Sys.Tools.StringFunctions.Split(sFileName, ".")
			For lCount = 0 To dorrador.Sys.Tools.BasicFunctions.UBound(asFileNameParts) - 1
				If sNewFileName <> "" Then
					sNewFileName &= "_"
				End If
				sNewFileName &= asFileNameParts(lCount)
			Next
			sNewFileName &= "." & asFileNameParts(dorrador.Sys.Tools.BasicFunctions.UBound(asFileNameParts))
		Else
			sNewFileName = sFileName
		End If
		' Quotes are removed, and spaces, "%" and ":" become "_". German umlauts and "ß" are
		' transliterated, so the stored name uses only their ASCII forms.
		sNewFileName = dorrador.Sys.Tools.StringFunctions.Replace(sNewFileName, "'", "", True)
		sNewFileName = dorrador.Sys.Tools.StringFunctions.Replace(sNewFileName, " ", "_", True)
		sNewFileName = dorrador.Sys.Tools.StringFunctions.Replace(sNewFileName, ";", ",", True)
		sNewFileName = dorrador.Sys.Tools.StringFunctions.Replace(sNewFileName, "%", "_", True)
		sNewFileName = dorrador.Sys.Tools.StringFunctions.Replace(sNewFileName, ":", "_", True)
		sNewFileName = dorrador.Sys.Tools.StringFunctions.Replace(sNewFileName, "ä", "ae", True)
		sNewFileName = dorrador.Sys.Tools.StringFunctions.Replace(sNewFileName, "ü", "ue", True)
		sNewFileName = dorrador.Sys.Tools.StringFunctions.Replace(sNewFileName, "ö", "oe", True)
		sNewFileName = dorrador.Sys.Tools.StringFunctions.Replace(sNewFileName, "Ä", "Ae", True)
		sNewFileName = dorrador.Sys.Tools.StringFunctions.Replace(sNewFileName, "Ü", "Ue", True)
		sNewFileName = dorrador.Sys.Tools.StringFunctions.Replace(sNewFileName, "Ö", "Oe", True)
		sNewFileName = dorrador.Sys.Tools.StringFunctions.Replace(sNewFileName, "ß", "ss", True)

		Return sNewFileName
	End Function
	''' <summary>
	''' Feststellen, ob die MimeType-Angabe zu einer erlaubten
	''' Dateiendung gehört
	''' </summary>
	Public Shared Function gsUploadTypeAllowed(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sContentType As String) As String
		' An empty result means the upload is allowed. Any other result is a translated error
		' message for the user.
		Dim sAllowedContentTypes As String = dorrador.Sys.Main.GeneralProperties.gsGetGeneralPropertyMemo(oClientInfo, "FileUploadAllowedContentTypes", "")
		If sAllowedContentTypes = "" Then
			' Keine Typ-Beschränkung
			Return ""
		ElseIf sContentType = "" Then
			' When a type list is configured, an upload with no reported content type is rejected.
			Return dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Der Typ der Datei konnte nicht ermittelt werden.")
		ElseIf dorrador.Sys.Tools.StringFunctions.InStr(-1, sAllowedContentTypes, sContentType, False) < 1 Then
			' The test is a substring match against the configured text. For example, a list
			' "image/png;application/pdf" accepts "application/pdf"; any other type gets its name
			' inserted for "$1" in the message.
			Dim sError As String = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Dateien vom Typ $1 dürfen nicht hochgeladen werden.")
			sError = dorrador.Sys.Tools.StringFunctions.Replace(sError, "$1", sContentType, True)
			Return sError
		Else
			Return ""
		End If
	End Function

End Class
