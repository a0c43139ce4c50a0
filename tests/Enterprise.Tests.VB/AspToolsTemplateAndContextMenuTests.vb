Imports Xunit
Imports dorrador.Sys.Data
Imports dorrador.FrontendSystem.AspTools

' 077 AspTools, which no page of the repository calls: the text editor's DEFAULT
' template (web/ie50/system/tools/TextEdit/defaultEditorTemplate.xml), the entity context menu as
' the user's settings for an entity shape it (tsBaseEditSettings with its methods and dialog pages).
Public Class AspToolsTemplateAndContextMenuTests

    Private Const sAdmin As String = "wf00000000-0000-0000-0000-000000000001"

    Private Shared Function gsWebPath() As String
        Return IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "web"))
    End Function

    Private Shared Sub mExec(oClientInfo As ClientInfo, ParamArray asSQL() As String)
        For Each sSQL In asSQL
            DataMethods2.glDBExecute(oClientInfo, sSQL)
        Next
    End Sub

    ' The template's rows of buttons and lists; its fonts follow the print-form fonts, its own
    ' list goes into the placeholder select, and neither takes the other's entries.
    <Fact>
    Public Sub DefaultTemplateGivesTheEditorItsButtonsFontsAndList()
        Dim oClientInfo = goSession(sAdmin)
        oClientInfo.sAppPath = gsWebPath()
        Dim oEdit As New ASPTextEdit(oClientInfo, "Brief") With {.sTemplateName = "DEFAULT"}

        Dim sHTML = oEdit.sGetHTML()
        Assert.Contains("id='imgBold'", sHTML)
        Assert.Contains("id='imginserttable'", sHTML)
        Assert.Matches("<option value='Schmal2605'>Schmal 2605</option><option value='Georgia,serif'>Georgia</option><option value='Trebuchet MS,sans-serif'>Trebuchet MS</option></select>", sHTML)
        Assert.Contains("mOnCustomListComboSelectChange('Brief',this[this.selectedIndex].value);}catch(e){};"" ><option value='Sehr geehrte Damen und Herren,'>", sHTML)
        Assert.DoesNotContain("<option value='Georgia,serif'>Georgia</option><option value='Sehr geehrte", sHTML)
        Assert.Contains("id=""Clipboards_Brief""", sHTML)
    End Sub

    ' ADM's setting for customers hides the method Mail42, always shows Print42 (not shown in
    ' context menus by its row) and adds the dialog page Kontakte of BaseCustomers.
    <Fact>
    Public Sub EntityContextMenuFollowsTheUsersSettingForTheEntity()
        Dim oClientInfo = goSession(sAdmin)
        Dim asCleanUp = {"DELETE FROM tsEntityMethods WHERE MethodName IN ('Mail42', 'Print42', 'Call42')", "DELETE FROM tsBaseEditSettingMethods WHERE SettingID=4201",
            "DELETE FROM tsBaseEditSettingRegisters WHERE SettingID=4201", "DELETE FROM tsBaseEditSettings WHERE SettingID=4201",
            "UPDATE tsBaseEditPages SET PageName=NULL, PageDesc=NULL WHERE BaseEditName='BaseCustomers' AND PageIndex=2"}
        mExec(oClientInfo, asCleanUp)
        mExec(oClientInfo, "INSERT INTO tsEntityMethods (EntityName, MethodName, MethodIndex, MethodDesc, ShowInContext) VALUES " &
                "('Customers', 'Mail42', 4201, 'Mail senden', -1), ('Customers', 'Print42', 4202, 'Drucken', 0), ('Customers', 'Call42', 4203, 'Anrufen', -1)",
            "UPDATE tsEntityMethods SET NotEdition='*' WHERE MethodName IN ('Mail42', 'Print42', 'Call42')",
            "INSERT INTO tsBaseEditSettings (SettingID, EntityName, UserName, BaseEditName) VALUES (4201, 'Customers', 'ADM', 'BaseCustomers')",
            "INSERT INTO tsBaseEditSettingMethods (SettingID, MethodName, ShowInDialog, ShowInContext) VALUES (4201, 'Mail42', 0, 0), (4201, 'Print42', 0, -1)",
            "INSERT INTO tsBaseEditSettingRegisters (SettingID, TabName, ShowInDialog, ShowInContext) VALUES (4201, 'Kontakte', 0, -1)",
            "UPDATE tsBaseEditPages SET PageName='Kontakte', PageDesc='Ansprechpartner' WHERE BaseEditName='BaseCustomers' AND PageIndex=2")
        Try
            Dim sData As String = "", sDesc As String = ""
            Assert.True(AspCombo.gbGetEntityContextMenuData(oClientInfo, "Customers", False, False, False, True, sData, sDesc))
            Assert.StartsWith("4202;4203;;EDITPAGE_Kontakte;", sData)
            Assert.StartsWith("Drucken;Anrufen;;Ansprechpartner;", sDesc)
        Finally
            mExec(oClientInfo, asCleanUp)
        End Try
    End Sub

End Class
