' Renders the mobile dashboard as a container of info view tiles. Render reads the rows of
' tsPhoneInfoViews in PosID order. A row becomes a tile only if it passes the current user's task
' permission check and its MFPhone_Dashboard setting has Show enabled. Each tile gets a translated
' title and the body of a mobile info view that is created by name and run in small mode.
Option Strict On
Option Explicit On

Imports dorrador.Sys.Tools
Imports dorrador.Sys.Main
Imports dorrador.Sys.Data

<System.Web.UI.ToolboxData("<{0}:mfDashboard runat=""server""></{0}:mfDashboard>")>
Public Class mfDashboard
    Inherits AspControls.wfBaseControl

#Region "Variables"
    Private msTranslatedText As String = ""
    Private msText As String = ""
    Private msLink As String = ""
    Private msBackButtonPath As String = ""
    Private msDataTheme As String = "b"
    Private mbCanHeaderTextClick As Boolean = False
    Private moLeftButton As mfHeaderButton
    Private moRightButton As mfHeaderButton
#End Region

#Region "Render"
    Protected Overrides Sub Render(oWriter As System.Web.UI.HtmlTextWriter)

        Dim sDorraDorPath As String = oClientInfo.sWebPageRoot

        oWriter.Write("<div id=""dashboard"">")
        Dim oRS As Recordset = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tsPhoneInfoViews", "", "", "PosID", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

        While Not oRS.EOF

            Dim sPermission As String = oRS("TaskPermissionDescription").sValue
            ' The row's Description stands in when no separate permission description is stored.
            If sPermission = "" Then sPermission = oRS("Description").sValue

            If Sys.Permissions.Permissions.gbCheckTaskPermission(oClientInfo, oRS("TaskPermission").sValue, oClientInfo.oClientProperties.sCurrentUser, sPermission) Then


                ' The setting key is MFPhone_Dashboard_ followed by the view name, so a view named
                ' Orders is looked up as MFPhone_Dashboard_Orders. Its Show value is converted
                ' with gbCBool, and only a true result shows the tile.
                Dim bShowItem As Boolean = gbCBool(AspSystem.InfoViewTools.glGetInfoViewSetting(oClientInfo, "MFPhone_Dashboard_" & oRS("InfoViewName").sValue, "Show"))
                If bShowItem Then
                    oWriter.Write("<div Class=""dashboardItem"" id=""dashboardItem" & oRS("InfoViewName").sValue & """>")

                    oWriter.Write("<p class=""dashboardItemTitle"">")
                    oWriter.Write(gsTranslate(oClientInfo, oRS("Description").sValue))
                    oWriter.Write("</p>")

                    ' The view class is resolved at run time from the InfoViewName column under
                    ' the dorrador.FrontendApp.InfoViews.Mobile namespace. Small mode and client
                    ' info are set before sWriteBody is read.
                    Dim oView As AspSystem.InfoView = CType(CreateObject("wfAspInfoViewMobile", "dorrador.FrontendApp.InfoViews.Mobile." & oRS("InfoViewName").sValue), AspSystem.InfoView)
                    oView.bSmallMode = True
                    oView.oClientInfo = oClientInfo
                    oWriter.Write(oView.sWriteBody)
                    oWriter.Write("</div>")

                End If

            End If
            oRS.MoveNext()
        End While
        oWriter.Write("</div>")


        DisposeControl()

    End Sub
#End Region

End Class
