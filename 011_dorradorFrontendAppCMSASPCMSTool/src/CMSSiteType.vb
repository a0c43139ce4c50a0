' Keeps the design actions (placeholder commands) of a CMS site type in step with its member type,
' its site type class, its data views and its info views. The public Shared methods write through
' DesignMemberType and DesignAction, and read their templates from tables via DataMethods. The
' private helpers build placeholder texts such as "$DataView_<table>_<field>$" and file them under
' action groups. Every public method turns any exception into a wfAppException that carries the
' original message. As an ISysEvents handler, OnBefore deletes the site type whose ID arrives in
' sParams.
Imports dorrador.Sys.Main
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.DataViews
Imports dorrador.Sys.Permissions

''' <summary>
''' The instances hold no state; all working methods are Shared, and only the ISysEvents members
''' need an instance.
''' </summary>
Public Class CMSSiteType
    Implements ISysEvents

    ''' <summary>
    ''' These Category values are matched against tsDataViewFields.Category and passed to
    ''' gcolGetDataViewFields to choose which fields become actions. Only wfCatagoryDetail fields
    ''' get a $DataViewLink_ placeholder; the other categories produce plain $DataView_
    ''' placeholders.
    ''' </summary>
    Const wfCatagoryDetail As String = "CMSDetail"
    Const wfCatagoryNull As String = "CMSNull"
    Const wfCatagoryUrl As String = "CMSURL"

    '-- Add memberType CMS
    Public Shared Function bAdd(ByVal oClientInfo As ClientInfo, ByVal lSiteTypeID As Integer) As Boolean
        ' Looks up the description and class of the site type and hands them to the four-argument
        ' overload. If no tdCMSSiteTypes row matches, nothing is added and the function returns
        ' its default False.
        Dim rs As Recordset 'Knoten-TypenTabelle lesen
        Dim sDesc As String
        Dim lSiteTypeClassID As Integer

        rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdCMSSiteTypes", "SiteTypeID=" & lSiteTypeID)
        If rs.EOF = False Then
            sDesc = rs("SiteTypeDesc").sValue
            lSiteTypeClassID = rs("SiteTypeClassID").lValue
            ' This is not recursion: overload resolution picks the four-parameter bAdd.
            bAdd = bAdd(oClientInfo, lSiteTypeID, sDesc, lSiteTypeClassID)
        End If
    End Function

    ''' <summary>
    ''' Creates the member type first, then copies the class action templates onto it. The templates
    ''' come from SiteTypeClassID=0, which applies to every class, plus those of the given class.
    ''' </summary>
    Public Shared Function bAdd(ByVal oClientInfo As ClientInfo, ByVal lSiteTypeID As Integer, ByVal sDesc As String, ByVal lSiteTypeClassID As Integer) As Boolean
        Dim rsRegel As Recordset
        Dim rsAttr As Recordset

        Try
            'Verzeichnis einfügen
            bAdd = DesignMemberType.bAdd(oClientInfo, lSiteTypeID, sDesc)

            'Aktionen auf Verzeichnis anlegen
            rsRegel = DataMethods.grsGetDBRecordset(oClientInfo, "ActionDesc,ActionText", "tdCMSSiteTypeClassActions", "SiteTypeClassID=0 or SiteTypeClassID=" & lSiteTypeClassID)
            Do While rsRegel.EOF = False
                ' A template whose ActionText contains the token "@UserAttribute,1000@" expands
                ' into one action for each attribute targeted at entity 1000. Example: ActionText
                ' "$X_@UserAttribute,1000@$" with attributes Color and Size gives "$X_Color$" and
                ' "$X_Size$", each described as ActionDesc plus a space plus that attribute's
                ' description.
                If StringFunctions.InStr(0, rsRegel("ActionText").sValue, "@UserAttribute,1000@", True) > 0 Then
                    rsAttr = DataMethods.grsGetDBRecordset(oClientInfo, "tdAttributes.AttributeName,tdAttributes.AttributeDesc", _
                        "tdAttributeTargets inner join tdAttributes on tdAttributes.AttributeName = tdAttributeTargets.AttributeName ", "AttributeEntity=1000")
                    Do While rsAttr.EOF = False
                        ' These class actions are added with group -1, unlike data-view and
                        ' info-view actions, which get a looked-up group ID.
                        DesignAction.bAdd(oClientInfo, lSiteTypeID, rsRegel("ActionDesc").sValue & " " & rsAttr("AttributeDesc").sValue, _
                            StringFunctions.Replace(rsRegel("ActionText").sValue, "@UserAttribute,1000@", rsAttr("AttributeName").sValue, True), -1)
                        rsAttr.MoveNext()
                    Loop
                Else
                    DesignAction.bAdd(oClientInfo, lSiteTypeID, rsRegel("ActionDesc").sValue, rsRegel("ActionText").sValue, -1)
                End If
                rsRegel.MoveNext()
            Loop

            ' The method reaches True only after every template has been added. Failures reach the
            ' caller as a wfAppException rather than as a False return.
            Return True
        Catch ex As Exception
            bAdd = False
            Throw New wfAppException("Fehler bei Add SiteType:" & ex.Message)
        End Try
    End Function

    '-- Delete MemberType
    Public Shared Function bDelete(ByVal oClientInfo As ClientInfo, ByVal lSiteTypeID As Integer) As Boolean
        Try
            ' Removes the member type first, then every action attached to that site type ID.
            DesignMemberType.bDelete(oClientInfo, lSiteTypeID)

            'Actions löschen
            DesignAction.bDeleteMemberType(oClientInfo, lSiteTypeID)

            Return True
        Catch ex As Exception
            bDelete = False
            Throw New wfAppException("Fehler bei Delete CMSSiteType:" & ex.Message)
        End Try
    End Function

    '--Update MemberType Attribute, Actions
    Public Shared Function bUpdate(ByVal oClientInfo As ClientInfo, ByVal lSiteTypeID As Integer, ByVal sDesc As String, ByVal lSiteTypeClassID As Integer, ByVal lSiteTypeClassIDOld As Integer) As Boolean
        Dim rsRegel As Recordset
        Dim rsAttr As Recordset
        ' When lSiteTypeClassID is nonzero, removes the actions that came from the old class and
        ' class 0, then rebuilds them from the new class and class 0. Actions are removed by
        ' matching their ActionText, so attribute templates must be expanded the same way on both
        ' passes.
        Try
            bUpdate = DesignMemberType.bUpdate(oClientInfo, lSiteTypeID, sDesc)

            ' When the class ID is 0, only the description is updated and the actions are left
            ' unchanged.
            If lSiteTypeClassID <> 0 Then
                'Aktionen aktualisieren
                rsRegel = DataMethods.grsGetDBRecordset(oClientInfo, "ActionDesc,ActionText", "tdCMSSiteTypeClassActions", "SiteTypeClassID=0 or SiteTypeClassID=" & lSiteTypeClassIDOld)

                Do While rsRegel.EOF = False
                    If StringFunctions.InStr(0, rsRegel("ActionText").sValue, "@UserAttribute,1000@", True) > 0 Then
                        rsAttr = DataMethods.grsGetDBRecordset(oClientInfo, "tdAttributes.AttributeName,tdAttributes.AttributeDesc", _
                            "tdAttributeTargets inner join tdAttributes on tdAttributes.AttributeName = tdAttributeTargets.AttributeName ", "AttributeEntity=1000")
                        Do While rsAttr.EOF = False
                            DesignAction.bDelete(oClientInfo, lSiteTypeID, _
                                StringFunctions.Replace(rsRegel("ActionText").sValue, "@UserAttribute,1000@", rsAttr("AttributeName").sValue, True))
                            rsAttr.MoveNext()
                        Loop
                    Else
                        ' A NULL ActionText is treated as an empty string for the delete match, so
                        ' that match stays the same as the text used when the action was added.
                        DesignAction.bDelete(oClientInfo, lSiteTypeID, BasicFunctions.IIf(DataTypeFunctions.IsDBNull(rsRegel("ActionText").Value), "", rsRegel("ActionText").sValue))
                    End If
                    rsRegel.MoveNext()
                Loop

                'Neu erzeugen
                rsRegel = DataMethods.grsGetDBRecordset(oClientInfo, "ActionDesc,ActionText", "tdCMSSiteTypeClassActions", "SiteTypeClassID=0 or SiteTypeClassID=" & lSiteTypeClassID)

                ' Class 0 templates were removed above as well, so they are added back here
                ' together with the new class's templates.
                Do While rsRegel.EOF = False
                    If StringFunctions.InStr(0, rsRegel("ActionText").sValue, "@UserAttribute,1000@", True) > 0 Then
                        rsAttr = DataMethods.grsGetDBRecordset(oClientInfo, "tdAttributes.AttributeName,tdAttributes.AttributeDesc", _
                            "tdAttributeTargets inner join tdAttributes on tdAttributes.AttributeName = tdAttributeTargets.AttributeName ", "AttributeEntity=1000")
                        Do While rsAttr.EOF = False
                            DesignAction.bAdd(oClientInfo, lSiteTypeID, rsRegel("ActionDesc").sValue & " " & rsAttr("AttributeDesc").sValue, _
                                StringFunctions.Replace(rsRegel("ActionText").sValue, "@UserAttribute,1000@", rsAttr("AttributeName").sValue, True), -1)
                            rsAttr.MoveNext()
                        Loop
                    Else
                        ' The NULL-to-empty handling here mirrors the delete pass, so a later
                        ' update can find this action again.
                        DesignAction.bAdd(oClientInfo, lSiteTypeID, rsRegel("ActionDesc").sValue, BasicFunctions.IIf(DataTypeFunctions.IsDBNull(rsRegel("ActionText").Value), "", rsRegel("ActionText").sValue), -1)
                    End If
                    rsRegel.MoveNext()
                Loop
            End If

            Return True
        Catch ex As Exception
            bUpdate = False
            Throw New wfAppException("Fehler bei bUpdate CMSSiteType:" & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Always clears the site type's data-view actions. Then, for each table of user data view
    ''' sDataView, it adds field actions through mbInsertDataViewActions.
    ''' </summary>
    Public Shared Function bUpdateDataView(ByVal oClientInfo As ClientInfo, ByVal lSiteTypeID As Integer, ByVal sDataViewOld As String, ByVal sDataView As String) As Boolean
        Dim rsInfo As Recordset
        Try
            mbRemoveDataViewActions(oClientInfo, lSiteTypeID)

            ' An empty sDataView only clears the actions. A value that is not numeric makes CInt
            ' throw, and the exception surfaces as a wfAppException.
            If sDataView <> "" Then
                rsInfo = DataMethods.grsGetDBRecordset(oClientInfo, "DataViewName", "tsUserDataViewTables", "UserDataViewID=" & CInt(sDataView))
                Do While rsInfo.EOF = False
                    mbInsertDataViewActions(oClientInfo, lSiteTypeID, rsInfo("DataViewName").sValue)
                    rsInfo.MoveNext()
                Loop
            End If

            Return True
        Catch ex As Exception
            bUpdateDataView = False
            Throw New wfAppException("Fehler bei Update Dataview:" & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Runs in a fixed order: add the data-view field actions, delete all info view action groups,
    ''' remove the site type's info-view actions, then add them again. Deleting before re-inserting
    ''' keeps repeated calls from piling up duplicate info-view actions.
    ''' </summary>
    Public Shared Function bUpdateAttributes(ByVal oClientInfo As ClientInfo, ByVal lSiteTypeID As Integer) As Boolean
        Try
            'Felder einfügen
            mbInsertDataViewFields(oClientInfo, lSiteTypeID)

            'InfoView Gruppen löschen
            mbDeleteInfoViewGroups(oClientInfo)

            'Aktionen löschen
            mbRemoveInfoViewActions(oClientInfo, lSiteTypeID)

            'Aktionen neu anlegen
            mbInsertInfoViewFields(oClientInfo, lSiteTypeID)

            bUpdateAttributes = True
        Catch ex As Exception
            bUpdateAttributes = False
            Throw New wfAppException("Fehler bei bUpdateAttributes DesignAction:" & ex.Message)
        End Try
    End Function

    '-- CMS Aktionen einfügen
    Private Shared Function mbInsertDataViewActions(ByVal oClientInfo As ClientInfo, ByVal lSiteTypeID As Integer, ByVal sDataViewTable As String) As Boolean
        ' Adds one action for each qualifying field of a single data view table, all under a group
        ' named after the table's DataViewDesc.
        Dim lGroupID As Integer
        Dim sText As String
        Dim sDesc As String
        Dim sCondition As String
        Dim lTmpID As Integer
        Dim rs As Recordset

        ' Reads the site type's class with a default of 0. The class decides whether Detail fields
        ' are included.
        lTmpID = DataMethods.glGetDBValue(oClientInfo, "SiteTypeClassID", "tdCMSSiteTypes", "SiteTypeID=" & lSiteTypeID, 0)

        sCondition = " Category='*' "
        ' Only classes 5 and 2 include Detail (link) fields. Every class gets '*', Null and URL
        ' fields.
        If lTmpID = 5 Or lTmpID = 2 Then sCondition &= " OR Category = '" & wfCatagoryDetail & "' "
        sCondition &= " OR Category = '" & wfCatagoryNull & "' "
        sCondition &= " OR Category = '" & wfCatagoryUrl & "' "
        sCondition = " (" & sCondition & ") "

        ' For class 5 and table Orders this builds: DataViewName = gsStr2Sql("Orders") AND ( (
        ' Category='*' OR Category='CMSDetail' OR Category='CMSNull' OR Category='CMSURL' ) ).
        sCondition = "DataViewName = " & DataTools.gsStr2Sql(sDataViewTable) & " AND " & sCondition

        ' The fields are read from the wfDataSourceData source, not the default one.
        rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tsDataViewFields", sCondition, , , Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

        ' When no fields match, the method exits with False before any group lookup.
        If rs.EOF Then Exit Function

        sDesc = DataMethods.gsGetDBValue(oClientInfo, "DataViewDesc", "tsDataViewTables", "DataViewName=" & DataTools.gsStr2Sql(sDataViewTable), , Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        lGroupID = DesignAction.lGetGroupID(oClientInfo, sDesc, True)

        Do While rs.EOF = False
            If rs("Category").sValue = wfCatagoryDetail Then
                ' Example: table Orders, field Customer. A Detail row gives
                ' "$DataViewLink_Orders_Customer$"; any other category gives
                ' "$DataView_Orders_Customer$".
                sText = "$DataViewLink_" & sDataViewTable & "_" & rs("FieldName").sValue & "$"
            Else
                sText = "$DataView_" & sDataViewTable & "_" & rs("FieldName").sValue & "$"
            End If
            ' sDesc held the table description for the group lookup; from here on it holds each
            ' field's description.
            sDesc = rs("FieldDesc").sValue
            DesignAction.bAdd(oClientInfo, lSiteTypeID, sDesc, sText, lGroupID)
            rs.MoveNext()
        Loop

        Return True
    End Function

    '-- CMS Aktionen löschen
    Private Shared Function mbRemoveDataViewActions(ByVal oClientInfo As ClientInfo, ByVal lSiteTypeID As Integer) As Boolean
        DesignAction.bDeleteMemberTypeDataViewCommands(oClientInfo, lSiteTypeID)

        Return True
    End Function

    '-- Action je Internem View
    Private Shared Function mbRemoveInfoViewActions(ByVal oClientInfo As ClientInfo, ByVal lSiteTypeID As Integer) As Boolean
        DesignAction.bDeleteMemberTypeInfoViewCommands(oClientInfo, lSiteTypeID)

        Return True
    End Function

    '-- Datenfelder für Internen View
    Private Shared Function mbInsertDataViewFields(ByVal oClientInfo As ClientInfo, ByVal lSiteTypeID As Integer) As Boolean
        ' Uses only the first tdCMSDataViews row for the site type and returns False if there is
        ' none. For each table of that user data view it adds plain actions for all fields ("*"),
        ' link actions for Detail fields, and plain actions for URL fields, all in one group per
        ' table.
        Dim oCol As dorrador.sys.Tools.Collection
        Dim o As dorrador.sys.Tools.DynamicObject
        Dim lGroupID As Integer
        Dim lDataView As Integer
        Dim rs As Recordset
        Dim rsDataViews As Recordset
        Dim sDesc As String
        Dim sText As String

        rs = DataMethods.grsGetDBRecordset(oClientInfo, "DataView", "tdCMSDataViews", "SiteTypeID = " & lSiteTypeID)
        If rs.EOF = True Then Exit Function
        lDataView = rs.Fields("DataView").lValue

        rsDataViews = DataMethods.grsGetDBRecordset(oClientInfo, "DataViewName", "tsUserDataViewTables", "UserDataViewID=" & lDataView)
        Do While rsDataViews.EOF = False
            sDesc = DataMethods.gsGetDBValue(oClientInfo, "DataViewDesc", "tsDataViewTables", "DataViewName=" & DataTools.gsStr2Sql(rsDataViews("DataViewName").sValue), , Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
            ' The group is looked up by the table's description, so tables that share a
            ' description share a group.
            lGroupID = DesignAction.lGetGroupID(oClientInfo, sDesc, True)
            oCol = DataViewTools.gcolGetDataViewFields(oClientInfo, rsDataViews("DataViewName").sValue, "*")

            oCol = DataViewTools.gcolGetDataViewFields(oClientInfo, rsDataViews("DataViewName").sValue, "*")

            For Each o In oCol
                sText = "$DataView_" & rsDataViews("DataViewName").sValue & "_" & o.sProp("FieldName", "") & "$"
                sDesc = o.sProp("FieldDesc", "")
                DesignAction.bAdd(oClientInfo, lSiteTypeID, sDesc, sText, lGroupID)
            Next

            oCol = DataViewTools.gcolGetDataViewFields(oClientInfo, rsDataViews("DataViewName").sValue, wfCatagoryDetail)

            ' Detail fields get the $DataViewLink_ prefix, which matches mbInsertDataViewActions.
            For Each o In oCol
                sText = "$DataViewLink_" & rsDataViews("DataViewName").sValue & "_" & o.sProp("FieldName", "") & "$"
                sDesc = o.sProp("FieldDesc", "")
                DesignAction.bAdd(oClientInfo, lSiteTypeID, sDesc, sText, lGroupID)
            Next

            oCol = DataViewTools.gcolGetDataViewFields(oClientInfo, rsDataViews("DataViewName").sValue, wfCatagoryUrl)

            For Each o In oCol
                sText = "$DataView_" & rsDataViews("DataViewName").sValue & "_" & o.sProp("FieldName", "") & "$"
                sDesc = o.sProp("FieldDesc", "")
                DesignAction.bAdd(oClientInfo, lSiteTypeID, sDesc, sText, lGroupID)
            Next

            rsDataViews.MoveNext()
        Loop

        Return True
    End Function

    '-- InfoView Aktionen für Gesamtverzeichnis löschen/einfügen
    Private Shared Function mbInsertInfoViewFields(ByVal oClientInfo As ClientInfo, ByVal lSiteTypeID As Integer) As Boolean
        ' Acts only on sites of class 14 and returns False for any other class. It makes sure a
        ' group "InfoView" with ID 999 exists, then adds one action per system info view and per
        ' user info view that passes the edition checks.
        Dim rs As Recordset
        Dim sDesc As String
        Dim lActionGroupID As Integer = 0
        Dim lTmpID As Integer

        Dim bPPS As Boolean
        Dim bAOP As Boolean


        lTmpID = DataMethods.glGetDBValue(oClientInfo, "SiteTypeClassID", "tdCMSSiteTypes", "SiteTypeID=" & lSiteTypeID, 0)
        If lTmpID <> 14 Then Exit Function

        DesignAction.bAddGroup(oClientInfo, "InfoView", 999)

        ' Fields are later read by position: 2 is Edition, 3 is the group description, 4 is
        ' GroupEdition. The column order here must not change. The LEFT JOIN keeps info views that
        ' have no group.
        rs = DataMethods.grsGetDBRecordset(oClientInfo, "iv.InfoViewDesc,iv.InfoViewName,iv.Edition,ivg.InfoViewGroupDesc,ivg.Edition As GroupEdition", _
            "tsInfoViews iv LEFT JOIN tsInfoViewGroups ivg ON iv.InfoViewGroup=ivg.InfoViewGroupName", , , , Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        Do While rs.EOF = False
            'Edition prüfen
            If Editions.gbCheckUserEditions(oClientInfo, rs(4).sValue) = True Then
                ' A system view needs both its group's edition and its own edition to pass
                ' gbCheckUserEditions.
                If Editions.gbCheckUserEditions(oClientInfo, rs(2).sValue) = True Then
                    sDesc = "$InfoView_" & rs("InfoViewName").sValue & "$"
                    'Gruppe finden
                    If rs(3).sValue.Length > 0 Then
                        lActionGroupID = DesignAction.lGetGroupID(oClientInfo, rs(3).sValue, True)
                    Else
                        ' A view without a group description goes into the fallback group 999
                        ' created above.
                        lActionGroupID = 999
                    End If
                    ' PPS views are filtered by settings that are read again for each PPS row. The
                    ' two order lists are added only when bPPS is False; all other PPS views are
                    ' added only when bAOP is True.
                    If rs("Edition").sValue = "PPS" Then
                        bPPS = DataMethods.gbGetDBValue(oClientInfo, "PropertyValue", "tdPPSGeneralProperties", "PropertyName='HideOldPPS'", False)
                        ' If HideOldPPS is False, bPPS becomes the negation of gbDBExists on
                        ' tdProductionOrders. Trace: HideOldPPS False and gbDBExists True gives
                        ' bPPS False, so the two lists are added.
                        If bPPS = False Then bPPS = Not DataMethods.gbDBExists(oClientInfo, "ProductionOrderID", "tdProductionOrders")
                        bAOP = DataMethods.gbGetDBValue(oClientInfo, "PropertyValue", "tdPPSGeneralProperties", "PropertyName='ShowAOP'", False)
                        ' bAOP is True if ShowAOP or UsePPSOrders is set. If both are False, the
                        ' other PPS views are skipped.
                        If bAOP = False Then bAOP = DataMethods.gbGetDBValue(oClientInfo, "PropertyValue", "tdPPSGeneralProperties", "PropertyName='UsePPSOrders'", False)
                        If bPPS = False And (rs("InfoViewName").sValue = "ProductionOrderBackOrderList" _
                                Or rs("InfoViewName").sValue = "ProductionOrderReleaseList") Then
                            DesignAction.bAdd(oClientInfo, lSiteTypeID, rs("InfoViewDesc").sValue, sDesc, lActionGroupID)
                        End If
                        If bAOP = True And Not (rs("InfoViewName").sValue = "ProductionOrderBackOrderList" _
                                Or rs("InfoViewName").sValue = "ProductionOrderReleaseList") Then
                            DesignAction.bAdd(oClientInfo, lSiteTypeID, rs("InfoViewDesc").sValue, sDesc, lActionGroupID)
                        End If
                    Else
                        DesignAction.bAdd(oClientInfo, lSiteTypeID, rs("InfoViewDesc").sValue, sDesc, lActionGroupID)
                    End If
                End If
            End If

            rs.MoveNext()
        Loop

        rs.Close()

        ' User info views are read from the default data source and need only their own edition
        ' check. They always go into group 999.
        rs = DataMethods.grsGetDBRecordset(oClientInfo, "InfoViewDesc,InfoViewName,Edition", "tsUserInfoViews")
        Do While rs.EOF = False
            If Editions.gbCheckUserEditions(oClientInfo, rs(2).sValue) = True Then
                sDesc = "$InfoView_" & rs("InfoViewName").sValue & "$"

                DesignAction.bAdd(oClientInfo, lSiteTypeID, rs("InfoViewDesc").sValue, sDesc, 999)
            End If
            rs.MoveNext()
        Loop

        rs.Close()

        Return True

    End Function

    '-- InfoView Gruppenaktionen löschen
    Private Shared Function mbDeleteInfoViewGroup(ByVal oClientInfo As ClientInfo, ByVal sInfoViewGroupDesc As String) As Boolean

        ' Removes every action group whose GroupDesc equals the given description. The count from
        ' glDBDelete is not checked, and the function returns True.
        DataMethods2.glDBDelete(oClientInfo, "tdPrintFormsActionGroups", "GroupDesc=" & DataTools.gsStr2Sql(sInfoViewGroupDesc))

        Return True

    End Function

    '-- Alle InfoViewGroup Aktionen löschen
    Private Shared Function mbDeleteInfoViewGroups(ByVal oClientInfo As ClientInfo) As Boolean
        Dim rs As Recordset

        ' Reads every info view group description from the wfDataSourceData source; each one
        ' becomes a group deletion.
        rs = DataMethods.grsGetDBRecordset(oClientInfo, "InfoViewGroupDesc", "tsInfoViewGroups", String.Empty, _
                String.Empty, String.Empty, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

        Do While rs.EOF = False
            ' A False result ends the method at once, skipping the remaining groups and rs.Close.
            If mbDeleteInfoViewGroup(oClientInfo, rs.Fields(0).sValue) = False Then Return False
            rs.MoveNext()
        Loop

        rs.Close()

        Return True

    End Function

    Private Shared Function mbRemoveEntityAttributes(ByVal oClientInfo As ClientInfo, ByVal lSiteTypeID As Integer, ByVal lEntityID As Integer) As Boolean
        DataMethods2.glDBDelete(oClientInfo, "tdPrintFormsActions", "GroupID=" & lEntityID & " AND DesignType=1 " _
            & " AND MembertypeID=" & 1000 + lSiteTypeID _
            & " AND (ActionText like '$DataView_Attribute_%' or ActionText like '$DataViewLink_Attribute_%')")

        Return True
    End Function

    '-- ISysEvent
    Private Sub OnAfter(ByVal oClientInfo As ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByRef bError As Boolean, ByRef sMsg As String) Implements ISysEvents.OnAfter

    End Sub

    Public Sub OnBefore(ByVal oClientInfo As ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByRef bCancel As Boolean, ByRef sMsg As String) Implements ISysEvents.OnBefore
        ' sParams must convert to an integer site type ID. The handler cancels the event when
        ' bDelete returns False; an exception from bDelete leaves the handler without setting
        ' bCancel, and sMsg is left unchanged.
        bCancel = Not CMSSiteType.bDelete(oClientInfo, CInt(sParams))
    End Sub

    Private Sub OnInfo(ByVal oClientInfo As ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByRef sMsg As String) Implements ISysEvents.OnInfo

    End Sub

End Class
