' Loads one data view's definition from its tsDataViewTables row into public fields, then resolves
' the entity name on demand through the session cache, falling back to the database. bInit must
' run first, since it stores the ClientInfo that sEntityName uses.
Imports dorrador.Sys.Data
Public Class DataViewTable

	Public sDataViewName As String
	Public sDataViewDesc As String
	Public sTableName As String
	Public bDivisionDependency As Boolean
	Public sPrimaryKeyName As String
	Public lPrimaryKeyType As Integer
	Public sDefaultClause, sEdition As String
	Public lEntityID As Integer
	Public bEntityPermissions, bCMSPermissions As Boolean
	Public sLanguageField As String
	''' <summary>
	''' Kept by bInit so sEntityName can reach the session cache and the database later.
	''' </summary>
	Private moClientInfo As ClientInfo

	Public Function bInit(ByVal oClientInfo As ClientInfo, ByVal sDataViewName As String) As Boolean

		Dim oRs As Recordset

		moClientInfo = oClientInfo

		oRs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tsDataViewTables", "DataViewName=" & DataTools.gsStr2Sql(sDataViewName), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData)
		' With no matching row, the fields keep their earlier values and the function ends without
		' Return, so it yields False.
		If oRs.EOF Then
			oRs.Close()
			oClientInfo.LogSysEvent("Dataview: Illegal DataViewName " & sDataViewName)
		Else
			Me.sDataViewName = oRs("DataViewName").sValue
			Me.sDataViewDesc = oRs("DataViewDesc").sValue
			Me.sTableName = oRs("TableName").sValue
			Me.bDivisionDependency = oRs("DivisionDependency").bValue
			Me.sPrimaryKeyName = oRs("PrimaryKeyName").sValue
			Me.lPrimaryKeyType = oRs("PrimaryKeyType").lValue
			Me.sDefaultClause = oRs("DefaultClause").sValue
			Me.sEdition = oRs("Edition").sValue
			Me.lEntityID = oRs("EntityID").lValue
			Me.bEntityPermissions = oRs("EntityPermissions").bValue
			Me.bCMSPermissions = oRs("CMSPermissions").bValue
			Me.sLanguageField = oRs("LanguageField").sValue

			oRs.Close()

			Return True

		End If

	End Function

	Public ReadOnly Property sEntityName() As String
		Get

			' Zero means no entity, so no lookup is made.
			If Me.lEntityID = 0 Then
				Return ""
			Else
				sEntityName = moClientInfo.oSessionCache.gsGetValue("Entity", "EntityName", CStr(Me.lEntityID), "")
				' An empty cached value counts as a miss, so an empty name is cached but still
				' queried again on the next call.
				If sEntityName = "" Then
					sEntityName = DataMethods.gsGetDBValue(moClientInfo, "EntityName", "tsEntities", "EntityID=" & CStr(Me.lEntityID), "", PublicEnums.wfEnumDataSources.wfDataSourceData)
					moClientInfo.oSessionCache.gbSetValue("Entity", "EntityName", CStr(Me.lEntityID), sEntityName)
				End If
			End If
		End Get
	End Property

End Class
