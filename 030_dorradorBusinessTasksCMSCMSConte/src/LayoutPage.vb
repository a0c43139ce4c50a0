' Renders a layout content item by drawing its design while the current group is temporarily
' switched. gsGetContent reads the layout, its site type and an optional absolute group, and
' initialises the site type. It then sets oASPCMSInfo.lCurrentGroupID to that group while the
' design is built, and puts the previous group back afterwards.
Option Explicit On 

Imports dorrador.FrontendApp.CMS.ASPCMS
Imports dorrador.Sys.Tools.BasicFunctions
Imports dorrador.BusinessTasks.CMS

''' -----------------------------------------------------------------
''' Class:	Layout.LayoutPage
''' 
''' Summary: Enthält Informationen zu einer Layout-Page
''' -----------------------------------------------------------------
Public Class LayoutPage
    Implements CMSContentTypes.wfICMSContentTypes.ICMSContentTypeClass

    Public Function gsGetContent(ByVal oInfo As Object, ByVal lContentID As Integer) As String Implements CMSContentTypes.wfICMSContentTypes.ICMSContentTypeClass.gsGetContent
        Dim oASPCMSInfo As ASPCMSInfo
        Dim sReturnValue As New Sys.Tools.FastString
        Dim lLayoutID As Integer
        Dim lSiteTypeID As Integer
        Dim lLocalAbsoluteGroup As Integer
        Dim lTempAbsoluteGroup As Integer
        Dim rsTemp As Sys.Data.FastRecordset
        Try
            oASPCMSInfo = oInfo
            ' Fields are read by position below, so the column order LayoutID, SiteTypeID,
            ' AbsoluteGroup in this list must be kept.
            rsTemp = Sys.Data.DataMethods.gfrsGetFastRecordset(oASPCMSInfo.oClientInfo, "tdCMSContentLayout.LayoutID,SiteTypeID,AbsoluteGroup", _
                                                                   "tdCMSContentLayout inner join tdCMSLayouts on tdCMSContentLayout.LayoutID = tdCMSLayouts.LayoutID", _
                                                                   "ContentID=" & lContentID)
            If Not rsTemp.EOF Then
                lLayoutID = rsTemp.Fields(0).lValue
                lSiteTypeID = rsTemp.Fields(1).lValue
                lLocalAbsoluteGroup = rsTemp.Fields(2).lValue
            End If
            ' If no row is found, the layout ID stays zero and the method returns an empty string.
            If lLayoutID > 0 Then
                ' Aktuelle AbsoluteGroupID merken
                oASPCMSInfo.oSite.bInitSiteType(oASPCMSInfo, 0, lSiteTypeID)
                ' The group is saved after bInitSiteType has run, so the value restored later is
                ' whatever that call left.
                lTempAbsoluteGroup = oASPCMSInfo.lCurrentGroupID
                ' Wenn AbsoluteGruppe ungleih 0 dann in dieser Gruppe die Page finden
                If lLocalAbsoluteGroup <> 0 Then
                    ' A zero absolute group leaves the current group unchanged.
                    oASPCMSInfo.lCurrentGroupID = lLocalAbsoluteGroup
                End If

                ' The design is built with the current format ID and the possibly overridden
                ' group. The group is set back right after, so content rendered later sees the
                ' group it had before.
                sReturnValue.bAppend(oASPCMSInfo.oDesign.sGetDesign(oASPCMSInfo, lLayoutID, _
                                                                    oASPCMSInfo.lCurrentFormatID))
                ' Zurück zur ursprünglichen AbsoluteGruppe
                oASPCMSInfo.lCurrentGroupID = lTempAbsoluteGroup
            End If
        Catch ex As Exception
            gsGetContent = ""
            Throw New Sys.Tools.wfAppException("Fehler bei Content Layout (" & lContentID & "):" & ex.Message)
        End Try

        Return sReturnValue.sString
    End Function
End Class
