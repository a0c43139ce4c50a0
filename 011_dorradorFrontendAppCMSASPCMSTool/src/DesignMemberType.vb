' Keeps member type rows in tdPrintFormsMemberTypes under the ID 1000 plus the site type ID, with
' design type 1. bAdd replaces rather than appends: it deletes any matching row and then inserts.
' Calling it twice therefore leaves one row holding the newer description. Errors are rethrown as
' wfAppException with the original message.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Sys.Data.DataTools

Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.StringFunctions

Friend Class DesignMemberType
	Public Shared Function bAdd(ByVal oClientInfo As ClientInfo, ByVal lSiteTypeID As Integer, ByVal sDesc As String) As Boolean

		Try
            ' Deleting first keeps re-adding from creating a second row; site type 4 always maps
            ' to the single row 1004.
            glDBDelete(oClientInfo, "tdPrintFormsMemberTypes", "DesignType=" & 1 & " AND MemberTypeID=" & 1000 + lSiteTypeID)
            Dim sSql As String
			sSql = "Insert tdPrintFormsMemberTypes(MemberTypeID,MemberTypeDesc,DesignType) VALUES(@1@,@2@,@3@)"
			sSql = Replace(sSql, "@1@", 1000 + lSiteTypeID, True)
			sSql = Replace(sSql, "@2@", gsStr2Sql(sDesc), True)
			sSql = Replace(sSql, "@3@", 1, True)
            glDBExecute(oClientInfo, sSql)
            Return True

        Catch ex As Exception
			bAdd = False
			Throw New wfAppException("Fehler bei Add DataMemberType:" & ex.Message)
		End Try

	End Function

	''' <summary>
	''' The filter has no DesignType condition, so a row with this MemberTypeID is removed under any
	''' design type.
	''' </summary>
	Public Shared Function bDelete(ByVal oClientInfo As ClientInfo, ByVal lSiteTypeID As Integer) As Boolean

		Try
            glDBDelete(oClientInfo, "tdPrintFormsMemberTypes", "MemberTypeID=" & 1000 + lSiteTypeID)


            Return True


        Catch ex As Exception
			bDelete = False
			Throw New wfAppException("Fehler bei Delete Datamembertype:" & ex.Message)
		End Try

	End Function

	''' <summary>
	''' Like bDelete, this matches on MemberTypeID alone. If no row exists, the update changes
	''' nothing and no row is created.
	''' </summary>
	Public Shared Function bUpdate(ByVal oClientInfo As ClientInfo, ByVal lSiteTypeID As Integer, ByVal sDesc As String) As Boolean

		Try

            glDBUpdate(oClientInfo, "tdPrintFormsMemberTypes", "MemberTypeDesc=" & gsStr2Sql(sDesc), "MemberTypeID=" & 1000 + lSiteTypeID)


            Return True


        Catch ex As Exception
			bUpdate = False
			Throw New wfAppException("Fehler bei Update Datamembertype:" & ex.Message)
		End Try

	End Function

End Class
