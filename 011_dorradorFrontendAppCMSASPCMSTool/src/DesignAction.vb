' Maintains design-type-1 rows in tdPrintFormsActions and tdPrintFormsActionGroups, keyed by
' member type IDs formed as 1000 plus a site type ID (site type 7 is stored as 1007). Adding an
' action first looks for an identical row and otherwise takes the next ActionID after the current
' maximum. Deletions narrow by member type, group, action text or info-view group description. In
' the action methods every failure is rethrown as a wfAppException carrying the original message,
' so callers see errors as exceptions rather than as a False result. lGetGroupID and bAddGroup
' have no such handler.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Sys.Data.DataTools

Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.StringFunctions

Imports dorrador.Sys.Data.PublicEnums

Friend Class DesignAction
	''' <summary>
	''' An existing row counts as a duplicate only when description, text, group, design type and
	''' offset member type all match, so the same text with another description gets a new row. The
	''' method returns True both when the row already existed and when it inserted one.
	''' </summary>
	Public Shared Function bAdd(ByVal oClientInfo As ClientInfo, ByVal lMemberTypeID As Integer, ByVal sDesc As String, ByVal sActionText As String, Optional ByVal lGroupID As Integer = -1) As Boolean

		Try
			Dim lNewActionID As Integer


			Dim sFilter As String
			sFilter = "ActionDesc=" & gsStr2Sql(sDesc)
			sFilter = sFilter & " and ActionText=" & gsStr2Sql(sActionText)
			sFilter = sFilter & " and GroupID=" & lGroupID
            sFilter = sFilter & " and DesignType=" & 1
            sFilter = sFilter & " and MemberTypeID=" & 1000 + lMemberTypeID

			If gbDBExists(oClientInfo, "ActionID", "tdPrintFormsActions", sFilter, wfEnumDataSources.wfDataSourceData) Then
				Return True
			End If


			' The new ID is one above the highest ActionID among design-type-1 rows, so a current
			' maximum of 42 gives 43.
			lNewActionID = glGetDBValue(oClientInfo, "max(ActionID)", "tdPrintFormsActions", "DesignType=" & 1, 0, wfEnumDataSources.wfDataSourceData)
			lNewActionID += 1

			Dim sSql As String
			' Each placeholder is replaced in turn; text values pass through gsStr2Sql, numbers go
			' in unquoted, and DesignType is fixed at 1 in the template.
			sSql = "INSERT tdPrintFormsActions(ActionID,MemberTypeID,ActionDesc,ActionText,GroupID,DesignType) VALUES(@1@,@2@,@3@,@4@,@5@,1)"
			sSql = Replace(sSql, "@1@", lNewActionID, True)
			sSql = Replace(sSql, "@2@", 1000 + lMemberTypeID, True)
			sSql = Replace(sSql, "@3@", gsStr2Sql(sDesc), True)
			sSql = Replace(sSql, "@4@", gsStr2Sql(sActionText), True)
			sSql = Replace(sSql, "@5@", lGroupID, True)
            glDBExecute(oClientInfo, sSql)
            Return True

        Catch ex As Exception
			bAdd = False
			Throw New wfAppException("Fehler bei bAdd Design Action:" & ex.Message)
		End Try

	End Function

	''' <summary>
	''' With an empty sActionText no text filter is added, so every design-type-1 action of the
	''' member type is removed; otherwise only rows with that text are removed.
	''' </summary>
	Public Shared Function bDelete(ByVal oClientInfo As ClientInfo, ByVal lMemberTypeID As Integer, ByVal sActionText As String) As Boolean

		Dim sTextFilter As String = ""

		Try
			If sActionText <> "" Then
				sTextFilter = " AND ActionText=" & gsStr2Sql(sActionText)
			End If
            glDBDelete(oClientInfo, "tdPrintFormsActions", "MemberTypeID=" & 1000 + lMemberTypeID & sTextFilter & " AND DesignType=" & 1)
            Return True


        Catch ex As Exception
			bDelete = False
			Throw New wfAppException("Fehler bei bDelete Design Action:" & ex.Message)
		End Try

	End Function
	''' <summary>
	''' Removes all design-type-1 actions of the member type whatever their group or text.
	''' </summary>
	Public Shared Function bDeleteMemberType(ByVal oClientInfo As ClientInfo, ByVal lSiteTypeID As Integer) As Boolean

		Try
            glDBDelete(oClientInfo, "tdPrintFormsActions", "MemberTypeID=" & 1000 + lSiteTypeID & " AND DesignType=" & 1)
            Return True


        Catch ex As Exception
			bDeleteMemberType = False
			Throw New wfAppException("Fehler bei bDeleteMemberType Design Action:" & ex.Message)
		End Try

	End Function

	''' <summary>
	''' Same as bDeleteMemberType but limited to the one group, for example GroupID 5 on member type
	''' 1003.
	''' </summary>
	Public Shared Function bDeleteMemberTypeGroup(ByVal oClientInfo As ClientInfo, ByVal lSiteTypeID As Integer, ByVal lGroupID As Integer) As Boolean

		Try
            glDBDelete(oClientInfo, "tdPrintFormsActions", "MemberTypeID=" & 1000 + lSiteTypeID & " AND DesignType=" & 1 & " AND GroupID=" & lGroupID)
            Return True


        Catch ex As Exception
			bDeleteMemberTypeGroup = False
			Throw New wfAppException("Fehler bei bDeleteMemberTypeGroup  Design Action:" & ex.Message)
		End Try

	End Function

    ''' <summary>
    ''' Removes only actions whose GroupID is 1000 or more, which is the range lGetGroupID assigns
    ''' to the groups it creates.
    ''' </summary>
    Public Shared Function bDeleteMemberTypeDataViewCommands(ByVal oClientInfo As ClientInfo, ByVal lSiteTypeID As Integer) As Boolean

        Try
            glDBDelete(oClientInfo, "tdPrintFormsActions", "MemberTypeID=" & 1000 + lSiteTypeID & " AND DesignType=" & 1 & " AND GroupID>=1000")
            Return True


        Catch ex As Exception
            bDeleteMemberTypeDataViewCommands = False
            Throw New wfAppException("Fehler bei bDeleteMemberTypeDataViewCommands Design Action:" & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Deletes the member type's actions whose group description appears in tsInfoViewGroups, plus
    ''' any action in GroupID 999.
    ''' </summary>
    Public Shared Function bDeleteMemberTypeInfoViewCommands(ByVal oClientInfo As ClientInfo, ByVal lSiteTypeID As Integer) As Boolean

        Try

            Dim sAllvGroups As String = String.Empty
            Dim rs As Recordset = grsGetDBRecordset(oClientInfo, "InfoViewGroupDesc", "tsInfoViewGroups", String.Empty, String.Empty, String.Empty, wfEnumDataSources.wfDataSourceData)
            ' Each description is quoted by gsStr2Sql and followed by a comma, building the IN
            ' list one group at a time.
            While Not rs.EOF
                sAllvGroups &= gsStr2Sql(rs(0).sValue) & ","
                rs.MoveNext()
            End While
            rs.Close()
            ' Drops the trailing comma left by the loop, giving a list like (a,b) of gsStr2Sql
            ' values. With no groups the list is (NULL), which matches no description.
            If sAllvGroups.Length > 0 Then sAllvGroups = Mid(sAllvGroups, 1, sAllvGroups.Length - 1) Else sAllvGroups = "NULL"
            sAllvGroups = "(" & sAllvGroups & ")"

            ' With the LEFT JOIN, an action that has no group row has a null GroupDesc and fails
            ' the IN test, so it is deleted only through the GroupID=999 branch.
            Dim sSql As String = "DELETE tdPrintFormsActions FROM tdPrintFormsActions LEFT JOIN tdPrintFormsActionGroups ON tdPrintFormsActions.GroupID=tdPrintFormsActionGroups.GroupID  WHERE MemberTypeID=" & 1000 + lSiteTypeID & " AND tdPrintFormsActions.DesignType=" & 1 & " AND (GroupDesc IN " & sAllvGroups & " OR tdPrintFormsActions.GroupID=999)"
            glDBExecute(oClientInfo, sSql)
            Return True


        Catch ex As Exception
            bDeleteMemberTypeInfoViewCommands = False
            Throw New wfAppException("Fehler bei bDeleteMemberTypeDataPartCommands Design Action:" & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Removes this action text under every member type of design type 1, not just one.
    ''' </summary>
    Public Shared Function bDeleteText(ByVal oClientInfo As ClientInfo, ByVal sActionText As String) As Boolean

		Try
            glDBDelete(oClientInfo, "tdPrintFormsActions", "ActionText=" & gsStr2Sql(sActionText) & " AND DesignType=" & 1)
            Return True


        Catch ex As Exception
			bDeleteText = False
			Throw New wfAppException("Fehler bei bDeleteText DesignAction:" & ex.Message)
		End Try

	End Function

	''' <summary>
	''' Rows are found by their old text across all member types, and each one gets the new
	''' description and new text.
	''' </summary>
	Public Shared Function bUpdate(ByVal oClientInfo As ClientInfo, ByVal sDesc As String, ByVal sActionText As String, ByVal sActionTextOld As String) As Boolean

		Try
            glDBUpdate(oClientInfo, "tdPrintFormsActions", "ActionDesc=" & gsStr2Sql(sDesc) & ",ActionText=" & gsStr2Sql(sActionText), "ActionText=" & gsStr2Sql(sActionTextOld) & " AND DesignType=" & 1)
            Return True

        Catch ex As Exception
			bUpdate = False
			Throw New wfAppException("Fehler bei bUpdate DesignAction:" & ex.Message)
		End Try

	End Function

	''' <summary>
	''' Looks a group up by description within design type 1; when the lookup gives 0 and
	''' bWithCreate is False, 0 is returned.
	''' </summary>
	Public Shared Function lGetGroupID(ByVal oClientInfo As ClientInfo, ByVal sGroupName As String, ByVal bWithCreate As Boolean) As Integer

		lGetGroupID = glGetDBValue(oClientInfo, "GroupID", "tdPrintFormsActionGroups", "DesignType=" & 1 & " AND GroupDesc=" & gsStr2Sql(sGroupName), 0, wfEnumDataSources.wfDataSourceData)

		If lGetGroupID = 0 And bWithCreate Then
			' A new ID is the current maximum plus one, raised to at least 1000: a maximum of 12
			' gives 13, which becomes 1000, while 1004 gives 1005.
			lGetGroupID = glGetDBValue(oClientInfo, "isnull(max(GroupID),0) + 1  as NextGroup", "tdPrintFormsActionGroups", "DesignType=" & 1, 1000, wfEnumDataSources.wfDataSourceData)
			If lGetGroupID < 1000 Then
				lGetGroupID = 1000
			End If
			glDBExecute(oClientInfo, "Insert into tdPrintFormsActionGroups(GroupID,GroupDesc,DesignType) " & " Values(" & lGetGroupID & "," & gsStr2Sql(sGroupName) & ",1)")

		End If
	End Function

	''' <summary>
	''' The existence check uses GroupID alone, without design type or description, so a taken ID
	''' writes nothing yet still returns True. Database errors here propagate unwrapped because
	''' there is no Try block.
	''' </summary>
	Public Shared Function bAddGroup(ByVal oClientInfo As ClientInfo, ByVal sGroupDesc As String, ByVal lGroupID As Integer) As Boolean

		If Not gbDBExists(oClientInfo, "GroupID", "tdPrintFormsActionGroups", "GroupID=" & lGroupID, wfEnumDataSources.wfDataSourceData) Then
			Dim sSql As String

			sSql = "INSERT tdPrintFormsActionGroups(GroupID,GroupDesc,DesignType)VALUES($01,$02,1)"
			sSql = Replace(sSql, "$01", lGroupID, True)
			sSql = Replace(sSql, "$02", gsStr2Sql(sGroupDesc), True)
            glDBExecute(oClientInfo, sSql)

		End If

		Return True

	End Function

End Class
