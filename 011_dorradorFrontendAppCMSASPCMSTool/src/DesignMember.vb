' Links CMS layouts to print form members: a layout's DesignerID column holds the member ID.
' Adding creates a section through glCreateNewSection under member type 1000 plus the site type,
' then stores the returned ID on the layout. Delete and update read that DesignerID back before
' touching the member tables. Every failure is rethrown as a wfAppException with the original
' message.
Imports dorrador.FrontendApp.Print.ToolFunctions

Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataMethods2

Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.StringFunctions

Imports dorrador.Sys.Data.PublicEnums

Friend Class DesignMember
	''' <summary>
	''' The member type is passed as a string, so site type 3 becomes "1003". The layout row is
	''' updated only after the new section's ID is known.
	''' </summary>
	Public Shared Function bAdd(ByVal oClientInfo As ClientInfo, ByVal lLayoutID As Integer, ByVal sDesc As String, ByVal lSiteTypeID As Integer) As Boolean

		Try

			Dim lNewMemberID As Integer
			lNewMemberID = dorrador.BusinessTasks.PrintServices.Section.glCreateNewSection(oClientInfo, sDesc, CStr(1000 + lSiteTypeID))

            glDBUpdate(oClientInfo, "tdCMSLayouts", "DesignerID=" & lNewMemberID, "LayoutID=" & lLayoutID)

            Return True

        Catch ex As Exception
			bAdd = False
			Throw New wfAppException("Fehler bei bAdd DesignMember:" & ex.Message)
		End Try

	End Function

	''' <summary>
	''' Content rows are deleted before the member row itself. The layout row and its DesignerID
	''' value are left unchanged.
	''' </summary>
	Public Shared Function bDelete(ByVal oClientInfo As ClientInfo, ByVal lLayoutID As Integer) As Boolean

		Try
			Dim lMemberID As Integer = glGetDBValue(oClientInfo, "DesignerID", "tdCMSLayouts", "LayoutID=" & lLayoutID, 0, wfEnumDataSources.wfDataSourceData)

            glDBDelete(oClientInfo, "tdPrintFormsMemberContent", "MemberID=" & lMemberID)
            glDBDelete(oClientInfo, "tdPrintFormMembers", "MemberID=" & lMemberID)
            Return True

        Catch ex As Exception
			bDelete = False
			Throw New wfAppException("Fehler bei bDelete DesignMember:" & ex.Message)
		End Try

	End Function

	''' <summary>
	''' Rewrites both description and member type of the member that the layout points to; the
	''' layout itself is not changed.
	''' </summary>
	Public Shared Function bUpdate(ByVal oClientInfo As ClientInfo, ByVal lLayoutID As Integer, ByVal sDesc As String, ByVal lSiteTypeID As Integer) As Boolean

		Try
            Dim lMemberID As Integer = glGetDBValue(oClientInfo, "DesignerID", "tdCMSLayouts", "LayoutID=" & lLayoutID, 0, wfEnumDataSources.wfDataSourceData)
            glDBUpdate(oClientInfo, "tdPrintFormMembers", "MemberDesc=" & gsStr2Sql(sDesc) & " , MemberTypeID=" & 1000 + lSiteTypeID, "MemberID=" & lMemberID)

            Return True


        Catch ex As Exception
			bUpdate = False
			Throw New wfAppException("Fehler bei bUpdate DesignMember:" & ex.Message)
		End Try

	End Function
End Class
