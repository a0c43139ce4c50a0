Imports dorrador.Sys.Data

Namespace Global.dorrador.FrontendApp.CMS.ASPCMS

    ''' <summary>
    ''' The CMS request info as far as the workplace uses it. Cached links carry the tokens
    ''' below in place of the client ID and web roots; the caller replaces them per request.
    ''' </summary>
    Public Class ASPCMSInfo
        Public oClientInfo As ClientInfo
        Public bSSL As Boolean

        Public ReadOnly Property wfCacheClientID() As String
            Get
                Return "$ClientID$"
            End Get
        End Property

        Public ReadOnly Property sWebPageRoot() As String
            Get
                Return "$WebPageRoot$"
            End Get
        End Property

        Public ReadOnly Property sWebPageRootSSL() As String
            Get
                Return "$WebPageRootSSL$"
            End Get
        End Property

        Public ReadOnly Property sWebPageRootSSLFinal() As String
            Get
                Return SysOptions.sWebRootName(True, oClientInfo.sAppName)
            End Get
        End Property
    End Class

    Public Module ASPCMSFunctions
        ''' <summary>Link to a CMS site or site group (-1: the current one), with the cache tokens of oInfo and the status values set for the next link (gStatusLinkSet: S and the status number, "_" for "-"); bFinal gives the absolute link (one called from outside, e.g. PayPal's return): the web root the settings name by bSSL (WebRootName, WebRootNameSSL) and the session's ClientID in place of the tokens.</summary>
        Public Function gsActionCMS(ByVal oInfo As ASPCMSInfo, ByVal lSiteID As Integer, ByVal lGroupID As Integer, Optional ByVal bSSL As Boolean = False, Optional ByVal bFinal As Boolean = False) As String
            ' -1 names the page being built (a tab's or a box's link back to it).
            If lSiteID = -1 Then lSiteID = oInfo.lCurrentSiteID
            If lGroupID = -1 Then lGroupID = oInfo.lCurrentGroupID
            Dim sHref As String = If(bFinal, SysOptions.sWebRootName(bSSL, oInfo.oClientInfo.sAppName), If(bSSL, oInfo.sWebPageRootSSL, oInfo.sWebPageRoot)) & "/CMS/CMS.aspx?ClientID=" &
                If(bFinal, System.Web.HttpUtility.UrlEncode(oInfo.oClientInfo.sClientID), oInfo.wfCacheClientID) & "&SiteID=" & lSiteID & "&GroupID=" & lGroupID
            For i As Integer = 0 To oInfo.colLinkStatus.lPropertyCount - 1
                With oInfo.colLinkStatus.oProperty(i)
                    sHref &= "&S" & .sName.Replace("-", "_") & "=" & System.Web.HttpUtility.UrlEncode(gsCStr(.vntValue))
                End With
            Next
            Return sHref
        End Function
    End Module

End Namespace
