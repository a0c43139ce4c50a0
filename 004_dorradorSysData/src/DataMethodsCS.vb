''' <summary>
''' Stateless facade. Every shared overload forwards to DataMethods with the arguments in the same
''' order and fills any omitted trailing arguments with fixed defaults. This class checks, caches
''' and changes nothing, so any handling of empty, invalid or failing input belongs to DataMethods.
''' Changing a default here changes it for every caller of the shorter overloads.
''' </summary>
Public Class DataMethodsCS

	'********************************************************************************
	'Class Name:	DataMethodsCS.cls
	'Purpose:		Datentransferklassen
	'********************************************************************************
	Public Shared Function glGetDBCount(oClientInfo As ClientInfo, sTable As String) As Integer
		' Counts with field "*", an empty clause and the main data source, which makes this the
		' table-wide count.
		Return DataMethods.glGetDBCount(oClientInfo, sTable, "", "*", PublicEnums.wfEnumDataSources.wfDataSourceData)
	End Function

	''' <summary>
	''' sClause goes through as given. Passing "" gives the same call as the two-argument overload.
	''' </summary>
	Public Shared Function glGetDBCount(oClientInfo As ClientInfo, sTable As String, sClause As String) As Integer
		Return DataMethods.glGetDBCount(oClientInfo, sTable, sClause, "*", PublicEnums.wfEnumDataSources.wfDataSourceData)
	End Function

	''' <summary>
	''' sField replaces the "*" used by the shorter overloads. The clause and the data source keep
	''' their given or default values.
	''' </summary>
	Public Shared Function glGetDBCount(oClientInfo As ClientInfo, sTable As String, sClause As String, sField As String) As Integer
		Return DataMethods.glGetDBCount(oClientInfo, sTable, sClause, sField, PublicEnums.wfEnumDataSources.wfDataSourceData)
	End Function

	''' <summary>
	''' Full form of the count. Only this overload lets the caller pick the data source. All shorter
	''' ones fix wfDataSourceData.
	''' </summary>
	Public Shared Function glGetDBCount(oClientInfo As ClientInfo, sTable As String, sClause As String, sField As String, nDataSource As PublicEnums.wfEnumDataSources) As Integer
		Return DataMethods.glGetDBCount(oClientInfo, sTable, sClause, sField, nDataSource)
	End Function

	'============================================================================
	'CALLER: Module Specific
	'PURPOSE: Open Recordset for the speciefed SQL-String
	'============================================================================
	Public Shared Function grsGetDBRecordsetDirect(oClientInfo As ClientInfo, sQry As String) As Recordset
		' No data source is passed here, so the two-argument DataMethods overload decides which
		' source is used. Unlike the table-based overloads, this one does not pin
		' wfDataSourceData.
		Return DataMethods.grsGetDBRecordsetDirect(oClientInfo, sQry)
	End Function


	'============================================================================
	'CALLER: Module Specific
	'PURPOSE: Open Recordset for the speciefed SQL-String
	'============================================================================
	Public Shared Function grsGetDBRecordsetDirect(oClientInfo As ClientInfo, sQry As String, nDataSource As PublicEnums.wfEnumDataSources) As Recordset
		' sQry is handed on as a complete statement. This class adds no quoting or parameter
		' binding, so the caller supplies the finished SQL text.
		Return DataMethods.grsGetDBRecordsetDirect(oClientInfo, sQry, nDataSource)
	End Function


	'============================================================================
	'CALLER: Module Specific
	'PURPOSE: Open Recordset for the specefied Table
	'============================================================================
	Public Shared Function grsGetDBRecordset(oClientInfo As ClientInfo, sFields As String, sTable As String) As Recordset
		' Empty strings stand for no where-clause, no grouping and no ordering, so the whole table
		' is requested in the main data source.
		Return DataMethods.grsGetDBRecordset(oClientInfo, sFields, sTable, "", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData)
	End Function


	'============================================================================
	'CALLER:
	'PURPOSE: Open Recordset for the specefied Table and SQL-Where-Condititon
	'============================================================================
	Public Shared Function grsGetDBRecordset(oClientInfo As ClientInfo, sFields As String, sTable As String, sClause As String) As Recordset
		' sClause is a text fragment handed through unchanged. Grouping and ordering stay empty.
		Return DataMethods.grsGetDBRecordset(oClientInfo, sFields, sTable, sClause, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData)
	End Function


	'============================================================================
	'CALLER:
	'PURPOSE: Open Recordset for the specefied Table and SQL-Where-Condititon
	'============================================================================
	Public Shared Function grsGetDBRecordset(oClientInfo As ClientInfo, sFields As String, sTable As String, sClause As String, sGroup As String) As Recordset
		' Grouping is passed without ordering. To order as well, use the six-argument overload.
		Return DataMethods.grsGetDBRecordset(oClientInfo, sFields, sTable, sClause, sGroup, "", PublicEnums.wfEnumDataSources.wfDataSourceData)
	End Function


	'============================================================================
	'CALLER:
	'PURPOSE: Open Recordset for the specified Table and SQL-Where-Condititon
	'============================================================================
	Public Shared Function grsGetDBRecordset(oClientInfo As ClientInfo, sFields As String, sTable As String, sClause As String, sGroup As String, sOrder As String) As Recordset
		' sOrder is the last text fragment. The data source is still fixed to wfDataSourceData.
		Return DataMethods.grsGetDBRecordset(oClientInfo, sFields, sTable, sClause, sGroup, sOrder, PublicEnums.wfEnumDataSources.wfDataSourceData)
	End Function


	'============================================================================
	'CALLER:
	'PURPOSE: Open Recordset for the specified Table and SQL-Where-Condititon
	'============================================================================
	Public Shared Function grsGetDBRecordset(oClientInfo As ClientInfo, sFields As String, sTable As String, sClause As String, sGroup As String, sOrder As String, nDataSource As PublicEnums.wfEnumDataSources) As Recordset
		' Full form for plain recordsets. All shorter grsGetDBRecordset overloads end here with
		' their defaults filled in.
		Return DataMethods.grsGetDBRecordset(oClientInfo, sFields, sTable, sClause, sGroup, sOrder, nDataSource)
	End Function


	'============================================================================
	'CALLER: Module Specific
	'PURPOSE: Open Recordset for the speciefed SQL-String
	'============================================================================
	Public Shared Function grsGetDBRecordsetDirectCache(oClientInfo As ClientInfo, sQry As String) As Recordset
		' As with the uncached direct call, no data source is supplied, so the choice is left to
		' the two-argument DataMethods overload.
		Return DataMethods.grsGetDBRecordsetDirectCache(oClientInfo, sQry)
	End Function


	'============================================================================
	'CALLER: Module Specific
	'PURPOSE: Open Recordset for the speciefed SQL-String
	'============================================================================
	Public Shared Function grsGetDBRecordsetDirectCache(oClientInfo As ClientInfo, sQry As String, nDataSource As PublicEnums.wfEnumDataSources) As Recordset
		' Cached direct call with an explicit data source. sQry is passed unchanged.
		Return DataMethods.grsGetDBRecordsetDirectCache(oClientInfo, sQry, nDataSource)
	End Function


	'============================================================================
	'CALLER: Module Specific
	'PURPOSE: Get a definite Value for the specefied Field and Table
	'============================================================================
	Public Shared Function gsGetDBValueCache(oClientInfo As ClientInfo, sField As String, sTable As String) As String
		' The default handed on is an empty string, with no clause and the main data source. Pass
		' a distinct sDefault where an empty stored value must be told apart from the default.
		Return DataMethods.gsGetDBValueCache(oClientInfo, sField, sTable, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData)
	End Function


	'============================================================================
	'CALLER:
	'PURPOSE: Get a definite Value for the specified Field, Table and SQL-Clause
	'============================================================================
	Public Shared Function gsGetDBValueCache(oClientInfo As ClientInfo, sField As String, sTable As String, sClause As String) As String
		' The clause goes through unchanged. The default stays "".
		Return DataMethods.gsGetDBValueCache(oClientInfo, sField, sTable, sClause, "", PublicEnums.wfEnumDataSources.wfDataSourceData)
	End Function


	'============================================================================
	'CALLER:
	'PURPOSE: Get a definite Value for the specified Field, Table and SQL-Clause
	'============================================================================
	Public Shared Function gsGetDBValueCache(oClientInfo As ClientInfo, sField As String, sTable As String, sClause As String, sDefault As String) As String
		' sDefault is passed as given, including Nothing.
		Return DataMethods.gsGetDBValueCache(oClientInfo, sField, sTable, sClause, sDefault, PublicEnums.wfEnumDataSources.wfDataSourceData)
	End Function


	'============================================================================
	'CALLER:
	'PURPOSE: Get a definite Value for the specified Field, Table and SQL-Clause
	'============================================================================
	Public Shared Function gsGetDBValueCache(oClientInfo As ClientInfo, sField As String, sTable As String, sClause As String, sDefault As String, nDataSource As PublicEnums.wfEnumDataSources) As String
		' Full form for cached string reads. The shorter overloads fill in "" and
		' wfDataSourceData.
		Return DataMethods.gsGetDBValueCache(oClientInfo, sField, sTable, sClause, sDefault, nDataSource)
	End Function


	'============================================================================
	'CALLER: Module Specific
	'PURPOSE: Open Recordset for the specefied Table
	'============================================================================
	Public Shared Function grsGetDBRecordsetCache(oClientInfo As ClientInfo, sFields As String, sTable As String) As Recordset
		' Cached counterpart of grsGetDBRecordset. It uses the same defaults: empty clause, group
		' and order, and the main data source.
		Return DataMethods.grsGetDBRecordsetCache(oClientInfo, sFields, sTable, "", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData)
	End Function


	'============================================================================
	'CALLER:
	'PURPOSE: Open Recordset for the specefied Table and SQL-Where-Condititon
	'============================================================================
	Public Shared Function grsGetDBRecordsetCache(oClientInfo As ClientInfo, sFields As String, sTable As String, sClause As String) As Recordset
		' Only the clause is supplied. Group and order stay empty.
		Return DataMethods.grsGetDBRecordsetCache(oClientInfo, sFields, sTable, sClause, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData)
	End Function


	'============================================================================
	'CALLER:
	'PURPOSE: Open Recordset for the specefied Table and SQL-Where-Condititon
	'============================================================================
	Public Shared Function grsGetDBRecordsetCache(oClientInfo As ClientInfo, sFields As String, sTable As String, sClause As String, sGroup As String) As Recordset
		' Grouping is passed without ordering.
		Return DataMethods.grsGetDBRecordsetCache(oClientInfo, sFields, sTable, sClause, sGroup, "", PublicEnums.wfEnumDataSources.wfDataSourceData)
	End Function


	'============================================================================
	'CALLER:
	'PURPOSE: Open Recordset for the specified Table and SQL-Where-Condititon
	'============================================================================
	Public Shared Function grsGetDBRecordsetCache(oClientInfo As ClientInfo, sFields As String, sTable As String, sClause As String, sGroup As String, sOrder As String) As Recordset
		' The data source is still fixed to wfDataSourceData.
		Return DataMethods.grsGetDBRecordsetCache(oClientInfo, sFields, sTable, sClause, sGroup, sOrder, PublicEnums.wfEnumDataSources.wfDataSourceData)
	End Function


	'============================================================================
	'CALLER:
	'PURPOSE: Open Recordset for the specified Table and SQL-Where-Condititon
	'============================================================================
	Public Shared Function grsGetDBRecordsetCache(oClientInfo As ClientInfo, sFields As String, sTable As String, sClause As String, sGroup As String, sOrder As String, nDataSource As PublicEnums.wfEnumDataSources) As Recordset
		' Full form for cached recordsets. The argument order matches grsGetDBRecordset, so the
		' two can be swapped for each other.
		Return DataMethods.grsGetDBRecordsetCache(oClientInfo, sFields, sTable, sClause, sGroup, sOrder, nDataSource)
	End Function


	'============================================================================
	'CALLER: Module Specific
	'PURPOSE: Open Recordset for the speciefed SQL-String
	'============================================================================
	Public Shared Function grsGetDBRecordsetPageDirect(oClientInfo As ClientInfo, lPage As Integer, lPageSize As Integer, sQry As String) As Recordset
		' lPage and lPageSize go through unchanged with no range check here, so zero, negative or
		' oversized values reach DataMethods as given. No data source is passed either, so
		' DataMethods chooses it.
		Return DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sQry)
	End Function


	'============================================================================
	'CALLER: Module Specific
	'PURPOSE: Open Recordset for the speciefed SQL-String
	'============================================================================
	Public Shared Function grsGetDBRecordsetPageDirect(oClientInfo As ClientInfo, lPage As Integer, lPageSize As Integer, sQry As String, nDataSource As PublicEnums.wfEnumDataSources) As Recordset
		' Same paged direct call, with the data source chosen by the caller rather than by
		' DataMethods.
		Return DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sQry, nDataSource)
	End Function


	'============================================================================
	'CALLER: Module Specific
	'PURPOSE: Open Recordset for the specefied Table
	'============================================================================
	Public Shared Function grsGetDBRecordsetPage(oClientInfo As ClientInfo, lPage As Integer, lPageSize As Integer, sFields As String, sTable As String) As Recordset
		' The paging arguments come before the field list in every page overload. Swapping lPage
		' and lPageSize still compiles, because both are Integer.
		Return DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sFields, sTable, "", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData)
	End Function


	'============================================================================
	'CALLER:
	'PURPOSE: Open Recordset for the specefied Table and SQL-Where-Condititon
	'============================================================================
	Public Shared Function grsGetDBRecordsetPage(oClientInfo As ClientInfo, lPage As Integer, lPageSize As Integer, sFields As String, sTable As String, sClause As String) As Recordset
		' The clause is added. Group and order stay empty, and the data source stays
		' wfDataSourceData.
		Return DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sFields, sTable, sClause, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData)
	End Function


	'============================================================================
	'CALLER:
	'PURPOSE: Open Recordset for the specefied Table and SQL-Where-Condititon
	'============================================================================
	Public Shared Function grsGetDBRecordsetPage(oClientInfo As ClientInfo, lPage As Integer, lPageSize As Integer, sFields As String, sTable As String, sClause As String, sGroup As String) As Recordset
		' Grouping is passed without ordering for the requested page.
		Return DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sFields, sTable, sClause, sGroup, "", PublicEnums.wfEnumDataSources.wfDataSourceData)
	End Function


	'============================================================================
	'CALLER:
	'PURPOSE: Open Recordset for the specified Table and SQL-Where-Condititon
	'============================================================================
	Public Shared Function grsGetDBRecordsetPage(oClientInfo As ClientInfo, lPage As Integer, lPageSize As Integer, sFields As String, sTable As String, sClause As String, sGroup As String, sOrder As String) As Recordset
		' sOrder is passed as given. What decides which rows fall on a page lies in DataMethods,
		' not here.
		Return DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sFields, sTable, sClause, sGroup, sOrder, PublicEnums.wfEnumDataSources.wfDataSourceData)
	End Function


	'============================================================================
	'CALLER:
	'PURPOSE: Open Recordset for the specified Table and SQL-Where-Condititon
	'============================================================================
	Public Shared Function grsGetDBRecordsetPage(oClientInfo As ClientInfo, lPage As Integer, lPageSize As Integer, sFields As String, sTable As String, sClause As String, sGroup As String, sOrder As String, nDataSource As PublicEnums.wfEnumDataSources) As Recordset
		' Full form for paged recordsets. Every shorter page overload ends here.
		Return DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sFields, sTable, sClause, sGroup, sOrder, nDataSource)
	End Function


	'============================================================================
	'CALLER: Module Specific
	'PURPOSE: Get a definite Value for the specefied Field and Table
	'============================================================================
	Public Shared Function gvntGetDBValue(oClientInfo As ClientInfo, sField As String, sTable As String) As Object
		' The default handed on is Nothing. Each typed reader below passes a value of its own type
		' instead, such as "", 0, 0D, 0.0, False or Date.MinValue.
		Return DataMethods.gvntGetDBValue(oClientInfo, sField, sTable, "", Nothing, PublicEnums.wfEnumDataSources.wfDataSourceData)
	End Function


	'============================================================================
	'CALLER:
	'PURPOSE: Get a definite Value for the specefied Field, Table and SQL-Clause
	'============================================================================
	Public Shared Function gvntGetDBValue(oClientInfo As ClientInfo, sField As String, sTable As String, sClause As String) As Object
		' The clause goes through unchanged. The default stays Nothing.
		Return DataMethods.gvntGetDBValue(oClientInfo, sField, sTable, sClause, Nothing, PublicEnums.wfEnumDataSources.wfDataSourceData)
	End Function


	'============================================================================
	'CALLER:
	'PURPOSE: Get a definite Value for the specefied Field, Table and SQL-Clause
	'============================================================================
	Public Shared Function gvntGetDBValue(oClientInfo As ClientInfo, sField As String, sTable As String, sClause As String, vntDefault As Object) As Object
		' vntDefault is typed Object, so any value, boxed or Nothing, is passed on as given.
		Return DataMethods.gvntGetDBValue(oClientInfo, sField, sTable, sClause, vntDefault, PublicEnums.wfEnumDataSources.wfDataSourceData)
	End Function


	'============================================================================
	'CALLER:
	'PURPOSE: Get a definite Value for the specefied Field, Table and SQL-Clause
	'============================================================================
	Public Shared Function gvntGetDBValue(oClientInfo As ClientInfo, sField As String, sTable As String, sClause As String, vntDefault As Object, nDataSource As PublicEnums.wfEnumDataSources) As Object
		' Full form for untyped reads. The shorter overloads fill in "", Nothing and
		' wfDataSourceData.
		Return DataMethods.gvntGetDBValue(oClientInfo, sField, sTable, sClause, vntDefault, nDataSource)
	End Function

	'============================================================================
	'CALLER: Module Specific
	'PURPOSE: Get a definite Value for the specefied Field and Table
	'============================================================================
	Public Shared Function glGetDBValue(oClientInfo As ClientInfo, sField As String, sTable As String) As Integer
		' Integer reader. The default handed on is 0, so a stored 0 and the default cannot be told
		' apart without a distinct lDefault.
		Return DataMethods.glGetDBValue(oClientInfo, sField, sTable, "", 0, PublicEnums.wfEnumDataSources.wfDataSourceData)
	End Function


	'============================================================================
	'CALLER:
	'PURPOSE: Get a definite Value for the specefied Field, Table and SQL-Clause
	'============================================================================
	Public Shared Function glGetDBValue(oClientInfo As ClientInfo, sField As String, sTable As String, sClause As String) As Integer
		' The clause goes through unchanged. The default stays 0.
		Return DataMethods.glGetDBValue(oClientInfo, sField, sTable, sClause, 0, PublicEnums.wfEnumDataSources.wfDataSourceData)
	End Function


	'============================================================================
	'CALLER:
	'PURPOSE: Get a definite Value for the specefied Field, Table and SQL-Clause
	'============================================================================
	Public Shared Function glGetDBValue(oClientInfo As ClientInfo, sField As String, sTable As String, sClause As String, lDefault As Integer) As Integer
		' lDefault is passed as given. The data source is fixed to wfDataSourceData.
		Return DataMethods.glGetDBValue(oClientInfo, sField, sTable, sClause, lDefault, PublicEnums.wfEnumDataSources.wfDataSourceData)
	End Function


	'============================================================================
	'CALLER:
	'PURPOSE: Get a definite Value for the specefied Field, Table and SQL-Clause
	'============================================================================
	Public Shared Function glGetDBValue(oClientInfo As ClientInfo, sField As String, sTable As String, sClause As String, lDefault As Integer, nDataSource As PublicEnums.wfEnumDataSources) As Integer
		' Full form for Integer reads.
		Return DataMethods.glGetDBValue(oClientInfo, sField, sTable, sClause, lDefault, nDataSource)
	End Function


	'============================================================================
	'CALLER: Module Specific
	'PURPOSE: Get a definite Value for the specefied Field and Table
	'============================================================================
	Public Shared Function gsGetDBValue(oClientInfo As ClientInfo, sField As String, sTable As String) As String
		' String reader. The default handed on is "", with no clause.
		Return DataMethods.gsGetDBValue(oClientInfo, sField, sTable, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData)
	End Function


	'============================================================================
	'CALLER:
	'PURPOSE: Get a definite Value for the specefied Field, Table and SQL-Clause
	'============================================================================
	Public Shared Function gsGetDBValue(oClientInfo As ClientInfo, sField As String, sTable As String, sClause As String) As String
		' The clause goes through unchanged. The default stays "".
		Return DataMethods.gsGetDBValue(oClientInfo, sField, sTable, sClause, "", PublicEnums.wfEnumDataSources.wfDataSourceData)
	End Function


	'============================================================================
	'CALLER:
	'PURPOSE: Get a definite Value for the specefied Field, Table and SQL-Clause
	'============================================================================
	Public Shared Function gsGetDBValue(oClientInfo As ClientInfo, sField As String, sTable As String, sClause As String, sDefault As String) As String
		' sDefault is passed as given, including Nothing.
		Return DataMethods.gsGetDBValue(oClientInfo, sField, sTable, sClause, sDefault, PublicEnums.wfEnumDataSources.wfDataSourceData)
	End Function


	'============================================================================
	'CALLER:
	'PURPOSE: Get a definite Value for the specefied Field, Table and SQL-Clause
	'============================================================================
	Public Shared Function gsGetDBValue(oClientInfo As ClientInfo, sField As String, sTable As String, sClause As String, sDefault As String, nDataSource As PublicEnums.wfEnumDataSources) As String
		' Full form for uncached string reads. The cached counterpart is gsGetDBValueCache.
		Return DataMethods.gsGetDBValue(oClientInfo, sField, sTable, sClause, sDefault, nDataSource)
	End Function


	'============================================================================
	'CALLER: Module Specific
	'PURPOSE: Get a definite Value for the specefied Field and Table
	'============================================================================
	Public Shared Function gcGetDBValue(oClientInfo As ClientInfo, sField As String, sTable As String) As Decimal
		' The 0D literal keeps the default typed as Decimal, matching the return type.
		Return DataMethods.gcGetDBValue(oClientInfo, sField, sTable, "", 0D, PublicEnums.wfEnumDataSources.wfDataSourceData)
	End Function


	'============================================================================
	'CALLER:
	'PURPOSE: Get a definite Value for the specefied Field, Table and SQL-Clause
	'============================================================================
	Public Shared Function gcGetDBValue(oClientInfo As ClientInfo, sField As String, sTable As String, sClause As String) As Decimal
		' The clause goes through unchanged. The default stays 0D.
		Return DataMethods.gcGetDBValue(oClientInfo, sField, sTable, sClause, 0D, PublicEnums.wfEnumDataSources.wfDataSourceData)
	End Function


	'============================================================================
	'CALLER:
	'PURPOSE: Get a definite Value for the specefied Field, Table and SQL-Clause
	'============================================================================
	Public Shared Function gcGetDBValue(oClientInfo As ClientInfo, sField As String, sTable As String, sClause As String, cDefault As Decimal) As Decimal
		' cDefault is passed as given. The data source is fixed.
		Return DataMethods.gcGetDBValue(oClientInfo, sField, sTable, sClause, cDefault, PublicEnums.wfEnumDataSources.wfDataSourceData)
	End Function


	'============================================================================
	'CALLER:
	'PURPOSE: Get a definite Value for the specefied Field, Table and SQL-Clause
	'============================================================================
	Public Shared Function gcGetDBValue(oClientInfo As ClientInfo, sField As String, sTable As String, sClause As String, cDefault As Decimal, nDataSource As PublicEnums.wfEnumDataSources) As Decimal
		' Full form for Decimal reads.
		Return DataMethods.gcGetDBValue(oClientInfo, sField, sTable, sClause, cDefault, nDataSource)
	End Function


	'============================================================================
	'CALLER: Module Specific
	'PURPOSE: Get a definite Value for the specefied Field and Table
	'============================================================================
	Public Shared Function gdGetDBValue(oClientInfo As ClientInfo, sField As String, sTable As String) As Double
		' Double reader. The default handed on is 0.0.
		Return DataMethods.gdGetDBValue(oClientInfo, sField, sTable, "", 0.0, PublicEnums.wfEnumDataSources.wfDataSourceData)
	End Function


	'============================================================================
	'CALLER:
	'PURPOSE: Get a definite Value for the specefied Field, Table and SQL-Clause
	'============================================================================
	Public Shared Function gdGetDBValue(oClientInfo As ClientInfo, sField As String, sTable As String, sClause As String) As Double
		' The clause goes through unchanged. The default stays 0.0.
		Return DataMethods.gdGetDBValue(oClientInfo, sField, sTable, sClause, 0.0, PublicEnums.wfEnumDataSources.wfDataSourceData)
	End Function


	'============================================================================
	'CALLER:
	'PURPOSE: Get a definite Value for the specefied Field, Table and SQL-Clause
	'============================================================================
	Public Shared Function gdGetDBValue(oClientInfo As ClientInfo, sField As String, sTable As String, sClause As String, dDefault As Double) As Double
		' dDefault is passed as given. The data source is fixed.
		Return DataMethods.gdGetDBValue(oClientInfo, sField, sTable, sClause, dDefault, PublicEnums.wfEnumDataSources.wfDataSourceData)
	End Function


	'============================================================================
	'CALLER:
	'PURPOSE: Get a definite Value for the specefied Field, Table and SQL-Clause
	'============================================================================
	Public Shared Function gdGetDBValue(oClientInfo As ClientInfo, sField As String, sTable As String, sClause As String, dDefault As Double, nDataSource As PublicEnums.wfEnumDataSources) As Double
		' Full form for Double reads.
		Return DataMethods.gdGetDBValue(oClientInfo, sField, sTable, sClause, dDefault, nDataSource)
	End Function


	'============================================================================
	'CALLER: Module Specific
	'PURPOSE: Get a definite Value for the specefied Field and Table
	'============================================================================
	Public Shared Function gbGetDBValue(oClientInfo As ClientInfo, sField As String, sTable As String) As Boolean
		' Boolean reader. The default handed on is False, so a stored False and the default look
		' the same to the caller.
		Return DataMethods.gbGetDBValue(oClientInfo, sField, sTable, "", False, PublicEnums.wfEnumDataSources.wfDataSourceData)
	End Function


	'============================================================================
	'CALLER:
	'PURPOSE: Get a definite Value for the specefied Field, Table and SQL-Clause
	'============================================================================
	Public Shared Function gbGetDBValue(oClientInfo As ClientInfo, sField As String, sTable As String, sClause As String) As Boolean
		' The clause goes through unchanged. The default stays False.
		Return DataMethods.gbGetDBValue(oClientInfo, sField, sTable, sClause, False, PublicEnums.wfEnumDataSources.wfDataSourceData)
	End Function


	'============================================================================
	'CALLER:
	'PURPOSE: Get a definite Value for the specefied Field, Table and SQL-Clause
	'============================================================================
	Public Shared Function gbGetDBValue(oClientInfo As ClientInfo, sField As String, sTable As String, sClause As String, bDefault As Boolean) As Boolean
		' Pass True as bDefault where the absence of a value should read as True.
		Return DataMethods.gbGetDBValue(oClientInfo, sField, sTable, sClause, bDefault, PublicEnums.wfEnumDataSources.wfDataSourceData)
	End Function


	'============================================================================
	'CALLER:
	'PURPOSE: Get a definite Value for the specefied Field, Table and SQL-Clause
	'============================================================================
	Public Shared Function gbGetDBValue(oClientInfo As ClientInfo, sField As String, sTable As String, sClause As String, bDefault As Boolean, nDataSource As PublicEnums.wfEnumDataSources) As Boolean
		' Full form for Boolean reads.
		Return DataMethods.gbGetDBValue(oClientInfo, sField, sTable, sClause, bDefault, nDataSource)
	End Function


	'============================================================================
	'CALLER: Module Specific
	'PURPOSE: Get a definite Value for the specefied Field and Table
	'============================================================================
	Public Shared Function gdtGetDBValue(oClientInfo As ClientInfo, sField As String, sTable As String) As Date
		' Date.MinValue is the default for the shorter overloads. A caller that needs to tell an
		' absent date from a real one compares against Date.MinValue, or passes its own dtDefault.
		Return DataMethods.gdtGetDBValue(oClientInfo, sField, sTable, "", Date.MinValue, PublicEnums.wfEnumDataSources.wfDataSourceData)
	End Function

	'============================================================================
	'CALLER:
	'PURPOSE: Get a definite Value for the specefied Field, Table and SQL-Clause
	'============================================================================
	Public Shared Function gdtGetDBValue(oClientInfo As ClientInfo, sField As String, sTable As String, sClause As String) As Date
		' The clause goes through unchanged. The default stays Date.MinValue.
		Return DataMethods.gdtGetDBValue(oClientInfo, sField, sTable, sClause, Date.MinValue, PublicEnums.wfEnumDataSources.wfDataSourceData)
	End Function


	'============================================================================
	'CALLER:
	'PURPOSE: Get a definite Value for the specefied Field, Table and SQL-Clause
	'============================================================================
	Public Shared Function gdtGetDBValue(oClientInfo As ClientInfo, sField As String, sTable As String, sClause As String, dtDefault As Date) As Date
		' dtDefault is passed as given. The data source is fixed.
		Return DataMethods.gdtGetDBValue(oClientInfo, sField, sTable, sClause, dtDefault, PublicEnums.wfEnumDataSources.wfDataSourceData)
	End Function


	'============================================================================
	'CALLER:
	'PURPOSE: Get a definite Value for the specefied Field, Table and SQL-Clause
	'============================================================================
	Public Shared Function gdtGetDBValue(oClientInfo As ClientInfo, sField As String, sTable As String, sClause As String, dtDefault As Date, nDataSource As PublicEnums.wfEnumDataSources) As Date
		' Full form for Date reads.
		Return DataMethods.gdtGetDBValue(oClientInfo, sField, sTable, sClause, dtDefault, nDataSource)
	End Function


	'============================================================================
	'CALLER: Module Specific
	'PURPOSE: Test if a Record for the specified Field and the specified Table
	'         is existing
	'============================================================================
	Public Shared Function gbDBExists(oClientInfo As ClientInfo, sField As String, sTable As String) As Boolean
		' An empty clause is handed on, so this asks about the table as a whole in the main data
		' source.
		Return DataMethods.gbDBExists(oClientInfo, sField, sTable, "", PublicEnums.wfEnumDataSources.wfDataSourceData)
	End Function


	'============================================================================
	'CALLER: Module Specific
	'PURPOSE: Test if a Record for the specified Field, the specified Table and the
	'         specified Where-Condition is existing
	'============================================================================
	Public Shared Function gbDBExists(oClientInfo As ClientInfo, sField As String, sTable As String, sClause As String) As Boolean
		' sClause goes through unchanged. The data source is fixed to wfDataSourceData.
		Return DataMethods.gbDBExists(oClientInfo, sField, sTable, sClause, PublicEnums.wfEnumDataSources.wfDataSourceData)
	End Function


	'============================================================================
	'CALLER: Module Specific
	'PURPOSE: Test if a Record for the specified Field, the specified Table and the
	'         specified Where-Condition is existing
	'============================================================================
	Public Shared Function gbDBExists(oClientInfo As ClientInfo, sField As String, sTable As String, sClause As String, nDataSource As PublicEnums.wfEnumDataSources) As Boolean
		' Full form for the existence test. It is the only one that takes a data source.
		Return DataMethods.gbDBExists(oClientInfo, sField, sTable, sClause, nDataSource)
	End Function


	'============================================================================
	'CALLER: Module Specific
	'PURPOSE: Open Recordset for the speciefed SQL-String
	'============================================================================
	Public Shared Function gfrsGetFastRecordsetDirect(oClientInfo As ClientInfo, sQry As String) As FastRecordset
		' No data source is supplied here, so DataMethods picks it, unlike gfrsGetFastRecordset,
		' which pins wfDataSourceData.
		Return DataMethods.gfrsGetFastRecordsetDirect(oClientInfo, sQry)
	End Function


	'============================================================================
	'CALLER: Module Specific
	'PURPOSE: Open Recordset for the speciefed SQL-String
	'============================================================================
	Public Shared Function gfrsGetFastRecordsetDirect(oClientInfo As ClientInfo, sQry As String, nDataSource As PublicEnums.wfEnumDataSources) As FastRecordset
		' Fast direct call with an explicit data source. sQry is passed unchanged.
		Return DataMethods.gfrsGetFastRecordsetDirect(oClientInfo, sQry, nDataSource)
	End Function


	'============================================================================
	'CALLER: Module Specific
	'PURPOSE: Open Recordset for the specefied Table
	'============================================================================
	Public Shared Function gfrsGetFastRecordset(oClientInfo As ClientInfo, sFields As String, sTable As String) As FastRecordset
		' Fast counterpart of grsGetDBRecordset, with the same defaults of empty clause, group and
		' order, and the main data source.
		Return DataMethods.gfrsGetFastRecordset(oClientInfo, sFields, sTable, "", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData)
	End Function


	'============================================================================
	'CALLER:
	'PURPOSE: Open Recordset for the specefied Table and SQL-Where-Condititon
	'============================================================================
	Public Shared Function gfrsGetFastRecordset(oClientInfo As ClientInfo, sFields As String, sTable As String, sClause As String) As FastRecordset
		' Only the clause is supplied. Group and order stay empty.
		Return DataMethods.gfrsGetFastRecordset(oClientInfo, sFields, sTable, sClause, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData)
	End Function


	'============================================================================
	'CALLER:
	'PURPOSE: Open Recordset for the specefied Table and SQL-Where-Condititon
	'============================================================================
	Public Shared Function gfrsGetFastRecordset(oClientInfo As ClientInfo, sFields As String, sTable As String, sClause As String, sGroup As String) As FastRecordset
		' Grouping is passed without ordering.
		Return DataMethods.gfrsGetFastRecordset(oClientInfo, sFields, sTable, sClause, sGroup, "", PublicEnums.wfEnumDataSources.wfDataSourceData)
	End Function


	'============================================================================
	'CALLER:
	'PURPOSE: Open Recordset for the specified Table and SQL-Where-Condititon
	'============================================================================
	Public Shared Function gfrsGetFastRecordset(oClientInfo As ClientInfo, sFields As String, sTable As String, sClause As String, sGroup As String, sOrder As String) As FastRecordset
		' The data source is still fixed to wfDataSourceData.
		Return DataMethods.gfrsGetFastRecordset(oClientInfo, sFields, sTable, sClause, sGroup, sOrder, PublicEnums.wfEnumDataSources.wfDataSourceData)
	End Function


	'============================================================================
	'CALLER:
	'PURPOSE: Open Recordset for the specefied Table and SQL-Where-Condititon
	'============================================================================
	Public Shared Function gfrsGetFastRecordset(oClientInfo As ClientInfo, sFields As String, sTable As String, sClause As String, sGroup As String, sOrder As String, nDataSource As PublicEnums.wfEnumDataSources) As FastRecordset
		' Full form for fast recordsets. The argument order matches grsGetDBRecordset.
		Return DataMethods.gfrsGetFastRecordset(oClientInfo, sFields, sTable, sClause, sGroup, sOrder, nDataSource)
	End Function


	'============================================================================
	'CALLER: Module Specific
	'PURPOSE: Open Recordset for the speciefed SQL-String
	'============================================================================
	Public Shared Function gfrsGetFastRecordsetDirectCache(oClientInfo As ClientInfo, sQry As String) As FastRecordset
		' The data source is left to the two-argument DataMethods overload, as with the other
		' direct calls that take only a query.
		Return DataMethods.gfrsGetFastRecordsetDirectCache(oClientInfo, sQry)
	End Function


	'============================================================================
	'CALLER: Module Specific
	'PURPOSE: Open Recordset for the speciefed SQL-String
	'============================================================================
	Public Shared Function gfrsGetFastRecordsetDirectCache(oClientInfo As ClientInfo, sQry As String, nDataSource As PublicEnums.wfEnumDataSources) As FastRecordset
		' Cached fast direct call with an explicit data source.
		Return DataMethods.gfrsGetFastRecordsetDirectCache(oClientInfo, sQry, nDataSource)
	End Function


	'============================================================================
	'CALLER: Module Specific
	'PURPOSE: Open Recordset for the specefied Table
	'============================================================================
	Public Shared Function gfrsGetFastRecordsetCache(oClientInfo As ClientInfo, sFields As String, sTable As String) As FastRecordset
		' Cached fast recordset with empty clause, group and order, and the main data source.
		Return DataMethods.gfrsGetFastRecordsetCache(oClientInfo, sFields, sTable, "", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData)
	End Function


	'============================================================================
	'CALLER:
	'PURPOSE: Open Recordset for the specefied Table and SQL-Where-Condititon
	'============================================================================
	Public Shared Function gfrsGetFastRecordsetCache(oClientInfo As ClientInfo, sFields As String, sTable As String, sClause As String) As FastRecordset
		' Only the clause is supplied. Group and order stay empty.
		Return DataMethods.gfrsGetFastRecordsetCache(oClientInfo, sFields, sTable, sClause, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData)
	End Function


	'============================================================================
	'CALLER:
	'PURPOSE: Open Recordset for the specefied Table and SQL-Where-Condititon
	'============================================================================
	Public Shared Function gfrsGetFastRecordsetCache(oClientInfo As ClientInfo, sFields As String, sTable As String, sClause As String, sGroup As String) As FastRecordset
		' Grouping is passed without ordering.
		Return DataMethods.gfrsGetFastRecordsetCache(oClientInfo, sFields, sTable, sClause, sGroup, "", PublicEnums.wfEnumDataSources.wfDataSourceData)
	End Function


	'============================================================================
	'CALLER:
	'PURPOSE: Open Recordset for the specified Table and SQL-Where-Condititon
	'============================================================================
	Public Shared Function gfrsGetFastRecordsetCache(oClientInfo As ClientInfo, sFields As String, sTable As String, sClause As String, sGroup As String, sOrder As String) As FastRecordset
		' The data source is still fixed to wfDataSourceData.
		Return DataMethods.gfrsGetFastRecordsetCache(oClientInfo, sFields, sTable, sClause, sGroup, sOrder, PublicEnums.wfEnumDataSources.wfDataSourceData)
	End Function


	'============================================================================
	'CALLER:
	'PURPOSE: Open Recordset for the specefied Table and SQL-Where-Condititon
	'============================================================================
	Public Shared Function gfrsGetFastRecordsetCache(oClientInfo As ClientInfo, sFields As String, sTable As String, sClause As String, sGroup As String, sOrder As String, nDataSource As PublicEnums.wfEnumDataSources) As FastRecordset
		' Full form for cached fast recordsets. Every shorter gfrsGetFastRecordsetCache overload
		' ends here.
		Return DataMethods.gfrsGetFastRecordsetCache(oClientInfo, sFields, sTable, sClause, sGroup, sOrder, nDataSource)
	End Function

End Class
