Imports dorrador.Sys.Tools

Public Class ClientValues


    'Finds the value stored in tsClientValues for the current client
    'where ValueName = sValueName.


    Public Shared Function gbSetClientValue(ByVal oClientInfo As ClientInfo, ByVal sValueName As String, ByVal vntValue As Object) As Boolean
        'sets the value of a clientvalue as a string
        Dim sValue As String = ""
        If Not DataTypeFunctions.IsDBNull(vntValue) Then sValue = CType(vntValue, String)

        Dim sSql As String
        Dim sWhere As String = "ClientID=@ClientID AND ValueName=@ValueName"

        Dim oParams As New QueryParams()
        oParams.AddParamString("ClientID", oClientInfo.sClientID)
        oParams.AddParamString("ValueName", sValueName)
        oParams.AddParamString("NewValue", sValue)

        ' Updates the row when it exists and inserts it otherwise. The values go through
        ' parameters, never into the SQL text.
        If DataMethods.gbDBExistsPQ(oClientInfo, "ValueName", "tsClientValues", sWhere, oParams, PublicEnums.wfEnumDataSources.wfDataSourceGlobal) Then
            Call DataMethods2.glDBUpdatePQ(oClientInfo, "tsClientValues", "ClientValue=@NewValue", sWhere, oParams, PublicEnums.wfEnumDataSources.wfDataSourceGlobal)
        Else
            sSql = "INSERT INTO tsClientValues(ClientID,ValueName,ClientValue) " & " VALUES (@ClientID,@ValueName,@NewValue)"
            Try
                ' An insert failure makes the function return False.
                Call DataMethods2.glDBExecutePQ(oClientInfo, sSql, oParams, PublicEnums.wfEnumDataSources.wfDataSourceGlobal, True)
            Catch
                Return False
            End Try
        End If
        Return True
    End Function
    Public Shared Function gvntGetClientValue(ByVal oClientInfo As ClientInfo, ByVal sValueName As String, Optional ByVal vntDefault As Object = Nothing) As Object
        'get the value for a clientname
        Dim sWhere As String = "ClientID=@ClientID AND ValueName=@ValueName"

        Dim oParams As New QueryParams()
        oParams.AddParamString("ClientID", oClientInfo.sClientID)
        oParams.AddParamString("ValueName", sValueName)
        Dim vntDefaultValue As Object
        ' A missing value comes back as DBNull unless a default is given.
        If vntDefault Is Nothing Then vntDefaultValue = DBNull.Value Else vntDefaultValue = vntDefault

        Return DataMethods.gvntGetDBValuePQ(oClientInfo, "ClientValue", "tsClientValues", sWhere, oParams, vntDefaultValue, PublicEnums.wfEnumDataSources.wfDataSourceGlobal)
    End Function
    Public Shared Function gsGetClientValue(ByVal oClientInfo As ClientInfo, ByVal sValueName As String, Optional ByVal sDefault As String = "") As String
        Dim sWhere As String = "ClientID=@ClientID AND ValueName=@ValueName"

        Dim oParams As New QueryParams()
        oParams.AddParamString("ClientID", oClientInfo.sClientID)
        oParams.AddParamString("ValueName", sValueName)
        Return DataMethods.gsGetDBValuePQ(oClientInfo, "ClientValue", "tsClientValues", sWhere, oParams, sDefault, PublicEnums.wfEnumDataSources.wfDataSourceGlobal)

    End Function
    Public Shared Function glGetClientValue(ByVal oClientInfo As ClientInfo, ByVal sValueName As String, Optional ByVal lDefault As Integer = 0) As Integer
        'get the value for a clientname
        Dim sWhere As String = "ClientID=@ClientID AND ValueName=@ValueName"

        Dim oParams As New QueryParams()
        oParams.AddParamString("ClientID", oClientInfo.sClientID)
        oParams.AddParamString("ValueName", sValueName)
        Return DataMethods.glGetDBValuePQ(oClientInfo, "ClientValue", "tsClientValues", sWhere, oParams, lDefault, PublicEnums.wfEnumDataSources.wfDataSourceGlobal)

    End Function
    Public Shared Function gcGetClientValue(ByVal oClientInfo As ClientInfo, ByVal sValueName As String, Optional ByVal cDefault As Decimal = 0) As Decimal
        'get the value for a clientname
        Dim sWhere As String = "ClientID=@ClientID AND ValueName=@ValueName"

        Dim oParams As New QueryParams()
        oParams.AddParamString("ClientID", oClientInfo.sClientID)
        oParams.AddParamString("ValueName", sValueName)

        Return DataMethods.gcGetDBValuePQ(oClientInfo, "ClientValue", "tsClientValues", sWhere, oParams, cDefault, PublicEnums.wfEnumDataSources.wfDataSourceGlobal)
    End Function


    'Deletes the value with the given name for the current client in tsClientValues.


    Public Shared Function gbClearClientValue(ByVal oClientInfo As ClientInfo, ByVal sValueName As String) As Boolean
        'clear ClientValue
        Dim sWhere As String

        Dim oParams As New QueryParams()
        oParams.AddParamString("ClientID", oClientInfo.sClientID)
        oParams.AddParamString("ValueName", sValueName)
        ' A % in the name switches to LIKE, so "ClientValueList_%" deletes every list for this
        ' client. Without %, the name must match exactly.
        If StringFunctions.InStr(1, sValueName, "%", True) <> 0 Then
            sWhere = "ClientID=@ClientID AND ValueName like @ValueName"
        Else
            sWhere = "ClientID=@ClientID AND ValueName=@ValueName"
        End If


        Call DataMethods2.glDBDeletePQ(oClientInfo, "tsClientValues", sWhere, oParams, PublicEnums.wfEnumDataSources.wfDataSourceGlobal)
        Return True          'Yes we're done

    End Function

    Public Shared Function gbClearClientValues(ByVal oClientInfo As ClientInfo) As Boolean
        'clear ClientValue
        Dim sWhere As String


        Dim oParams As New QueryParams()
        oParams.AddParamString("ClientID", oClientInfo.sClientID)
        sWhere = "ClientID=@ClientID"

        ' Deletes every stored value for this client ID.
        Call DataMethods2.glDBDeletePQ(oClientInfo, "tsClientValues", sWhere, oParams, PublicEnums.wfEnumDataSources.wfDataSourceGlobal)
        Return True          'Yes we're done

    End Function
    ''' <summary>
    ''' Adds items to our list, note that an item is only added if it doesnt already exist, does not differentiate case!
    ''' </summary>
    ''' <param name="oClientInfo"></param>
    ''' <param name="sItemList"></param>
    ''' <param name="sItems"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function gsAddClientValueListItems(ByVal oClientInfo As ClientInfo, ByVal sItemList As String, ByVal sItems As String) As String
        'Adds an item into our client values list
        'The items are maintained within a ';' separated list
        'each user has a seperat eset of listcontrols
        'call with sItemList - the items are categorised by the listname
        Dim sName() As String : sName = StringFunctions.Split(sItems, ";")
        Dim sCurrentList As String

        ' Lists are stored under "ClientValueList_" plus the list name as one ';'-joined
        ' string.
        sCurrentList = gsGetClientValue(oClientInfo, "ClientValueList_" & sItemList)
        Dim lLoop As Integer
        For lLoop = 0 To BasicFunctions.UBound(sName)
            'check if the item already exists before we add it again
            'add ; at beginning and end to searc string to cope with empty first and last item
            If StringFunctions.InStr(-1, ";" & sCurrentList & ";", ";" & sName(lLoop) & ";", True) = 0 Then
                If sCurrentList <> "" Then sCurrentList = sCurrentList & ";"
                sCurrentList = sCurrentList & sName(lLoop)
            End If
        Next lLoop
        gbSetClientValue(oClientInfo, "ClientValueList_" & sItemList, sCurrentList)
        Return sCurrentList

    End Function

    ''' <summary>
    ''' add an item to the list of listitems obtained by calling gsGetClientValueList
    ''' </summary>
    ''' <param name="oClientInfo"></param>
    ''' <param name="sItemList">list name to add the item to</param>
    ''' <param name="sItem">item to add</param>
    ''' <returns>returns the new listitems string</returns>
    ''' <remarks></remarks>
    Public Shared Function gsAddClientValueListItem(ByVal oClientInfo As ClientInfo, ByVal sItemList As String, ByVal sItem As String) As String


        Dim sItemListVal As String

        sItemListVal = gsGetClientValue(oClientInfo, "ClientValueList_" & sItemList)
        ' The whole list is written back even when the item was already present.
        If StringFunctions.InStr(-1, ";" & sItemListVal & ";", ";" & sItem & ";", True) = 0 Then
            If sItemListVal <> "" Then sItemListVal = sItemListVal & ";"
            sItemListVal = sItemListVal & sItem
        End If
        gbSetClientValue(oClientInfo, "ClientValueList_" & sItemList, sItemListVal)
        Return sItemListVal
    End Function
    Public Shared Function gsRemoveClientValueListItem(ByVal oClientInfo As ClientInfo, ByVal sItemList As String, ByVal sItem As String) As String


        Dim sItemListVal As String, sNewItemListVal As String

        sItemListVal = gsGetClientValue(oClientInfo, "ClientValueList_" & sItemList)
        ' Wrapping with ';' lets the first and last items match like the others. For example,
        ' "a;b;c" minus "b" becomes ";a;c;", then the wrapping is stripped to give "a;c".
        ' Removing the only item leaves "".
        sNewItemListVal = ";" & sItemListVal & ";"
        sNewItemListVal = StringFunctions.Replace(sNewItemListVal, ";" & sItem & ";", ";", True)
        sNewItemListVal = StringFunctions.Mid(sNewItemListVal, 2)
        If sNewItemListVal <> "" Then
            sNewItemListVal = StringFunctions.Left(sNewItemListVal, StringFunctions.Len(sNewItemListVal) - 1)
        End If
        gbSetClientValue(oClientInfo, "ClientValueList_" & sItemList, sNewItemListVal)

        ' Returns the list as read before the removal, not the stored result.
        Return sItemListVal

    End Function

    Public Shared Function gsRemoveClientValueListItems(ByVal oClientInfo As ClientInfo, ByVal sItemList As String, ByVal sItems As String) As String

        Dim sItemListVal As String, sNewItemListVal As String

        sItemListVal = gsGetClientValue(oClientInfo, "ClientValueList_" & sItemList)
        sNewItemListVal = ";" & sItemListVal & ";"

        Dim sName() As String : sName = StringFunctions.Split(sItems, ";")

        Dim lLoop As Integer
        For lLoop = 0 To BasicFunctions.UBound(sName)

            sNewItemListVal = StringFunctions.Replace(sNewItemListVal, ";" & sName(lLoop) & ";", ";", True)
        Next lLoop
        sNewItemListVal = StringFunctions.Mid(sNewItemListVal, 2)
        If sNewItemListVal <> "" Then sNewItemListVal = StringFunctions.Left(sNewItemListVal, StringFunctions.Len(sNewItemListVal) - 1)
        gbSetClientValue(oClientInfo, "ClientValueList_" & sItemList, sNewItemListVal)


        ' Returns the list as read before the removals.
        Return sItemListVal
    End Function

    Public Shared Function gsGetClientValueList(ByVal oClientInfo As ClientInfo, ByVal sItemList As String) As String
        Return gsGetClientValue(oClientInfo, "ClientValueList_" & sItemList)
    End Function
    ''' <summary>
    ''' clear value list items
    ''' </summary>
    ''' <param name="oClientInfo"></param>
    ''' <param name="sItemList">name of itemlist to clear</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function gbClearClientValueList(ByVal oClientInfo As ClientInfo, ByVal sItemList As String) As Boolean


        gbClearClientValue(oClientInfo, "ClientValueList_" & sItemList)

        Return True
    End Function


End Class
