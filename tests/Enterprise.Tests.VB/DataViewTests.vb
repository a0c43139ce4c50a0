Imports System.Data
Imports Xunit
Imports dorrador.Sys.Data
Imports dorrador.Sys.DataConnection
Imports DesignerTools = dorrador.FrontendSystem.DataView.DataViewTools

' 049 dorrador.Sys.DataViews and 012 dorrador.FrontendSystem.DataView on the database that
' db/setup.sh prepares, from the session that db/schema.sql holds as a successful login leaves it.
' The test views DVTestProducts and DVTestGroups read tdProducts and tdProductGroups, joined by the
' product group.
Public Class DataViewTests

    Private Const sClientID As String = "wf00000000-0000-0000-0000-000000000001"

    ' The view definitions, products DV-1 to DV-3 in groups DVG1/DVG2, and user data view 9301:
    ' both views inner joined, ProductNumber containing "DV-" and group tree "01", newest first.
    Private Shared Function goPrepare() As ClientInfo
        Dim oClientInfo = goSession(sClientID)
        For Each sTable In {"tsDataViewTables", "tsDataViewReferences", "tsDataViewFields"}
            DataMethods2.glDBDelete(oClientInfo, sTable, "DataViewName LIKE 'DVTest%'")
        Next
        For Each sTable In {"tsUserDataViewTables", "tsUserDataViewReferences", "tsUserDataViewClauses", "tsUserDataViewFieldUsage", "tsUserDataViews"}
            DataMethods2.glDBDelete(oClientInfo, sTable, "UserDataViewID IN (SELECT UserDataViewID FROM tsUserDataViews WHERE UserDataViewDesc LIKE 'DVTest%')")
        Next
        DataMethods2.glDBDelete(oClientInfo, "tdProducts", "ProductID BETWEEN 9301 AND 9303")
        DataMethods2.glDBDelete(oClientInfo, "tdProductGroups", "ProductGroupName LIKE 'DVG%'")
        For Each sSQL In {
            "INSERT INTO tsDataViewTables(DataViewName,DataViewDesc,TableName,PrimaryKeyName) VALUES ('DVTestProducts','Artikel','tdProducts','ProductID'),('DVTestGroups','Gruppen','tdProductGroups','ProductGroupName')",
            "INSERT INTO tsDataViewReferences(DataViewName,ReferenceViewName,ReferenceSource,ReferenceTarget) VALUES ('DVTestProducts','DVTestGroups','ProductGroup','ProductGroupName')",
            "INSERT INTO tsDataViewFields(DataViewName,FieldName,FieldDesc,FieldType,Category) VALUES ('DVTestProducts','ProductNumber','Artikelnummer',0,'*'),('DVTestGroups','ProductGroupTree','Baum',0,'*')",
            "INSERT INTO tdProductGroups(ProductGroupName,ProductGroupTree) VALUES ('DVG1','01'),('DVG2','02')",
            "INSERT INTO tdProducts(ProductID,ProductNumber,ProductGroup) VALUES (9301,'DV-1','DVG1'),(9302,'DV-2','DVG2'),(9303,'DV-3','DVG1')",
            "INSERT INTO tsUserDataViews(UserDataViewID,UserDataViewDesc,OrderField) VALUES (9301,'DVTest','tdProducts.ProductNumber DESC')",
            "INSERT INTO tsUserDataViewTables(UserDataViewID,DataViewName) VALUES (9301,'DVTestProducts'),(9301,'DVTestGroups')",
            "INSERT INTO tsUserDataViewReferences(UserDataViewID,DataViewName,ReferenceViewName,JoinType) VALUES (9301,'DVTestProducts','DVTestGroups',1)",
            "INSERT INTO tsUserDataViewClauses(UserDataViewClauseID,UserDataViewID,DataViewName,FieldName,ClauseType,CompareType,CompareValue) VALUES (9301,9301,'DVTestProducts','ProductNumber',0,8,'DV-'),(9302,9301,'DVTestGroups','ProductGroupTree',0,0,'01')"}
            DataMethods2.glDBExecute(oClientInfo, sSQL)
        Next
        Return oClientInfo
    End Function

    ' 049: the view is loaded, its fields added, and its data read through the system event that
    ' reaches GeneralSource, with the user's clauses, join and order.
    <Fact>
    Public Sub UserDataViewReadsItsRowsThroughGeneralSource()
        Dim oClientInfo = goPrepare()
        Dim oDataView As New dorrador.Sys.DataViews.DataView
        Assert.True(oDataView.bInit(oClientInfo, 9301))
        Assert.True(oDataView.bAddDataFields(oClientInfo, "DVTestProducts.ProductNumber;DVTestGroups.ProductGroupTree"))
        ' The first table by name leads; the join is read from the reference the other way round.
        Assert.Equal("tdProductGroups INNER JOIN tdProducts ON tdProducts.ProductGroup = tdProductGroups.ProductGroupName ",
                     dorrador.Sys.DataViews.DataViewTools.gsGetDataViewDBTables(oClientInfo, oDataView))

        Assert.True(oDataView.bReadData(oClientInfo))

        Dim rs = oDataView.rsData
        Assert.Equal("DV-3", rs("DVTestProducts_ProductNumber").sValue)
        Assert.Equal("01", rs("DVTestGroups_ProductGroupTree").sValue)
        rs.MoveNext()
        Assert.Equal("DV-1", rs("DVTestProducts_ProductNumber").sValue)
        rs.MoveNext()
        Assert.True(rs.EOF)
        Assert.Equal(2, oClientInfo.oSessionCache.glGetValue("DataView", "9301", "RecordCount", 0))
    End Sub

    ' 012: the designer creates a view, adds both tables (the reference join comes with the
    ' second), sets the join and a descending order field and a clause, copies and deletes it.
    <Fact>
    Public Sub DesignedDataViewIsCopiedAndDeleted()
        Dim oClientInfo = goPrepare()
        Dim lID = DesignerTools.glCreateUserDataView(oClientInfo, "DVTest designed")
        Assert.NotEqual(0, lID)
        Assert.True(DesignerTools.gbAddUserDataViewTable(oClientInfo, lID, "DVTestProducts"))
        Assert.True(DesignerTools.gbAddUserDataViewTable(oClientInfo, lID, "DVTestGroups"))
        Assert.True(DesignerTools.gbSetRefJoinType(oClientInfo, lID, "DVTestProducts", "DVTestGroups", 1))
        Assert.True(DesignerTools.gbAddUserDataViewOrderField(oClientInfo, lID, "DVTestProducts_ProductNumber"))
        Assert.True(DesignerTools.gbMakeUserDataViewOrderFieldDesc(oClientInfo, lID, "DVTestProducts_ProductNumber"))
        Assert.NotEqual(0, DesignerTools.glSaveDataViewClause(oClientInfo, lID, -1, "DVTestProducts", "ProductNumber", 0, 8, "DV-"))

        Dim lCopy = DesignerTools.glCopyUserDataView(oClientInfo, lID, "DVTest copy")

        Assert.Equal("tdProducts.ProductNumber DESC", DataMethods.gsGetDBValue(oClientInfo, "OrderField", "tsUserDataViews", "UserDataViewID=" & lCopy))
        Assert.Equal(2, DataMethods.glGetDBCount(oClientInfo, "tsUserDataViewTables", "UserDataViewID=" & lCopy))
        Assert.Equal(1, DataMethods.glGetDBValue(oClientInfo, "JoinType", "tsUserDataViewReferences", "UserDataViewID=" & lCopy & " AND DataViewName='DVTestProducts' AND ReferenceViewName='DVTestGroups'"))
        Assert.Equal("DV-", DataMethods.gsGetDBValue(oClientInfo, "CompareValue", "tsUserDataViewClauses", "UserDataViewID=" & lCopy))

        Assert.True(DesignerTools.gbDeleteUserDataView(oClientInfo, lCopy))
        Assert.False(DataMethods.gbDBExists(oClientInfo, "UserDataViewID", "tsUserDataViewTables", "UserDataViewID=" & lCopy))
        Assert.False(DataMethods.gbDBExists(oClientInfo, "UserDataViewID", "tsUserDataViews", "UserDataViewID=" & lCopy))
    End Sub

    ' 012: a table taken out of a copy takes the copy's join with it and leaves the original's.
    <Fact>
    Public Sub TableRemovedFromOneViewKeepsTheOtherViewsJoin()
        Dim oClientInfo = goPrepare()
        Dim lCopy = DesignerTools.glCopyUserDataView(oClientInfo, 9301, "DVTest copy")
        DesignerTools.gbDelUserDataViewTable(oClientInfo, lCopy, "DVTestGroups")
        Assert.False(DataMethods.gbDBExists(oClientInfo, "UserDataViewID", "tsUserDataViewReferences", "UserDataViewID=" & lCopy))
        Assert.True(DataMethods.gbDBExists(oClientInfo, "UserDataViewID", "tsUserDataViewReferences", "UserDataViewID=9301"))
    End Sub

    ' 049: a clause on a date and time field (type 4) compares the field instead of being dropped.
    <Fact>
    Public Sub DateTimeClauseComparesTheField()
        Dim oClientInfo = goPrepare()
        Dim oClause As New dorrador.Sys.DataViews.DataClause
        oClause.sDataViewName = "DVTestProducts"
        oClause.sFieldName = "CreationDate"
        oClause.lFieldType = 4
        oClause.lCompareType = 3
        oClause.sCompareValue = "2024-01-02 10:00:00"
        Assert.StartsWith("tdProducts.CreationDate >= ", oClause.sClause(oClientInfo))
    End Sub

End Class
