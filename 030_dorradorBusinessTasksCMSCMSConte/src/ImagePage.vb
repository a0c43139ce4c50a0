' Turns an image content item into HTML. Both methods look up the item's row in tdCMSImages for
' the visitor's language. When that language differs from the internal one and no file name was
' found, they repeat the lookup in the internal language. gsGetContent builds a complete IMG tag
' with translated tooltip, size or image-group attributes, alignment and spacing, while the shared
' gsGetImage returns only the prefixed image URL. Failures in either method are rethrown as
' wfAppException.
Option Explicit On 

Imports dorrador.FrontendApp.CMS.ASPCMS
Imports dorrador.Sys.Tools.BasicFunctions
Imports dorrador.BusinessTasks.CMS
Imports dorrador.Sys.Data
Imports dorrador.FrontendApp.CMS.ASPCMS.ASPCMSInfo

''' -----------------------------------------------------------------
''' Class:	Image.ImagePage
''' 
''' Summary: Enthält Informationen zu einer Bild-Page
''' -----------------------------------------------------------------
Public Class ImagePage
    Implements CMSContentTypes.wfICMSContentTypes.ICMSContentTypeClass

    Public Function gsGetContent(ByVal oInfo As Object, ByVal lContentID As Integer) As String Implements CMSContentTypes.wfICMSContentTypes.ICMSContentTypeClass.gsGetContent
        Dim oASPCMSInfo As ASPCMSInfo
        Dim sReturnValue As New Sys.Tools.FastString
        Dim sImage As String = ""
        Dim sHeight As String = ""
        Dim sWidth As String = ""
        Dim sTooltip As String = ""
        Dim sAlign As String = ""
        Dim sHSpace As String = ""
        Dim sVSpace As String = ""
        Dim lImageGroupID As Integer = 0

        Dim rsTemp As Sys.Data.Recordset
        Try
            oASPCMSInfo = oInfo

            ' Reads all columns so that alignment, spacing and ImageGroupID are available. Only
            ' the first matching row is used.
            rsTemp = Sys.Data.DataMethods.grsGetDBRecordset(oASPCMSInfo.oClientInfo, "*", "tdCMSImages", "ContentID=" & lContentID & " AND ShowLanguage=" & Sys.Data.DataTools.gsStr2Sql(oASPCMSInfo.sLanguage))

            If Not rsTemp.EOF Then
                sImage = rsTemp("Image").sValue

                sTooltip = rsTemp.Fields("Tooltip").sValue
                sHeight = rsTemp.Fields("Height").sValue
                sWidth = rsTemp.Fields("Width").sValue
                sAlign = rsTemp.Fields("Align").sValue
                sVSpace = rsTemp.Fields("vSpace").sValue
                sHSpace = rsTemp.Fields("hSpace").sValue

                lImageGroupID = rsTemp("ImageGroupID").lValue
            End If

            ' Evtl in Default-Language suchen
            If oASPCMSInfo.sLanguage <> oASPCMSInfo.sLanguageInternal Then
                ' ist der String leer?
                If sImage = "" Then
                    ' The fallback runs only when the first lookup gave an empty Image value. If
                    ' it finds a row, it overwrites every attribute; otherwise nothing changes.
                    ' The values therefore come wholly from one language and are never mixed.
                    rsTemp = Sys.Data.DataMethods.grsGetDBRecordset(oASPCMSInfo.oClientInfo, "*", "tdCMSImages", "ContentID=" & lContentID & " AND ShowLanguage=" & Sys.Data.DataTools.gsStr2Sql(oASPCMSInfo.sLanguageInternal))

                    If Not rsTemp.EOF Then
                        sImage = rsTemp("Image").sValue

                        sTooltip = rsTemp.Fields("Tooltip").sValue
                        sHeight = rsTemp.Fields("Height").sValue
                        sWidth = rsTemp.Fields("Width").sValue
                        sAlign = rsTemp.Fields("Align").sValue
                        sVSpace = rsTemp.Fields("vSpace").sValue
                        sHSpace = rsTemp.Fields("hSpace").sValue

                        lImageGroupID = rsTemp("ImageGroupID").lValue
                    End If

                End If
            End If

            ' The tooltip passes through the portal translation for the Tooltip category, keyed by
            ' content ID, before it is written into ALT.
            sTooltip = ASPCMSFunctions.gsTranslatePortal(oASPCMSInfo, sTooltip, lContentID, wfEnumTranslationCategory.Tooltip)

            sReturnValue.bAppend("<IMG SRC=""")
            sReturnValue.bAppend(ASPCMSFunctions.gsGetPathPrefix(oASPCMSInfo) & sImage)
            sReturnValue.bAppend("" & """ ALT=""" & sTooltip & """")
            ' A nonzero ImageGroupID replaces the stored height and width: the group's HTML
            ' fragment is appended in their place, so the row's own size columns are ignored for
            ' grouped images.
            If lImageGroupID <> 0 Then
                sReturnValue.bAppend(CMSTools.ImageGroups.sGetHTML(oASPCMSInfo.oClientInfo, lImageGroupID))
            Else
                If sHeight <> "" Then sReturnValue.bAppend(" height=""" & sHeight & """")
                If sWidth <> "" Then sReturnValue.bAppend(" width=""" & sWidth & """")
            End If
            If sAlign <> "" Then sReturnValue.bAppend(" Align=""" & sAlign & """")
            ' When an alignment is set but a spacing value is empty, an explicit zero is written.
            ' For example, Align "left" with empty vSpace and hSpace "5" gives Align="left"
            ' vSpace="0" hSpace="5". Without an alignment, empty spacing values are simply left
            ' out.
            If sVSpace <> "" Then
                sReturnValue.bAppend(" vSpace=""" & sVSpace & """")
            ElseIf sAlign <> "" Then
                sReturnValue.bAppend(" vSpace=""0"" ")
            End If
            If sHSpace <> "" Then
                sReturnValue.bAppend(" hSpace=""" & sHSpace & """")
            ElseIf sAlign <> "" Then
                sReturnValue.bAppend(" hSpace=""0"" ")
            End If
            ' The border is always written as zero, and the tag is followed by a separate closing
            ' IMG element.
            sReturnValue.bAppend(" BORDER=""0"">")
            sReturnValue.bAppend("</IMG>")
        Catch ex As Exception
            gsGetContent = ""
            Throw New Sys.Tools.wfAppException("Fehler bei Content Image:" & ex.Message)
        End Try

        Return sReturnValue.sString
    End Function

    ''' <summary>
    ''' Returns the image URL for a content ID as path prefix plus stored file name, using the same
    ''' language fallback as gsGetContent. With no row in either language, the result is the prefix
    ''' alone. Being Shared, it needs no instance of the class.
    ''' </summary>
    Public Shared Function gsGetImage(ByVal oInfo As Object, ByVal lContentID As Integer) As String
        Dim oASPCMSInfo As ASPCMSInfo
        Dim sImage As String = ""
        Dim sTooltip As String = ""
        Dim sHeight As String = ""
        Dim sWidth As String = ""
        Dim lImageGroupID As Integer = 0

        Dim rsTemp As Sys.Data.Recordset
        Try
            oASPCMSInfo = oInfo

            rsTemp = Sys.Data.DataMethods.grsGetDBRecordset(oASPCMSInfo.oClientInfo, "Image,Tooltip,Width,Height,ImageGroupID", "tdCMSImages", "ContentID=" & lContentID & " AND ShowLanguage=" & Sys.Data.DataTools.gsStr2Sql(oASPCMSInfo.sLanguage))

            If Not rsTemp.EOF Then
                sImage = rsTemp("Image").sValue
                sTooltip = rsTemp.Fields("Tooltip").sValue
                sHeight = rsTemp.Fields("Height").sValue
                sWidth = rsTemp.Fields("Width").sValue
                lImageGroupID = rsTemp("ImageGroupID").lValue
            End If


            ' Evtl in Default-Language suchen
            If oASPCMSInfo.sLanguage <> oASPCMSInfo.sLanguageInternal Then
                ' ist der String leer?
                If sImage = "" Then
                    rsTemp = Sys.Data.DataMethods.grsGetDBRecordset(oASPCMSInfo.oClientInfo, "Image,Tooltip,Width,Height,ImageGroupID", "tdCMSImages", "ContentID=" & lContentID & " AND ShowLanguage=" & Sys.Data.DataTools.gsStr2Sql(oASPCMSInfo.sLanguageInternal))

                    If Not rsTemp.EOF Then
                        sImage = rsTemp("Image").sValue
                        sTooltip = rsTemp.Fields("Tooltip").sValue
                        sHeight = rsTemp.Fields("Height").sValue
                        sWidth = rsTemp.Fields("Width").sValue
                        lImageGroupID = rsTemp("ImageGroupID").lValue
                    End If

                End If
            End If

            gsGetImage = ASPCMSFunctions.gsGetPathPrefix(oASPCMSInfo) & sImage

        Catch ex As Exception
            gsGetImage = ""
            ' Any failure, including a failed cast of oInfo, is rethrown with the content ID and
            ' the original message.
            Throw New Sys.Tools.wfAppException("Fehler bei Content ImagePage (" & lContentID & "):" & ex.Message)
        End Try
    End Function
End Class
