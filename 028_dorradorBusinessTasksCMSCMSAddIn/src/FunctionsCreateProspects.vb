' Manages the per-site-type settings for the fields offered when prospects are created, and
' creates customer records by copying a template customer. Every field list here starts with the
' fixed built-in names from msGetFields and adds one "Attr_" entry for each attribute row that
' tdAttributeTargets joins with AttributeEntity=1000. sFieldInfo reads each field's settings from
' tdCMSSiteTypeCreateProspectFields into parallel ';'-delimited strings, optionally reordered by
' sGetSortedFields, and SaveFieldInfo writes such strings back by replacing all rows of the site
' type. Position is the shared contract: the n-th entry of every settings string belongs to the
' n-th field name. lCreateCustomerFromTemplate does not use the field settings; it copies a
' template customer row into a new tdCustomers record.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.FunctionsV

Public Class FunctionsCreateProspects

    ''' <summary>
    ''' Gets the information the fields that is defined for prospect creation
    ''' </summary>
    ''' <param name="oClientInfo">The clientinfo object</param>
    ''' <param name="lSiteTypeID">ID of the site type</param>
    ''' <param name="sFieldNames">String of fields delimited with ";"</param>
    ''' <param name="sMandetory">String of defining if the field is mandetory delimited with ";"</param>
    ''' <param name="sMessages">String of messages delimited with ";"</param>
    Public Shared Sub sFieldInfo(ByVal oClientInfo As ClientInfo, ByVal lSiteTypeID As Integer, ByRef sFieldNames As String, ByRef sMandetory As String, ByRef sMessages As String, ByRef sMinFieldLength As String, ByRef sMandetoryOrder As String, ByRef sMinFieldLengthMessage As String, ByRef sFieldFormat As String, Optional ByVal bSort As Boolean = False)
        ' The same recordset variable is reused, first for the attribute names and then for one
        ' settings lookup per field; each new query first closes the previous recordset.
        Dim rsRecordset As Recordset

        ' All outputs are ByRef and are reset here, so values passed in by the caller never carry
        ' over into the result.
        sFieldNames = ""
        sMandetory = ""
        sMessages = ""

        sMinFieldLength = String.Empty
        sMandetoryOrder = String.Empty
        sMinFieldLengthMessage = String.Empty
        sFieldFormat = String.Empty

        'all fields + their own attributes
        sFieldNames = msGetFields()

        ' Attribute names become field names with the prefix "Attr_" after the built-in names,
        ' which gives the same list that sGetFieldList builds.
        rsRecordset = grsGetDBRecordset(oClientInfo, "tdAttributes.AttributeName", "tdAttributes inner join tdAttributeTargets on tdAttributes.AttributeName = tdAttributeTargets.AttributeName", "AttributeEntity=1000")

        Do While Not rsRecordset.EOF
            sFieldNames = sFieldNames & ";Attr_" & rsRecordset.Item("AttributeName").sValue
            rsRecordset.MoveNext()
        Loop

        ' Sorting happens before the settings lookup, so every output string follows the sorted
        ' order.
        If bSort Then
            sFieldNames = sGetSortedFields(oClientInfo, lSiteTypeID, sFieldNames)
        End If

        Dim aryFieldNames As String() = Split(sFieldNames, ";")
        Dim bFirstField As Boolean = True

        ' One query runs per field, and a field with no stored row still gets an empty slot, which
        ' keeps all six outputs aligned with sFieldNames. Example: for "txtCity;txtStreet" where
        ' only txtStreet has a row with Mandetory 1, sMandetory becomes ";1".
        For Each sField As String In aryFieldNames
            rsRecordset.Close()
            rsRecordset = grsGetDBRecordset(oClientInfo, "Mandetory,FieldMessage,MinFieldLength,MandetoryOrder,MinFieldLengthMessage,FieldFormat", "tdCMSSiteTypeCreateProspectFields", "SiteTypeID=" & lSiteTypeID & " AND FieldName = " & gsStr2Sql(sField))

            ' The separator is written before every entry except the first, so n fields always
            ' give n-1 separators, even when entries are empty.
            If Not bFirstField Then
                sMandetory = sMandetory & ";"
                sMessages = sMessages & ";"
                sMinFieldLength = sMinFieldLength & ";"
                sMandetoryOrder = sMandetoryOrder & ";"
                sMinFieldLengthMessage = sMinFieldLengthMessage & ";"
                sFieldFormat = sFieldFormat & ";"
            End If
            bFirstField = False

            If Not rsRecordset.EOF Then
                ' Mandetory is read as a number, while the other columns are read as text.
                sMandetory = sMandetory & rsRecordset.Item("Mandetory").lValue
                sMessages = sMessages & rsRecordset.Item("FieldMessage").sValue
                sMinFieldLength = sMinFieldLength & rsRecordset.Fields("MinFieldLength").sValue
                sMandetoryOrder = sMandetoryOrder & rsRecordset.Fields("MandetoryOrder").sValue
                sMinFieldLengthMessage = sMinFieldLengthMessage & rsRecordset.Fields("MinFieldLengthMessage").sValue
                sFieldFormat = sFieldFormat & rsRecordset.Fields("FieldFormat").sValue
            End If

        Next

        ' Closes the recordset left open by the last field lookup.
        rsRecordset.Close()

    End Sub

    ''' <summary>
    ''' Saves the new fields that are defined for prospect creation
    ''' </summary>
    ''' <param name="oClientInfo">The clientinfo object</param>
    ''' <param name="lSiteTypeID">ID of the site type</param>
    ''' <param name="sFieldNames">String of fields delimited with ";"</param>
    ''' <param name="sMandetory">String of defining if the field is mandetory delimited with ";"</param>
    ''' <param name="sMessages">String of messages delimited with ";"</param>
    Public Shared Sub SaveFieldInfo(ByVal oClientInfo As ClientInfo, ByVal lSiteTypeID As Integer, ByRef sFieldNames As String, ByRef sMandetory As String, ByRef sMessages As String, ByRef sMinFieldLength As String, ByRef sMandetoryOrder As String, ByRef sMinFieldLengthMessage As String, ByRef sFieldFormat As String)
        ' sFieldNames decides how many rows are written, and each other string is read at the same
        ' position. Each one must therefore hold at least as many entries as sFieldNames, which is
        ' the layout sFieldInfo produces.
        Dim aryFieldFormat As String() = Nothing
        ' Any exception in this block is caught and discarded, so the method returns normally and
        ' the caller gets no error.
        Try

            Dim aryFieldNames As String() = Nothing
            Dim aryMandetory As String() = Nothing
            Dim aryMessages As String() = Nothing

            Dim aryMinFieldLength As String() = Nothing
            Dim aryMandetoryOrder As String() = Nothing
            Dim aryMinFieldLengthMessage As String() = Nothing

            Dim sSQL As String

            ' An empty field list falls back to the full list from sGetFieldList. Because
            ' sFieldNames is ByRef, the caller sees that list afterwards.
            If sFieldNames = "" Then
                sFieldNames = sGetFieldList(oClientInfo)
            End If
            aryFieldNames = Split(sFieldNames, ";")

            aryMandetory = Split(sMandetory, ";")
            aryMessages = Split(sMessages, ";")

            aryMinFieldLength = Split(sMinFieldLength, ";")
            aryMandetoryOrder = Split(sMandetoryOrder, ";")
            aryMinFieldLengthMessage = Split(sMinFieldLengthMessage, ";")

            aryFieldFormat = Split(sFieldFormat, ";")

            ' Every existing row for the site type is deleted before the inserts, so the stored
            ' set becomes exactly what the loop writes rather than a merge.
            glDBDelete(oClientInfo, "tdCMSSiteTypeCreateProspectFields", "SiteTypeID=" & lSiteTypeID)

            For iField As Integer = 0 To aryFieldNames.Length - 1
                'check if mandetory is -1, meaning deleted but attribute remains !
                If aryFieldNames(iField) <> "" Or aryMandetory(iField) = "-1" Then
                    ' Placeholders $1$ to $8$ are filled by text replacement. Strings go through
                    ' gsStr2Sql and numbers through Val and CLng, so "5abc" is stored as 5 and an
                    ' empty mandatory entry as 0.
                    sSQL = "INSERT tdCMSSiteTypeCreateProspectFields(SiteTypeID,FieldName,Mandetory,FieldMessage,MinFieldLength,MandetoryOrder,MinFieldLengthMessage,FieldFormat) VALUES($1$,$2$,$3$,$4$,$5$,$6$,$7$,$8$)"
                    sSQL = Replace(sSQL, "$1$", lSiteTypeID)
                    sSQL = Replace(sSQL, "$2$", gsStr2Sql(aryFieldNames(iField)))
                    sSQL = Replace(sSQL, "$3$", CStr(CLng(Val(aryMandetory(iField)))))
                    sSQL = Replace(sSQL, "$4$", gsStr2Sql(aryMessages(iField)))

                    ' Empty minimum-length, order and format entries are stored as NULL rather
                    ' than 0 or empty text. An empty message is passed to gsStr2Sql like any other
                    ' text.
                    If aryMinFieldLength(iField).Length > 0 Then
                        sSQL = Replace(sSQL, "$5$", CStr(CLng(Val(aryMinFieldLength(iField)))))
                    Else
                        sSQL = Replace(sSQL, "$5$", "NULL")
                    End If

                    If aryMandetoryOrder(iField).Length > 0 Then
                        sSQL = Replace(sSQL, "$6$", CStr(CLng(Val(aryMandetoryOrder(iField)))))
                    Else
                        sSQL = Replace(sSQL, "$6$", "NULL")
                    End If
                    sSQL = Replace(sSQL, "$7$", gsStr2Sql(aryMinFieldLengthMessage(iField)))

                    If aryFieldFormat(iField).Length > 0 Then
                        sSQL = Replace(sSQL, "$8$", gsStr2Sql(aryFieldFormat(iField)))
                    Else
                        sSQL = Replace(sSQL, "$8$", "NULL")
                    End If

                    glDBExecute(oClientInfo, sSQL)
                End If
            Next

            ' After the rows change, the columns MandetoryFields, FieldNames, FieldInfo and
            ' FieldKeys of the site type's tdCMSSiteTypeCreateProspects row are cleared.
            glDBUpdate(oClientInfo, "tdCMSSiteTypeCreateProspects", "MandetoryFields=null", "SiteTypeID=" & lSiteTypeID)
            gbUpdateMemo(oClientInfo, "tdCMSSiteTypeCreateProspects", "FieldNames", "", "SiteTypeID=" & lSiteTypeID)
            gbUpdateMemo(oClientInfo, "tdCMSSiteTypeCreateProspects", "FieldInfo", "", "SiteTypeID=" & lSiteTypeID)
            gbUpdateMemo(oClientInfo, "tdCMSSiteTypeCreateProspects", "FieldKeys", "", "SiteTypeID=" & lSiteTypeID)

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Get all the available fields for prospect creation
    ''' </summary>
    ''' <param name="oClientInfo">The clientinfo object</param>
    ''' <returns>String of fields delimited with ";"</returns>
    Public Shared Function sGetFieldList(ByVal oClientInfo As ClientInfo) As String
        ' Builds the same list as the first part of sFieldInfo. Example: attributes Color and Size
        ' give "...;cboAddrIndustrySector;Attr_Color;Attr_Size".
        Dim sFields As String
        Dim rsRecordset As Recordset

        sFields = msGetFields()

        rsRecordset = grsGetDBRecordset(oClientInfo, "tdAttributes.AttributeName", "tdAttributes inner join tdAttributeTargets on tdAttributes.AttributeName = tdAttributeTargets.AttributeName", "AttributeEntity=1000")

        Do While Not rsRecordset.EOF
            sFields = sFields & ";Attr_" & rsRecordset.Item("AttributeName").sValue
            rsRecordset.MoveNext()
        Loop
        rsRecordset.Close()

        Return sFields
    End Function

    ''' <summary>
    ''' Returns sFieldInfo with an "Attr_" entry appended for each attribute not yet in it; built-in
    ''' names missing from sFieldInfo are not added. Example: "txtCity;Attr_Color" with attributes
    ''' Color and Size returns "txtCity;Attr_Color;Attr_Size". An empty sFieldInfo gives a result
    ''' that starts with ';'.
    ''' </summary>
    Public Shared Function sAddFields(ByVal oClientInfo As ClientInfo, ByVal sFieldInfo As String) As String
        Dim sFields As String
        Dim aryFields As String()
        Dim rsRecordset As Recordset
        Dim sMyFields As String
        Dim sField As String

        sMyFields = sFieldInfo

        sFields = msGetFields()
        aryFields = Split(sFields, ";")

        'massage fields into fieldinfo so we can keep record of deleted/mandetory fields
        Dim sListFields As String = ";" & sFieldInfo & ";"

        ' sListFields is wrapped in ';' so each lookup matches a whole entry, and a zero result
        ' from InStr means not found. The built-in names are added only to this lookup string.
        For Each sField In aryFields
            If InStr(0, sListFields, ";" & sField & ";", True) = 0 Then
                sListFields = sListFields & sField & ";"
            End If
        Next

        rsRecordset = grsGetDBRecordset(oClientInfo, "tdAttributes.AttributeName", "tdAttributes inner join tdAttributeTargets on tdAttributes.AttributeName = tdAttributeTargets.AttributeName", "AttributeEntity=1000")

        Do While Not rsRecordset.EOF
            If InStr(0, sListFields, ";Attr_" & rsRecordset.Item("AttributeName").sValue & ";", True) = 0 Then
                sMyFields = sMyFields & ";Attr_" & rsRecordset.Item("AttributeName").sValue
            End If
            rsRecordset.MoveNext()
        Loop

        Return sMyFields
    End Function

    ''' <summary>
    ''' These fixed built-in names, joined by ';', set the default order of every field list built
    ''' here.
    ''' </summary>
    Private Shared Function msGetFields() As String
        Return "txtProspectName1;txtProspectName2;txtProspectEMail;txtProspectPhone;txtStreet;txtPostalCode;txtCity;txtHomePage;txtFirstName;txtLastName;txtMemo;chkNewsletter;cboPermissionGroup;cboCountry;txtFaxNr;cboProspectAddrTitle;cboProspectContactTitle;cboProspectPosition;cboProspectDepartment;cboProspectContactGroup;txtProspectContactEMail;txtProspectPhoneNr;txtProspectFaxNr;txtProspectPositionText;txtProspectMobil;txtProspectFormOfAddress;txtProspectContactName;txtCustomerEUVATNumber;txtStreet2;txtAddrTitle;txtPassword;cboAddrIndustrySector"
    End Function

    ''' <summary>
    ''' Puts the fields that have stored rows for the site type first, in the order the recordset
    ''' returns them (MandetoryOrder is passed as its last argument), then appends the rest.
    ''' Example: for list "A;B;C" and stored rows C then X, sSorted becomes "C" and sMissed "X". A
    ''' and B are then added, giving "C;X;A;B".
    ''' </summary>
    Public Shared Function sGetSortedFields(ByVal oClientInfo As ClientInfo, ByVal lSiteTypeID As Integer, ByVal sFieldList As String) As String
        Dim aryFieldList As String()
        Dim blnFieldFound As Boolean
        Dim lIndex As Integer
        Dim frsSortedSource As FastRecordset
        Dim sSorted As String
        Dim sMissed As String

        sSorted = String.Empty
        sMissed = String.Empty

        aryFieldList = Split(sFieldList, ";")

        lIndex = 0

        frsSortedSource = gfrsGetFastRecordset(oClientInfo, "FieldName", "tdCMSSiteTypeCreateProspectFields", "SiteTypeID=" & gsCStr(lSiteTypeID), String.Empty, "MandetoryOrder")
        blnFieldFound = False

        ' A stored name that occurs in the list is appended once per occurrence. A stored name
        ' absent from the list goes to sMissed, so it still appears in the result.
        Do While Not frsSortedSource.EOF
            'Field in List 
            For lIndex = 0 To aryFieldList.Length - 1
                If frsSortedSource.Fields(0).sValue = aryFieldList(lIndex) Then
                    'its in
                    sSorted = sSorted & frsSortedSource.Fields(0).sValue & ";"
                    blnFieldFound = True
                End If
            Next

            If Not blnFieldFound Then
                sMissed = sMissed & frsSortedSource.Fields(0).sValue & ";"
            End If

            blnFieldFound = False

            frsSortedSource.MoveNext()
        Loop

        frsSortedSource.Close()

        ' If no stored field matched, the input order is kept and the names stored only in the
        ' table are dropped.
        If sSorted.Length > 0 Then
            'remove last ";"
            sSorted = sSorted.Remove(sSorted.Length - 1, 1)
        Else
            sSorted = sFieldList
            sMissed = String.Empty
        End If

        If sMissed.Length > 0 Then
            'remove last ";"
            sMissed = sMissed.Remove(sMissed.Length - 1, 1)
        End If

        'now add not sorted in list
        For lIndex = 0 To aryFieldList.Length - 1
            ' Any listed field not yet in either part is added to sMissed with a leading ';', in
            ' the original list order.
            If InStr(0, ";" & sSorted & ";", ";" & aryFieldList(lIndex) & ";", True) = 0 Then
                If InStr(0, ";" & sMissed & ";", ";" & aryFieldList(lIndex) & ";", True) = 0 Then
                    sMissed = sMissed & ";" & aryFieldList(lIndex)
                End If
            End If
        Next

        ' The leading ';' joins the two parts. When nothing is missed, sMissed becomes ';' alone,
        ' so the result ends with ';' and splitting it gives a trailing empty name.
        If Left(sMissed, 1) <> ";" Then
            sMissed = ";" & sMissed
        End If

        Return sSorted & sMissed
    End Function

    ''' <summary>
    ''' Creates new a new customer
    ''' </summary>
    ''' <param name="oClientInfo">Client info object</param>
    ''' <param name="oNewCustomerValues">Plain customer values</param>
    ''' <param name="sTemplateCountryID">Country id of customer-template</param>
    Public Shared Function lCreateCustomerFromTemplate(ByVal oClientInfo As ClientInfo, ByVal oNewCustomerValues As DynamicObject, ByVal sTemplateCountryID As String) As Integer
        ' Returns the new CustomerID, or 0 if any step fails; the error message is translated and
        ' logged instead of thrown.
        Dim lReturn As Integer
        Dim rsCustomerTemplate As Recordset = Nothing
        Dim sNewCustomerNumber As String
        Dim sInsertStmt As String
        Dim lNewCustomerID As Integer = 0
        Dim lTemplateCustomer As Integer
        Dim oNewCustomerValue As DynamicObjectProperty
        Dim sCustomerNumber As String

        Try

            'load template customer
            lTemplateCustomer = glGetDBValue(oClientInfo, "DefaultCustomer", "tdCountries", "CountryID=" & gsStr2Sql(sTemplateCountryID))
            ' A result of 0 means nothing was found at that level. The lookup falls back from the
            ' country's DefaultCustomer to its country group's DefaultCustomer, then to the
            ' general property Template_WebShopCustomer.
            If lTemplateCustomer = 0 Then
                lTemplateCustomer = glGetDBValue(oClientInfo, "cg.DefaultCustomer", "tdCountryGroups cg INNER JOIN tdCountries c ON c.CountryGroup=cg.CountryGroupName", "c.CountryID=" & gsStr2Sql(sTemplateCountryID))
            End If
            If lTemplateCustomer = 0 Then
                lTemplateCustomer = glGetGeneralProperty(oClientInfo, "Template_WebShopCustomer")
            End If

            If lTemplateCustomer = 0 Then Throw New Exception("Es existiert kein Vorlagekunde!")

            ' All columns of the template row are loaded. The row is changed only in memory and
            ' serves as the source of the insert, so the template customer record itself is left
            ' unchanged.
            rsCustomerTemplate = grsGetDBRecordset(oClientInfo, "*", "tdCustomers", "CustomerID=" & lTemplateCustomer.ToString, , , wfEnumDataSources.wfDataSourceData)

            If rsCustomerTemplate.EOF Then Throw New Exception("Der Vorlagekunde konnte nicht ermittelt werden!")

            'create customer number
            lNewCustomerID = RecordID.glGetNextRecordID(oClientInfo, "tdCustomers")
            ' The next record ID replaces the template's CustomerID, so the insert creates a new
            ' key.
            rsCustomerTemplate.Fields("CustomerID").Value = lNewCustomerID

            ' The number pattern comes from the general property Template_WebshopCustomerNumber,
            ' read with "*" as the third argument. gsFormatBaseNumberNew turns it into the new
            ' number for "Customers".
            sCustomerNumber = gsGetGeneralProperty(oClientInfo, "Template_WebshopCustomerNumber", "*")

            sNewCustomerNumber = BaseNumberFormat.gsFormatBaseNumberNew(oClientInfo, sCustomerNumber, "Customers")
            rsCustomerTemplate.Fields("CustomerNumber").Value = sNewCustomerNumber

            'update fields
            If Not oNewCustomerValues Is Nothing Then
                ' Writing the generated number into the caller's values means the copy loop below
                ' sets that same number, so a CustomerNumber supplied by the caller cannot replace
                ' it. This also changes the object that was passed in.
                oNewCustomerValues.Prop("CustomerNumber") = sNewCustomerNumber

                oNewCustomerValue = Nothing
                ' Only properties whose names match a column of the template recordset are copied;
                ' all others are ignored.
                For Each oNewCustomerValue In oNewCustomerValues
                    If rsCustomerTemplate.Fields.bItemExists(oNewCustomerValue.sName) Then
                        rsCustomerTemplate.Fields(oNewCustomerValue.sName).Value = oNewCustomerValue.vntValue
                    End If
                Next
            End If

            ' Creation date and user are set after the copy, so any caller values for these
            ' columns are overwritten.
            rsCustomerTemplate.Fields("CreationDate").Value = Date.Now
            rsCustomerTemplate.Fields("CreationUser").Value = oClientInfo.oClientProperties.sCurrentUser

            sInsertStmt = gsGetInsertStmt(rsCustomerTemplate, "tdCustomers")

            ' The insert must affect exactly one row; any other count is treated as a failure.
            If Not glDBExecute(oClientInfo, sInsertStmt) = 1 Then
                Throw New Exception("Fehler bei der Anlage des Kunden!")
            End If

            lReturn = lNewCustomerID
        Catch ex As Exception
            oClientInfo.LogSysEvent(gsTranslate(oClientInfo, ex.Message))
            lReturn = 0
        Finally
            ' The template recordset is closed on every path, including failures after it was
            ' opened.
            If Not rsCustomerTemplate Is Nothing Then
                rsCustomerTemplate.Close()
                rsCustomerTemplate = Nothing
            End If
        End Try

        Return lReturn
    End Function

End Class
