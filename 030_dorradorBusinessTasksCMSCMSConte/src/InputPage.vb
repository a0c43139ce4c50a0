' Renders an input content item as an HTML INPUT element wrapped in permission markers.
' gsGetContent loads the field definition from tdCMSInputs, joined with its site-type field, and
' caches the recordset per content ID in an instance collection, so repeated calls on the same
' object skip the database. It then picks the initial value from properties held in
' oASPCMSInfo.oCMSInfos, from a fixed value or from a status value. Next it builds the name, type,
' size, format and script attributes and registers any script include with the page. Some paths
' write counters and flags back into oCMSInfos, so calls for one content ID depend on what earlier
' calls left there.
Option Explicit On 

Imports dorrador.FrontendApp.CMS.ASPCMS
Imports dorrador.Sys.Tools.BasicFunctions
Imports dorrador.BusinessTasks.CMS
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.FrontendApp.CMS.ASPCMS.ASPCMSInfo

''' -----------------------------------------------------------------
''' Class:	input.InputPage
''' 
''' Summary: Enthält Informationen zu einer Input-Page
''' -----------------------------------------------------------------
Public Class InputPage
    Implements CMSContentTypes.wfICMSContentTypes.ICMSContentTypeClass

    ''' <summary>
    ''' Holds recordsets keyed "Cache" plus the content ID for as long as this instance lives.
    ''' Entries are only ever added, so a changed definition is read only by a new instance.
    ''' </summary>
    Dim mcolCacheInput As New Sys.Tools.Collection

    Public Function gsGetContent(ByVal oInfo As Object, ByVal lContentID As Integer) As String Implements CMSContentTypes.wfICMSContentTypes.ICMSContentTypeClass.gsGetContent
        Dim oASPCMSInfo As ASPCMSInfo
        Dim sReturnValue As String = ""
        
        Dim sFieldName As String = ""
        Dim sMaxLength As String = ""
        Dim sFormatID As String = ""
        Dim sInputSize As String = ""
        Dim bPassword As Boolean
        Dim bHidden As Boolean
        Dim bFileUpload As Boolean

        Dim sValueField As String = ""
        Dim sTempValue As String = ""
        Dim sValue As String = ""
        Dim sTempName As String = ""
        Dim sFieldIndividualName As String = ""
        Dim sNameExtension As String = ""
        Dim sScriptInclude As String = ""
        Dim sScript As String = ""
        Dim sOriginalName As String = ""
        Dim lIndex As Integer

        Dim rsTemp As Sys.Data.Recordset
        Dim sLastFieldIndividualName As String = ""

        Dim sTabIndex As String = ""

        Try
            oASPCMSInfo = oInfo

            Try
                ' A missing key makes Item throw, and the catch treats that as a cache miss: it
                ' queries the database and stores the result. The first call per content ID
                ' therefore reads the database, and later calls reuse the stored recordset.
                rsTemp = mcolCacheInput.Item("Cache" & lContentID)
            Catch ex As Exception

                rsTemp = Sys.Data.DataMethods.grsGetDBRecordset(oASPCMSInfo.oClientInfo, _
                                                                "*", _
                                                                "tdCMSInputs left outer join tdCMSSiteTypeFields on tdCMSInputs.SiteTypeFieldID=tdCMSSiteTypeFields.SiteTypeFieldID", _
                                                                "ContentID=" & lContentID)
                mcolCacheInput.Add(rsTemp, "Cache" & lContentID)
            End Try

            ' Without a definition row, every value stays empty or False. The result is a text
            ' input with no ID, NAME or permission markers.
            If Not rsTemp.EOF Then
                bPassword = rsTemp.Fields("Password").bValue
                sFieldName = rsTemp.Fields("InternalName").sValue
                sMaxLength = rsTemp.Fields("MaxLength").sValue
                sFormatID = rsTemp.Fields("FormatID").sValue
                sInputSize = rsTemp.Fields("InputSize").sValue

                sValueField = rsTemp.Fields("ValueField").sValue
                sTempValue = rsTemp.Fields("ValueFix").sValue
                bHidden = rsTemp.Fields("Hidden").bValue

                sNameExtension = rsTemp.Fields("InternalNameExtensionStatus").sValue

                sFieldIndividualName = rsTemp.Fields("NameIndividual").sValue ' Name Individual

                sScript = rsTemp.Fields("Script").sValue
                sScriptInclude = rsTemp.Fields("ScriptInclude").sValue
                bFileUpload = rsTemp.Fields("FileUpload").bValue

                sTabIndex = rsTemp.Fields("TabIndex").sValue
            End If

            ' The fixed value is translated for the Value category before any other use, because
            ' it serves as the fallback in every value branch below.
            sTempValue = ASPCMSFunctions.gsTranslatePortal(oASPCMSInfo, sTempValue, lContentID, wfEnumTranslationCategory.Value)

            ' Keeps the untouched internal name for the permission markers, since sFieldName may
            ' be replaced by the individual name below.
            sOriginalName = sFieldName

            ' Evtl den Namen "berichtigen" wegen UEber-Wachung
            If sFieldIndividualName <> "" Then
                ' Name Individual
                If InStr(0, sFieldName, "@Internal@") > 0 Then
                    sFieldName = Replace(sFieldName, "@Internal@", sFieldIndividualName)
                Else
                    sFieldName = sFieldIndividualName
                End If
            End If

            Dim sTemp As Sys.Tools.FastString
            sTemp = New Sys.Tools.FastString

            ' Falls eine Value angegeben ist das Feld auffüllen
            If sValueField <> "" Then
                ' Fehler verhindern bei manueller Eingabe
                If InStr(0, sValueField, "@UserAttribute,1000@") > 0 Then sValueField = Replace(sValueField, "@UserAttribute,1000@", Mid(sFieldName, 9))

                If InStr(0, sValueField, "@UserAttribute,2010@") > 0 Then sValueField = Replace(sValueField, "@UserAttribute,2010@", Mid(sFieldName, 19))

                ' "@InternalName@" reads the property "Temp" plus the current field name, e.g.
                ' "TempStreet". If that property is missing, it uses the translated fixed value.
                If sValueField = "@InternalName@" Then
                    If oASPCMSInfo.oCMSInfos.bPropExists("Temp" & sFieldName) Then
                        sValue = oASPCMSInfo.oCMSInfos.sProp("Temp" & sFieldName, "")
                    Else
                        sValue = sTempValue
                    End If
                Else
                    ' Any other ValueField is taken as a property name wrapped in one delimiter
                    ' character on each side, which Mid strips off. For example, "@Email@" reads
                    ' property "Email" and falls back to the translated fixed value if it is
                    ' absent.
                    If oASPCMSInfo.oCMSInfos.bPropExists(Mid(sValueField, 2, Len(sValueField) - 2)) Then
                        sValue = oASPCMSInfo.oCMSInfos.sProp(Mid(sValueField, 2, Len(sValueField) - 2), "")
                    Else
                        sValue = sTempValue
                    End If
                End If
                ' A value holding several entries separated by "$;$" is handed out one entry per
                ' call. A counter in oCMSInfos, keyed "TEMP" plus the content ID, or "TEMPVALUES"
                ' plus the individual name when one is set, selects the entry and is then
                ' incremented. For "a$;$b", the first call gets "a", the second "b", and any later
                ' call an empty value.
                If InStr(1, sValue, "$;$") > 0 Then
                    Dim as1 As String()
                    as1 = Split(sValue, "$;$")
                    Dim sIndexName As String = "TEMP" & lContentID
                    If sFieldIndividualName.Length > 0 Then sIndexName = "TEMPVALUES" & sFieldIndividualName
                    lIndex = oASPCMSInfo.oCMSInfos.lProp(sIndexName, 0)
                    If lIndex <= UBound(as1) Then
                        sValue = as1(lIndex)
                        lIndex = lIndex + 1
                        oASPCMSInfo.oCMSInfos.Prop(sIndexName) = lIndex
                        ' Every hand-out also sets the TEMPNoCache flag for this content ID to -1.
                        oASPCMSInfo.oCMSInfos.Prop("TEMPNoCache" & lContentID) = -1
                    Else
                        sValue = String.Empty
                    End If
                End If
            Else
                ' Name Individual
                ' Bei Leeren Feldern nur die "freie" Werte uebergeben
                If sNameExtension <> "" Then

                    ' Statuswert ermitteln
                    sTempName = ASPCMSFunctions.gsStatusGetValue(oASPCMSInfo, glCInt(sNameExtension), True)

                    ' Wenn nicht zugelassen dann den ersten Wert uebergeben
                    If sTempName = "" Then
                        ' If the status lookup with the numeric ID and the True flag gives
                        ' nothing, the overload taking the extension text is tried. The result is
                        ' spliced into the fixed value at "@NameExtension@" and later appended to
                        ' the field name and passed to the script.
                        sTempName = ASPCMSFunctions.gsStatusGetValue(oASPCMSInfo, sNameExtension)
                    End If

                    sValue = Replace(sTempValue, "@NameExtension@", sTempName)
                Else
                    sValue = sTempValue
                End If
            End If

            ' Permission markers are written only for fields with an internal name: an empty value
            ' marks the field as new, a filled one as changed. The closing marker further down
            ' uses the same test, so the start and end markers always pair up.
            If sOriginalName <> "" Then
                If sValue = "" Then
                    sTemp.bAppend(oASPCMSInfo.wfCommentPermissionNewStart(sOriginalName))
                Else
                    sTemp.bAppend(oASPCMSInfo.wfCommentPermissionChangeStart(sOriginalName))
                End If
            End If

            sTemp.bAppend("<INPUT ")

            If sNameExtension <> "" Then
                ' wenn leer dann wird kein Feldname erzeugt
                If sFieldName <> "" Then
                    ' With a name extension, the status value is appended to both ID and NAME; for
                    ' example, field "Street" with status value "2" gives "Street2".
                    sTemp.bAppend(" ID=""" & sFieldName & sTempName & """ ")
                    sTemp.bAppend(" NAME=""" & sFieldName & sTempName & """ ")

                    ' Cache auf Lastvalue setzen
                    oASPCMSInfo.oCMSInfos.Prop("TEMPNoCache" & lContentID) = -1
                End If
            Else
                If sFieldName <> "" Then
                    sTemp.bAppend(" ID=""" & sFieldName & """ ")
                    sTemp.bAppend(" NAME=""" & sFieldName & """ ")
                End If
            End If

            If sMaxLength <> "" Then sTemp.bAppend(" Maxlength=""" & sMaxLength & """ ")

            If sInputSize <> "" Then
                sTemp.bAppend(" Size=""" & sInputSize & """ ")
            End If

            ' Only one type is written, with priority hidden, then password, then file upload,
            ' otherwise text.
            If bHidden Then
                sTemp.bAppend(" Type=""HIDDEN"" ")
            ElseIf bPassword Then
                sTemp.bAppend(" Type=""PASSWORD"" ")
            ElseIf bFileUpload Then
                sTemp.bAppend(" Type=""FILE"" ")
            Else
                sTemp.bAppend(" Type=""TEXT"" ")
            End If

            If sTabIndex <> "" Then
                sTemp.bAppend(" tabindex=""" & sTabIndex & """")
            End If

            If sValue <> "" Then
                ' Only the value is passed through HTML encoding before being written into its
                ' attribute.
                sTemp.bAppend(" Value=""" & System.Web.HttpUtility.HtmlEncode(sValue) & """ ")
            End If

            If sFormatID <> "" Then
                ' FormatID must be numeric, because CInt throws otherwise and the outer catch
                ' turns that into a wfAppException.
                sTemp.bAppend(oASPCMSInfo.oFormat.sGetFormat(oASPCMSInfo, CInt(sFormatID)))
            End If

            ' Name Individual
            ' Für Rechte-Verwaltung eventll. readonly setzen
            If sOriginalName <> "" Then
                ' For every field with an internal name, the disabled attribute is written between
                ' the read-only start and end markers for that name.
                sTemp.bAppend(oASPCMSInfo.wfCommentPermissionReadOnlyStart(sOriginalName))
                sTemp.bAppend(" disabled ")
                sTemp.bAppend(oASPCMSInfo.wfCommentPermissionReadOnlyEnd(sOriginalName))
            End If

            sTemp.bAppend(" ")
            If sScript <> "" Then
                ' The script text is written inside the tag, before its closing bracket. Before
                ' that, "$1" is replaced by the final field name and "$NameExt$" by the status
                ' value.
                sScript = Replace(sScript, "$1", sFieldName)
                sScript = Replace(sScript, "$NameExt$", sTempName)
                sTemp.bAppend(vbCrLf() & sScript)
            End If
            sTemp.bAppend(">" & vbCrLf())
            sTemp.bAppend("</INPUT>" & vbCrLf())

            If sOriginalName <> "" Then
                If sValue = "" Then
                    sTemp.bAppend(oASPCMSInfo.wfCommentPermissionNewEnd(sOriginalName))
                Else
                    sTemp.bAppend(oASPCMSInfo.wfCommentPermissionChangeEnd(sOriginalName))
                End If
            End If

            If sScriptInclude <> "" Then
                ' The include is registered with the page through oASPCMSInfo rather than written
                ' into this fragment.
                ASPCMSFunctions.gbAddScriptInclude(oASPCMSInfo, sScriptInclude)
            End If

            sReturnValue = sTemp.sString
        Catch ex As Exception
            sReturnValue = ""
            ' Any failure, including a failed cast of oInfo, is rethrown with the content ID and
            ' the original message.
            Throw New Sys.Tools.wfAppException("Fehler bei Content Input (" & lContentID & "):" & ex.Message)
        End Try

        Return sReturnValue

    End Function

    Private Sub Class_Terminate_Renamed()
    End Sub
End Class
