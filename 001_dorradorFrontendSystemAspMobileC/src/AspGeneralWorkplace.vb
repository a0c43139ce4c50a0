Imports dorrador.Sys.Data

Namespace Global.dorrador.FrontendApp.AspGeneral

    ''' <summary>
    ''' The workplace's counts for the front end (the mobile footer's task badge).
    ''' </summary>
    Public Class Workplace

        ''' <summary>
        ''' The current user's tasks that are not done and began today or earlier.
        ''' </summary>
        Public Shared Function glGetOpenTasks(ByVal oClientInfo As ClientInfo) As Integer
            Dim oParams As New QueryParams()
            oParams.AddParam("UserName", oClientInfo.oClientProperties.sCurrentUser)
            oParams.AddParamDateTime("Tomorrow", Date.Today.AddDays(1))
            Return DataMethods.glGetDBCountPQ(oClientInfo, "tsTasks", "UserName=@UserName AND ISNULL(TaskDone,0)=0 AND TaskDate<@Tomorrow", oParams)
        End Function

    End Class

End Namespace
