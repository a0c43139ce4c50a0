Option Strict Off
Option Explicit On 

Imports dorrador.Sys.Tools
Imports dorrador.FrontendApp.Webshop.ASPWebshop.ASPWebShopEnum
Imports dorrador.Sys.Data
Imports dorrador.FrontendApp.Webshop.ASPWebshop.ASPWebShopLink

''' <summary>
''' Builds the HTML for the B2B login box. gsGetB2BLogin returns the string held in
''' oItem.wfCacheB2BLogin, wrapped in marker comments, and does so only for the Optional and
''' Expected login modes. gsGetB2BLoginCache builds a POST form with either the modulation object's
''' optional-login fields or the stored login number and a logoff button. Both read the login mode
''' property the same way and treat an empty value as No.
''' </summary>
Public Class ASPWebShopB2BLogin
    Public Shared Function gsGetB2BLogin(ByVal oItem As ASPWebShopItem) As String
        Dim sCell As FastString = New FastString
        Dim sB2BLoginMode As String
        Dim sRow As String

        sB2BLoginMode = oItem.oProp.gsGetProperty(oItem, wfEnumShopProperties.wfShopPropertiesB2BLogin)
        If sB2BLoginMode = "" Then
            sB2BLoginMode = gsCStr(wfEnumB2BLoginMode.wfB2BLoginModeNo)
        End If
        If sB2BLoginMode = gsCStr(wfEnumB2BLoginMode.wfB2BLoginModeOptional) Or sB2BLoginMode = gsCStr(wfEnumB2BLoginMode.wfB2BLoginModeExpected) Then
            sRow = " Background=""" & oItem.oImageRef.gsGetImagePath(oItem, wfEnumImageType.wfImageTypeLinkListBackGround, False, "") & """"
            sCell.bAppend("<!-- BEGIN B2B Login -->" & vbCrLf)
            ' The box content is taken from the string on oItem and is not rebuilt here; any other
            ' mode returns an empty string.
            sCell.bAppend(oItem.wfCacheB2BLogin & vbCrLf)
            sCell.bAppend("<!-- END B2B Login -->" & vbCrLf)
        End If

        gsGetB2BLogin = sCell.sString

    End Function
    '
    Public Shared Function gsGetB2BLoginCache(ByVal oItem As ASPWebShopItem) As String
        Dim sBuffer As String = ""
        Dim sStyle As String = ""
        Dim sCustomerNumber As String = ""
        sStyle = "Class=""" & oItem.wfStyleLinkList & """ "
        ' Hinweistext Anmelden
        sCustomerNumber = gsCStr(ClientValues.gvntGetClientValue(oItem.oClientInfo, oItem.wfClientValueLoginInfo, ""))
        ' An empty login number means nobody is logged in, so login fields are built; otherwise
        ' the number is shown with a logoff submit button.
        If sCustomerNumber = "" Then
            'Neu anmelden
            sBuffer = msGetB2BLogin(oItem)
        Else
            ' The number is written as raw text before the first row, inside the table tag.
            sBuffer &= sCustomerNumber & vbCrLf
            sBuffer &= "<TR>" & vbCrLf
            sBuffer &= "<TD " & sStyle & "  align=""center"" >" & vbCrLf
            sBuffer &= oItem.gsGetSubmitButton(oItem, oItem.wfB2BLogoff, wfEnumImageType.wfImageTypeB2BLogoffButton, wfEnumShopProperties.wfShopPropertiesTextB2BLogoffButton)
            sBuffer &= "</TD>" & vbCrLf
            sBuffer &= "</TR>" & vbCrLf
        End If
        ' Both branches are wrapped in one POST form that targets oItem.sAction, so the login and
        ' logoff buttons submit to that page.
        sBuffer = "<FORM Method=""POST"" Action=""" & oItem.sAction & """ >" & _
                 "<TABLE Border=""0"" width=""100%"" >" & vbCrLf & sBuffer & _
                 "</TABLE>" & vbCrLf & _
                 "</FORM>"
        gsGetB2BLoginCache = sBuffer

    End Function
    '
    Private Shared Function msGetSeperator(ByVal oItem As ASPWebShopItem) As String
        Dim sBuffer As FastString = New FastString
        sBuffer.bAppend("<TR>")
        sBuffer.bAppend("<TD >")
        sBuffer.bAppend("<TABLE BORDER=""" & oItem.sDebugBorder & """ CELLSPACING=""0"" CELLPADDING=""0"" WIDTH=""100%"" STYLE=""background-color:black""  height=""2px"" >")
        sBuffer.bAppend("<TR>")
        sBuffer.bAppend("<TD>")
        sBuffer.bAppend("</TD>")
        sBuffer.bAppend("</TR>")
        sBuffer.bAppend("</TABLE>")
        sBuffer.bAppend("</TD>")
        sBuffer.bAppend(" </TR>")
        msGetSeperator = sBuffer.sString
    End Function
    '
    Private Shared Function msGetB2BLogin(ByVal oItem As ASPWebShopItem) As String
        Dim sB2BLoginMode As String
        Dim sBuffer As String = ""

        sB2BLoginMode = oItem.oProp.gsGetProperty(oItem, wfEnumShopProperties.wfShopPropertiesB2BLogin)
        If sB2BLoginMode = "" Then
            sB2BLoginMode = gsCStr(wfEnumB2BLoginMode.wfB2BLoginModeNo)
        End If
        ' Only Optional mode produces fields here. Expected mode and No mode return an empty
        ' string, which leaves an empty form.
        If sB2BLoginMode = gsCStr(wfEnumB2BLoginMode.wfB2BLoginModeOptional) Then
            sBuffer = oItem.oModulationB2BLogin.gsGetB2BOptionalLogin(oItem)
        End If
        msGetB2BLogin = sBuffer

    End Function
    '
    Private Function msGetImage(ByVal oItem As ASPWebShopItem, ByVal sParam As String, ByVal lType As wfEnumActionType, ByVal lEntityType As wfEnumEntityType, ByVal lImageType As wfEnumImageType, ByVal lTextType As wfEnumShopProperties) As String
        Dim sLink As String
        Dim sFileName As String
        Dim sImageInfo As String
        Dim sBuffer As String
        '
        sImageInfo = oItem.oImageRef.gsGetImageInfo(oItem, lImageType, False, "")
        ' The image info is split at ";" into a file name and a second part. It must contain a ";"
        ' or the index 1 access fails.
        sFileName = Split(sImageInfo, ";")(0)
        sBuffer = Split(sImageInfo, ";")(1)
        If sFileName <> "" Then
            'Bild hat Vorrang vor Text
            sLink = sGetImageLink(oItem, sParam, oItem.sGroup, oItem.sLanguage, lType, sFileName, sBuffer, "")
        Else
            'get title for link
            sBuffer = oItem.oProp.gsGetProperty(oItem, lTextType)
            ' An empty text property falls back to the literal "(Text)", so the link never has a
            ' blank title.
            If sBuffer = "" Then
                sBuffer = "(Text)"
            End If
            sLink = gsGetLink(oItem, sBuffer, sParam, oItem.sGroup, oItem.sLanguage, lType, "")
        End If
        msGetImage = sLink
    End Function
    '
End Class
