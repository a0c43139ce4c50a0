' Resolves the background image path for one CMS content item. It looks up the image stored for
' the content ID in the current display language. When nothing is found, it tries the internal
' language instead. The result is returned with the path prefix in front, and any error is
' rethrown as a wfAppException that carries the content ID.
Imports wfAppException = dorrador.Sys.Tools.wfAppException

Imports wfClientInfo = dorrador.Sys.Data.ClientInfo
Imports dorrador.Sys.Data.DataMethods
Imports wfEnumDataSources = dorrador.Sys.Data.PublicEnums.wfEnumDataSources

Imports ASPCMSInfo = dorrador.FrontendApp.CMS.ASPCMS.ASPCMSInfo
Imports FastString = dorrador.Sys.Tools.FastString

Imports ASPCMSFunctions = dorrador.FrontendApp.CMS.ASPCMS.ASPCMSFunctions
Imports dorrador.FrontendApp.CMS.ASPCMS.ASPCMSFunctions


Imports dorrador.FrontendApp.CMS.ASPCMS

Public Class BackgroundPage
    Implements CMSContentTypes.wfICMSContentTypes.ICMSContentTypeClass


    Public Function gsGetContent(ByVal oInfo As Object, ByVal lContentID As Integer) As String Implements CMSContentTypes.wfICMSContentTypes.ICMSContentTypeClass.gsGetContent

        Dim Info As ASPCMSInfo
        Dim fsString As FastString
        Dim sImage As String


        Try
            Info = oInfo
            fsString = New FastString

            With Info.oClientInfo
                ' Single quotes in the language code are doubled so the value stays inside the SQL
                ' string literal. The content ID is an Integer, so it is concatenated directly.
                sImage = gsGetDBValue(Info.oClientinfo, "Image", "tdCMSImages", "ContentID=" & lContentID & " AND ShowLanguage='" & Replace(Info.sLanguage, "'", "''") & "'", , wfEnumDataSources.wfDataSourceData)
                ' The second lookup runs only when the first one returns an empty string and the
                ' internal language really differs, so the same query is never repeated.
                If (sImage = "") And (Info.sLanguageInternal <> Info.sLanguage) Then
                    sImage = gsGetDBValue(Info.oClientinfo, "Image", "tdCMSImages", "ContentID=" & lContentID & " AND ShowLanguage='" & Replace(Info.sLanguageInternal, "'", "''") & "'", , wfEnumDataSources.wfDataSourceData)
                End If
                fsString.bAppend(gsGetPathPrefix(Info, True) & sImage)

                gsGetContent = fsString.sString
            End With
        Catch ex As Exception
            gsGetContent = ""
            Throw New wfAppException("Fehler bei Content Background (" & lContentID & "):" & ex.Message)
        End Try


    End Function

End Class
