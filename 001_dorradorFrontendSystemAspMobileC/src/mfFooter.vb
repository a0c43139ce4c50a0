Option Strict On
Option Explicit On

Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Main
Imports dorrador.FrontendApp.AspGeneral

''' <summary>
''' Renders the bottom navigation with counters for today's appointments, open tasks and unread
''' mails. oNavActive marks the current page's button.
''' </summary>
<System.Web.UI.ToolboxData("<{0}:mfFooter runat=""server""></{0}:mfFooter>")>
Public Class mfFooter
    Inherits AspControls.wfBaseControl


#Region "Declares"
    Private msTranslatedText As String = ""
    Private msText As String = ""

    Private moNavActive As oNavActiveItems

    Enum oNavActiveItems
        None
        Home
        Appointments
        Tasks
        Email
    End Enum
#End Region
#Region "Properties"
    Public Property oNavActive As oNavActiveItems
        Get
            Return moNavActive
        End Get
        Set(value As oNavActiveItems)
            moNavActive = value
        End Set
    End Property
#End Region

#Region "Render"
    Protected Overrides Sub Render(ByVal oWriter As System.Web.UI.HtmlTextWriter)

        ' A preference value of 1 hides the footer entirely. DisposeControl is still called on
        ' this path.
        Dim lHideFooter As Integer = glCInt(User.glGetUserPreference(oClientInfo, "MFPhone_Home_HideFooter", False, False, -1))
        If lHideFooter = 1 Then
            DisposeControl()
            Exit Sub
        End If


        Dim sDorraDorPath As String = oClientInfo.sWebPageRoot

        'Termine basteln

        Dim sJoin As String = "tsTasks  INNER JOIN tdResourceAllocation " &
            "ON tdResourceAllocation.AllocationPlanID=tsTasks.ResourcePlanningID"

        Dim dtToday As Date = Date.Today

        ' Maps the current user's initials to a resource. With no matching resource the ID
        ' falls back to 0.
        Dim lResourceID As Integer = DataMethods.glGetDBValue(oClientInfo, "ResourceID", "tdResources", "UserInitials=" & DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser), 0)

        Dim sFilter As String = "ResourceID=" & lResourceID.ToString()

        ' The two bounds count tasks that overlap today: due today or later, and starting
        ' before tomorrow. A task running from yesterday to tomorrow counts, while one
        ' starting tomorrow does not.
        sFilter = DataTools.gsClauseAnd(sFilter, "TaskDueDate>=" & DataTools.gsDate2Sql(dtToday))
        sFilter = DataTools.gsClauseAnd(sFilter, "TaskDate<" & DataTools.gsDate2Sql(dtToday.AddDays(1)))

        ' DISTINCT TaskID keeps a task with several allocation rows for this resource from
        ' being counted more than once.
        Dim lCount As Integer = DataMethods.glGetDBCount(oClientInfo, sJoin, sFilter, "DISTINCT TaskID")

        Dim lTaskCount As Integer = Workplace.glGetOpenTasks(oClientInfo)
        Dim lMailCount As Integer = 0
        Dim lCountFolder As Integer
        ' The preference holds the mail folder ID to count. A value of 0 switches mail
        ' counting off and leaves the counter hidden.
        lCountFolder = User.glGetUserPreference(oClientInfo, "MFPhone_Home_MailCount", False, False, 0)
        If lCountFolder <> 0 Then
            'Mail Count
            Dim ors As Recordset = DataMethods.grsGetDBRecordset(oClientInfo, "count(tdMailInfos.MailID) as CountAll, count(tdMailReads.MailID) as CountRead", "tdMailInfos WITH(NOLOCK) left join tdMailReads WITH(NOLOCK) on tdMailInfos.MailID = tdMailReads.MailID AND UserInitials=" & oClientInfo.oClientProperties.sCurrentUser.gs2Sql & " AND ReadDate is not null", "FolderID=" & lCountFolder)
            ' Unread is all mails in the folder minus those with a read row and read date for
            ' this user. For example, 12 mails with 5 read gives 7. NOLOCK reads may include
            ' uncommitted rows, so the figure can drift.
            lMailCount = ors.Item(0).lValue - ors.Item(1).lValue
        End If


        oWriter.Write("<div id=""navigation"">")

        oWriter.Write("<a target=""_self"" href=""" & sDorraDorPath & "/phone/Home/Home.aspx?ClientID=" & oClientInfo.sClientID & """ data-ajax=""false"">")
        oWriter.Write("<button class=""nav-item")
        If (moNavActive = oNavActiveItems.Home) Then
            oWriter.Write(" active-nav")
        End If
        oWriter.Write(""">")
        oWriter.Write("<img src=""" & sDorraDorPath & "/phone/assets/home-ico.svg"" alt=""home"">")
        oWriter.Write("<p>")
        oWriter.Write(UCase(gsTranslate(oClientInfo, "Dashboard")))
        oWriter.Write("</p>")
        oWriter.Write("</button>")
        oWriter.Write("</a>")

        oWriter.Write("<a target=""_self"" href=""" & sDorraDorPath & "/phone/Modules/Appointments/AppointmentsMain/AppointmentsMain.aspx?ClientID=" & oClientInfo.sClientID & """ data-ajax=""false"">")
        oWriter.Write("<button class=""nav-item")
        If (moNavActive = oNavActiveItems.Appointments) Then
            oWriter.Write(" active-nav")
        End If
        oWriter.Write(""">")
        oWriter.Write("<img src=""" & sDorraDorPath & "/phone/assets/termine-ico.svg"" alt=""termine"">")
        oWriter.Write("<p>")
        oWriter.Write(UCase(gsTranslate(oClientInfo, "Termine")))
        oWriter.Write("</p>")
        ' Counters appear only for counts above zero.
        If lCount > 0 Then
            oWriter.Write("<div class=""counter"">")
            oWriter.Write(lCount)
            oWriter.Write("</div>")
        End If
        oWriter.Write("</button>")
        oWriter.Write("</a>")

        oWriter.Write("<a target=""_self"" href=""" & sDorraDorPath & "/phone/modules/tasks/tasksmain/tasksmain.aspx?Module=Tasks&ClientID=" & oClientInfo.sClientID & """ data-ajax=""false"">")
        oWriter.Write("<button class=""nav-item")
        If (moNavActive = oNavActiveItems.Tasks) Then
            oWriter.Write(" active-nav")
        End If
        oWriter.Write(""">")
        oWriter.Write("<img src=""" & sDorraDorPath & "/phone/assets/aufgaben-ico.svg"" alt=""aufgaben"">")
        oWriter.Write("<p>")
        oWriter.Write(UCase(gsTranslate(oClientInfo, "Aufgaben")))
        oWriter.Write("</p>")
        If lTaskCount > 0 Then
            oWriter.Write("<div class=""counter"">")
            oWriter.Write(lTaskCount)
            oWriter.Write("</div>")
        End If
        oWriter.Write("</button>")
        oWriter.Write("</a>")

        oWriter.Write("<a target=""_self"" href=""" & sDorraDorPath & "/phone/modules/email/emailmain/emailmain.aspx?Module=Mail&ClientID=" & oClientInfo.sClientID & """ data-ajax=""false"">")
        oWriter.Write("<button class=""nav-item")
        If (moNavActive = oNavActiveItems.Email) Then
            oWriter.Write(" active-nav")
        End If
        oWriter.Write(""">")
        oWriter.Write("<img src=""" & sDorraDorPath & "/phone/assets/email-ico.svg"" alt=""email"">")
        oWriter.Write("<p>")
        oWriter.Write(UCase(gsTranslate(oClientInfo, "E-Mail")))
        oWriter.Write("</p>")
        If lMailCount > 0 Then
            oWriter.Write("<div class=""counter"">")
            oWriter.Write(lMailCount)
            oWriter.Write("</div>")
        End If
        oWriter.Write("</button>")
        oWriter.Write("</div>")
        oWriter.Write("</a>")

        oWriter.Write("</div>")

        DisposeControl()

    End Sub
#End Region
End Class
