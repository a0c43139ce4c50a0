' Renders the shop header as a full-width table. Its background is the shop's navigation
' background image, and its rows come from ASPWebShopLinks.gsGetLinks for the header entity type.
Option Strict On
Option Explicit On

Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.FrontendSystem.AspTools
Imports dorrador.FrontendApp.Webshop.ASPWebshop.ASPWebShopEnum

Public Class ASPWebShopHeader

    Public Shared Function gsGetDetail(ByVal oItem As ASPWebShopItem) As String
        Dim osb As New FastString()

        ' When no navigation background image is set, gsGetImagePath yields an empty string and
        ' the attribute is written as Background="".
        Dim sBackground As String = " Background=""" & oItem.oImageRef.gsGetImagePath(oItem, wfEnumImageType.wfImageTypeNavigationBackGround) & """"
        osb.bAppend("<TABLE BORDER=""0"" CELLSPACING=""0"" CELLPADDING=""0"" " & sBackground & " width=""100%"" >" & vbCrLf)
        osb.bAppend(msGetHeader(oItem) & vbCrLf)
        osb.bAppend("</TABLE>" & vbCrLf)
        gsGetDetail = osb.sString
    End Function

    Private Shared Function msGetHeader(ByVal oItem As ASPWebShopItem) As String
        msGetHeader = ASPWebShopLinks.gsGetLinks(oItem, wfEnumEntityType.wfEntityTypeHeader, 0)
    End Function

End Class
