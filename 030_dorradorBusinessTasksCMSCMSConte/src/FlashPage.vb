' Renders a Flash content item as HTML markup for the CMS page. gsGetContent reads the file name,
' width, height and FlashVars of the item from tdCMSImages for the visitor's language. If no file
' name was found, it falls back to the internal language. It then writes an OBJECT element with a
' nested EMBED element, so both plug-in paths receive the same settings. Any error is rethrown as
' wfAppException carrying the content ID.
Option Explicit On 

Imports dorrador.FrontendApp.CMS.ASPCMS
Imports dorrador.Sys.Tools.BasicFunctions
Imports dorrador.BusinessTasks.CMS

''' -----------------------------------------------------------------
''' Class:	Flash.FlashPage
''' 
''' Summary: Enthält Informationen zu einer Flash-Page
''' -----------------------------------------------------------------
Public Class FlashPage
    Implements CMSContentTypes.wfICMSContentTypes.ICMSContentTypeClass

    Public Function gsGetContent(ByVal oInfo As Object, ByVal lContentID As Integer) As String Implements CMSContentTypes.wfICMSContentTypes.ICMSContentTypeClass.gsGetContent
        Dim oASPCMSInfo As ASPCMSInfo
        Dim sReturnValue As New Sys.Tools.FastString
        Dim sImage As String = ""
        Dim sHeight As String = ""
        Dim sWidth As String = ""
        Dim sTooltip As String = ""
        Dim sFlashVars As String = ""

        Dim sFlashName As String = ""
        Dim sBgColor As String = ""

        Dim rsTemp As Sys.Data.Recordset

        Try
            ' With Option Strict off this is an implicit conversion, so an oInfo that is not an
            ' ASPCMSInfo throws here and ends in the catch below.
            oASPCMSInfo = oInfo

            ' Looks up the row for this content ID in the current display language. Only the first
            ' row is read, and if none exists all strings stay empty.
            rsTemp = Sys.Data.DataMethods.grsGetDBRecordset(oASPCMSInfo.oClientInfo, _
                                                        "Image,Tooltip,Width,Height,FlashVars", _
                                                        "tdCMSImages", _
                                                        "ContentID=" & lContentID & " AND ShowLanguage=" & Sys.Data.DataTools.gsStr2Sql(oASPCMSInfo.sLanguage))

            If Not rsTemp.EOF Then
                sImage = rsTemp("Image").sValue

                sHeight = rsTemp.Fields("Height").sValue
                sWidth = rsTemp.Fields("Width").sValue
                sFlashVars = rsTemp.Fields("FlashVars").sValue
            End If

            ' Evtl in Default-Language suchen
            If oASPCMSInfo.sLanguage <> oASPCMSInfo.sLanguageInternal Then
                ' ist der String leer?
                If sImage = "" Then
                    ' This second lookup runs only when the display language differs from the
                    ' internal language and the first lookup gave no file name; an empty Image
                    ' column counts the same as a missing row. When both languages match, no
                    ' fallback is tried.
                    rsTemp = Sys.Data.DataMethods.grsGetDBRecordset(oASPCMSInfo.oClientInfo, _
                                                          "Image,Tooltip,Width,Height,FlashVars", _
                                                          "tdCMSImages", _
                                                          "ContentID=" & lContentID & " AND ShowLanguage=" & Sys.Data.DataTools.gsStr2Sql(oASPCMSInfo.sLanguageInternal))

                    If Not rsTemp.EOF Then
                        sImage = rsTemp("Image").sValue
                        sHeight = rsTemp.Fields("Height").sValue
                        sWidth = rsTemp.Fields("Width").sValue
                        sFlashVars = rsTemp.Fields("FlashVars").sValue
                    End If
                End If
            End If

            ' The object id and embed name are built from the content ID, e.g. content 42 gives
            ' "Flash42", so several Flash items on one page get distinct names.
            sFlashName = "Flash" & lContentID
            ' The stored file name is relative. Prefixing it with the CMS path prefix gives the
            ' URL used by both the movie parameter and the EMBED src. If no row was found in
            ' either language, the URL is the prefix alone.
            sImage = ASPCMSFunctions.gsGetPathPrefix(oASPCMSInfo) & sImage
            sReturnValue.bAppend("<OBJECT classid=""clsid:D27CDB6E-AE6D-11cf-96B8-444553540000""")
            sReturnValue.bAppend(" codebase = ""http://download.macromedia.com/pub/shockwave/cabs/flash/swflash.cab#version=6,0,0,0""")
            sReturnValue.bAppend(" WIDTH=""" & sWidth & """ ")
            sReturnValue.bAppend(" HEIGHT=""" & sHeight & """ ")
            sReturnValue.bAppend(" id=""" & sFlashName & """ ALIGN="""">")
            sReturnValue.bAppend("<PARAM NAME=movie VALUE=""" & sImage & """>")
            sReturnValue.bAppend("<PARAM NAME=quality VALUE=high> ")
            sReturnValue.bAppend("<PARAM NAME=scale VALUE=noscale> ")
            sReturnValue.bAppend("<PARAM NAME=bgcolor VALUE=""" & sBgColor & """> ")
            sReturnValue.bAppend("<PARAM NAME=FlashVars VALUE=""" & sFlashVars & """> ")

            ' The EMBED element repeats the source, quality, scale, size and name given in the
            ' PARAM list above. A change to one block must be mirrored in the other to keep both
            ' rendering paths alike.
            sReturnValue.bAppend("<EMBED src=""" & sImage & """ ")
            sReturnValue.bAppend(" quality=high ")
            sReturnValue.bAppend(" scale=noscale ")
            sReturnValue.bAppend(" bgcolor=""" & sBgColor & """ ")
            sReturnValue.bAppend(" WIDTH=""" & sWidth & """ ")
            sReturnValue.bAppend(" HEIGHT=""" & sHeight & """ ")
            sReturnValue.bAppend(" NAME=""" & sFlashName & """ ")
            sReturnValue.bAppend(" ALIGN = """"")

            sReturnValue.bAppend(" TYPE=""application/x-shockwave-flash"" ")
            sReturnValue.bAppend(" PLUGINSPAGE=""http://www.macromedia.com/go/getflashplayer"">")
            sReturnValue.bAppend("</EMBED>")
            sReturnValue.bAppend("</OBJECT>  ")

        Catch ex As Exception
            gsGetContent = ""
            ' Wraps any failure with the content ID and the original message, so callers get an
            ' exception and never partial markup.
            Throw New Sys.Tools.wfAppException("Fehler bei Content Flash (" & lContentID & "):" & ex.Message)
        End Try

        Return sReturnValue.sString
    End Function
End Class
