Imports System.Web
Imports dorrador.Sys.Data
Imports dorrador.BusinessTasks.CMS.CMSAddIn.wfICMSAddin

Namespace Global.dorrador.FrontendApp.CMS.ASPCMS

    ''' <summary>Layouts (tdCMSLayouts): the HTML design of a site type and its list settings.</summary>
    Public Class ASPCMSDesign
        ''' <summary>
        ''' Every layout getter of this class reads through here, so each call is its own query on
        ''' tdCMSLayouts; sField goes into the column list as given, which is why callers pass only
        ''' the fixed column names below.
        ''' </summary>
        Private Function msValue(ByVal oInfo As ASPCMSInfo, ByVal lLayoutID As Integer, ByVal sField As String) As String
            Return DataMethods.gsGetDBValuePQ(oInfo.oClientInfo, sField, "tdCMSLayouts", "LayoutID=@ID", New QueryParams("ID", lLayoutID))
        End Function

        ''' <summary>The design of a layout; a format other than 0 is written into its first tag; bReplace fills in [CMSInfo:..], bClearPermission takes out the permission marks.</summary>
        Public Function sGetDesign(ByVal oInfo As ASPCMSInfo, ByVal lLayoutID As Integer, ByVal lFormatID As Integer, Optional ByVal bReplace As Boolean = False, Optional ByVal bClearPermission As Boolean = False) As String
            Dim sDesign As String = msValue(oInfo, lLayoutID, "Design")
            ' The format goes into the design's first tag only, so the design must open with a
            ' tag; a design that starts with text is returned without the format.
            If lFormatID <> 0 AndAlso sDesign.StartsWith("<") Then
                ' The first blank or '>' ends the tag name. In "<TABLE class=x>" it sits at 6, and
                ' format "BORDER=1" gives "<TABLE BORDER=1 class=x>"; "<DIV>" gives "<DIV
                ' BORDER=1>".
                Dim lPos As Integer = sDesign.IndexOfAny(New Char() {" "c, ">"c})
                ' lPos > 0 requires a tag name before the split point; a lone "<" with no blank or
                ' '>' gives -1 and the design stays as it was.
                If lPos > 0 Then sDesign = sDesign.Substring(0, lPos) & " " & oInfo.oFormat.sGetFormat(oInfo, lFormatID) & sDesign.Substring(lPos)
            End If
            ' The visitor's values are filled in before the marks are taken out, so a [CMSInfo:..]
            ' inside a permission block is replaced as well.
            If bReplace Then sDesign = oInfo.oSite.sReplaceCMSInfo(oInfo, sDesign)
            ' With the optional flags of gsClearPermission left at True, the marks of all three
            ' kinds (new, change, read-only) are removed and the text they enclose is kept.
            If bClearPermission Then sDesign = ASPCMSFunctions.gsClearPermission(oInfo, 2, sDesign)
            Return sDesign
        End Function

        Public Function lGetSiteType(ByVal oInfo As ASPCMSInfo, ByVal lLayoutID As Integer) As Integer
            Return glCInt(msValue(oInfo, lLayoutID, "SiteTypeID"))
        End Function

        ''' <summary>The layout the current alternative mode asks for, else lDefaultID.</summary>
        Public Function mlGetAlternateLayoutID(ByVal oInfo As ASPCMSInfo, ByVal lLayoutID As Integer, ByVal lDefaultID As Integer) As Integer
            ' The alternate is used only when the layout names one and the page runs in a mode
            ' other than 0. With AlternateLayoutID 17 and lMode 1 the result is 17; with lMode 0
            ' it is lDefaultID, not lLayoutID.
            Dim lAlt As Integer = glCInt(msValue(oInfo, lLayoutID, "AlternateLayoutID"))
            Return If(lAlt <> 0 AndAlso oInfo.lMode <> 0, lAlt, lDefaultID)
        End Function

        ''' <summary>Replaces [Action] in a template by the form action of the layout's site type.</summary>
        Public Function sReplaceClassActions(ByVal oInfo As ASPCMSInfo, ByVal lLayoutID As Integer, ByVal sTemplate As String, ByVal lSiteTypeID As Integer, Optional ByVal bSSL As Boolean = False) As String
            ' The action is built from the site and group currently shown, not from the layout,
            ' and every [Action] in the template is replaced; bSSL is handed on to gsActionCMS as
            ' given.
            Return sTemplate.Replace("[Action]", ASPCMSFunctions.gsActionCMS(oInfo, oInfo.lCurrentSiteID, oInfo.lCurrentGroupID, bSSL))
        End Function

        ''' <summary>
        ''' From here on each getter returns one column of the layout's row: the number columns
        ''' through glCInt, the text columns as read.
        ''' </summary>
        Public Function lGetDataViewID(ByVal oInfo As ASPCMSInfo, ByVal lLayoutID As Integer) As Integer
            Return glCInt(msValue(oInfo, lLayoutID, "DataViewID"))
        End Function
        Public Function sGetDataViewFields(ByVal oInfo As ASPCMSInfo, ByVal lLayoutID As Integer) As String
            Return msValue(oInfo, lLayoutID, "DataViewFields")
        End Function
        Public Function sGetTargetField(ByVal oInfo As ASPCMSInfo, ByVal lLayoutID As Integer) As String
            Return msValue(oInfo, lLayoutID, "TargetField")
        End Function
        Public Function sGetTargetField2(ByVal oInfo As ASPCMSInfo, ByVal lLayoutID As Integer) As String
            Return msValue(oInfo, lLayoutID, "TargetField2")
        End Function
        Public Function lGetTargetStatus(ByVal oInfo As ASPCMSInfo, ByVal lLayoutID As Integer) As Integer
            Return glCInt(msValue(oInfo, lLayoutID, "TargetStatus"))
        End Function
        Public Function lGetTargetStatus2(ByVal oInfo As ASPCMSInfo, ByVal lLayoutID As Integer) As Integer
            Return glCInt(msValue(oInfo, lLayoutID, "TargetStatus2"))
        End Function
        Public Function sGetReferenceField(ByVal oInfo As ASPCMSInfo, ByVal lLayoutID As Integer) As String
            Return msValue(oInfo, lLayoutID, "ReferenceField")
        End Function
        Public Function sGetReferenceField2(ByVal oInfo As ASPCMSInfo, ByVal lLayoutID As Integer) As String
            Return msValue(oInfo, lLayoutID, "ReferenceField2")
        End Function
        Public Function lGetReferenceStatus(ByVal oInfo As ASPCMSInfo, ByVal lLayoutID As Integer) As Integer
            Return glCInt(msValue(oInfo, lLayoutID, "ReferenceStatus"))
        End Function
        Public Function lGetReferenceStatus2(ByVal oInfo As ASPCMSInfo, ByVal lLayoutID As Integer) As Integer
            Return glCInt(msValue(oInfo, lLayoutID, "ReferenceStatus2"))
        End Function
        Public Function sGetReferenceDefault(ByVal oInfo As ASPCMSInfo, ByVal lLayoutID As Integer) As String
            Return msValue(oInfo, lLayoutID, "ReferenceDefault")
        End Function
        Public Function sGetReferenceDefault2(ByVal oInfo As ASPCMSInfo, ByVal lLayoutID As Integer) As String
            Return msValue(oInfo, lLayoutID, "ReferenceDefault2")
        End Function
        Public Function sGetNullReferenceType(ByVal oInfo As ASPCMSInfo, ByVal lLayoutID As Integer) As String
            Return msValue(oInfo, lLayoutID, "NullReferenceType")
        End Function
        Public Function sGetNullReferenceField(ByVal oInfo As ASPCMSInfo, ByVal lLayoutID As Integer) As String
            Return msValue(oInfo, lLayoutID, "NullReferenceField")
        End Function
        Public Function sGetNullReferenceStatus(ByVal oInfo As ASPCMSInfo, ByVal lLayoutID As Integer) As Integer
            Return glCInt(msValue(oInfo, lLayoutID, "NullReferenceStatus"))
        End Function
        Public Function lGetSortStatus(ByVal oInfo As ASPCMSInfo, ByVal lLayoutID As Integer) As Integer
            Return glCInt(msValue(oInfo, lLayoutID, "SortStatus"))
        End Function
        Public Function lGetSortDynamicValuesStatus(ByVal oInfo As ASPCMSInfo, ByVal lLayoutID As Integer) As Integer
            Return glCInt(msValue(oInfo, lLayoutID, "SortDynamicValuesStatus"))
        End Function
        Public Function sGetEventParameter(ByVal oInfo As ASPCMSInfo, ByVal lLayoutID As Integer) As String
            Return msValue(oInfo, lLayoutID, "EventParameter")
        End Function
        Public Function lGetEventParameterStatus(ByVal oInfo As ASPCMSInfo, ByVal lLayoutID As Integer) As Integer
            Return glCInt(msValue(oInfo, lLayoutID, "EventParameterStatus"))
        End Function
        Public Function sGetFreeClause(ByVal oInfo As ASPCMSInfo, ByVal lLayoutID As Integer) As String
            Return msValue(oInfo, lLayoutID, "FreeClause")
        End Function
        Public Function sGetEntitySearchHistory(ByVal oInfo As ASPCMSInfo, ByVal lLayoutID As Integer) As String
            Return msValue(oInfo, lLayoutID, "EntitySearchHistory")
        End Function
        Public Function lGetEntitySearchHistoryStatus(ByVal oInfo As ASPCMSInfo, ByVal lLayoutID As Integer) As Integer
            Return glCInt(msValue(oInfo, lLayoutID, "EntitySearchHistoryStatus"))
        End Function
        Public Function sGetEntitySetReadRecordHistory(ByVal oInfo As ASPCMSInfo, ByVal lLayoutID As Integer) As String
            Return msValue(oInfo, lLayoutID, "EntitySetReadRecordHistory")
        End Function
        Public Function sGetDirectEntity(ByVal oInfo As ASPCMSInfo, ByVal lLayoutID As Integer) As String
            Return msValue(oInfo, lLayoutID, "DirectEntity")
        End Function
        Public Function sGetDirectEntityField(ByVal oInfo As ASPCMSInfo, ByVal lLayoutID As Integer) As String
            Return msValue(oInfo, lLayoutID, "DirectEntityField")
        End Function
    End Class

    ''' <summary>Data views of list layouts (049) and their fields written into a template.</summary>
    Public Class ASPCMSDataView
        ''' <summary>Reads the user data view with the options the list contents hand on: 0 the fields ("View.Field;..."),
        ''' 1 and 2 the reference fields and their values (";"-lists; a field past the values is only read), 3 the sort,
        ''' 4 the search form's values, 8 and 9 the page and its size (a size above 0 reads that page), 12 a free clause.</summary>
        Public Function goDataView(ByVal oInfo As ASPCMSInfo, ByVal vntDataViewID As Object, ParamArray ByVal vntOptions() As Object) As dorrador.Sys.DataViews.DataView
            Dim oDataView As New dorrador.Sys.DataViews.DataView
            Dim lDataViewID As Integer = glCInt(vntDataViewID)
            ' An option past the end of vntOptions reads as "", so callers may pass only the
            ' leading options; with five options, sOption(12) is "".
            Dim sOption = Function(i As Integer) If(i < vntOptions.Length, gsCStr(vntOptions(i)), "")
            ' A data view that cannot be set up stops the page with a wfAppException, whose
            ' message is meant for the visitor.
            If Not oDataView.bInit(oInfo.oClientInfo, lDataViewID) Then Throw New wfAppException("Datensicht " & lDataViewID & " ist nicht bekannt.")
            If sOption(0) <> "" Then oDataView.bAddDataFields(oInfo.oClientInfo, sOption(0))
            ' The values are split first, because each field at position i takes value i.
            Dim asValues() As String = sOption(2).Split(";"c)
            Dim asFields() As String = sOption(1).Split(";"c)
            For i As Integer = 0 To asFields.Length - 1
                ' Empty entries are skipped, so a trailing or doubled ";" in the field list does
                ' no harm.
                If asFields(i) = "" Then Continue For
                ' Splitting "" yields one empty value, so the check on sOption(2) is needed;
                ' without it the first field would be filtered on "". With fields "A.X;A.Y;A.Z"
                ' and values "1;2", X = 1 and Y = 2 become clauses, and Z is only read.
                If sOption(2) <> "" AndAlso i < asValues.Length Then oDataView.bAddAdditionalClauseField(oInfo.oClientInfo, asFields(i), asValues(i)) Else oDataView.bAddDataField(oInfo.oClientInfo, asFields(i))
            Next
            If sOption(3) <> "" Then oDataView.sOrderField = sOption(3)
            ' Search values are used only when they look like the XML the search form keeps; any
            ' other text is ignored.
            If sOption(4).StartsWith("<") Then mAddSearchClauses(oInfo, oDataView, sOption(4))
            If sOption(12) <> "" Then oDataView.bAddAdditionalClauseField(oInfo.oClientInfo, sOption(12))
            ' In a one-line If both statements after Then are conditional, so the page is set only
            ' together with a size above 0. Options 8 = "3" and 9 = "20" read page 3 of 20 rows;
            ' size 0 leaves paging as bInit set it.
            If glCInt(sOption(9)) > 0 Then oDataView.lPage = glCInt(sOption(8)) : oDataView.lPageSize = glCInt(sOption(9))
            ' The view is read only after every clause, the sort and the paging are set, so all of
            ' them take effect in this one read.
            If Not oDataView.bReadData(oInfo.oClientInfo) Then Throw New wfAppException("Datensicht " & lDataViewID & " kann nicht gelesen werden.")
            Return oDataView
        End Function

        ''' <summary>The search form's values (as the business search keeps them: <VALUES><DataView_AllFields>text</DataView_AllFields>...
        ''' <Matchcase>..</Matchcase></VALUES>): each text of DataView_AllFields or DataView_StringFields is looked for in every text
        ''' field of the view (contained, or equal with Matchcase), the fields joined by OR.</summary>
        Private Sub mAddSearchClauses(ByVal oInfo As ASPCMSInfo, ByVal oDataView As dorrador.Sys.DataViews.DataView, ByVal sValues As String)
            Dim oXML As New System.Xml.XmlDocument
            ' Malformed search XML raises an XmlException from LoadXml; it is not caught here.
            oXML.LoadXml(sValues)
            ' Matchcase may stand anywhere in the document. If it is missing, the search is not
            ' case-matched.
            Dim oMatchcase As System.Xml.XmlNode = oXML.SelectSingleNode("//Matchcase")
            Dim bMatchcase As Boolean = oMatchcase IsNot Nothing AndAlso gbCBool(oMatchcase.InnerText)
            ' The XPath union takes both node kinds in document order, so each search text adds
            ' its own set of clauses.
            For Each oNode As System.Xml.XmlNode In oXML.SelectNodes("//DataView_AllFields|//DataView_StringFields")
                If oNode.InnerText = "" Then Continue For
                For Each oField As dorrador.Sys.DataViews.DataViewField In oDataView.DataViewFields
                    ' Only fields with type 0 (the text fields) are searched.
                    If oField.lFieldType <> 0 Then Continue For
                    Dim oClause As New dorrador.Sys.DataViews.AdditionalClauseField
                    ' The clause mode follows Matchcase: 0 when it is set, 8 otherwise. The view
                    ' field is named as "View.Field".
                    oClause.bInit(oInfo.oClientInfo, oField.sDataViewName & "." & oField.sFieldName, oNode.InnerText, If(bMatchcase, 0, 8))
                    ' Concat mode 1 joins these clauses by OR. One search text over three text
                    ' fields matches a row in which any of the three fits.
                    oClause.lConcatMode = 1
                    oDataView.DataViewClauses.Add(oClause, "", -1, -1)
                Next
            Next
        End Sub

        ''' <summary>Replaces [Field] by the value of that field in the current row of the data view.</summary>
        Public Function sReplaceContent(ByVal oInfo As ASPCMSInfo, ByVal sTemplate As String, ByVal oDataView As dorrador.Sys.DataViews.DataView, ByVal lSiteID As Integer, ByVal lGroupID As Integer, ParamArray ByVal vntOptions() As Object) As String
            ' Without data, or with the row pointer past the last row, the template comes back
            ' untouched, placeholders included.
            If oDataView Is Nothing OrElse oDataView.rsData Is Nothing OrElse oDataView.rsData.EOF Then Return sTemplate
            For Each oField As Field In oDataView.rsData.Fields
                ' Only names of the view's fields are replaced, so any other bracketed text stays
                ' as written. With a field Qty holding "12", "[Qty] pcs" becomes "12 pcs".
                sTemplate = sTemplate.Replace("[" & oField.Name & "]", oField.sValue)
            Next
            Return sTemplate
        End Function
    End Class

    ''' <summary>Sites: contents placed into a design and the visitor's values written into text.</summary>
    Public Class ASPCMSSite
        ''' <summary>Replaces each [Content:ID] by the rendered content.</summary>
        Public Function sReplaceContent(ByVal oInfo As ASPCMSInfo, ByVal sHTML As String, ByVal lSiteID As Integer, ByVal lGroupID As Integer) As String
            Dim oMatch As System.Text.RegularExpressions.Match
            Do
                ' The search starts again at the beginning after each replacement, so [Content:n]
                ' tags that a rendered content writes are expanded too.
                oMatch = System.Text.RegularExpressions.Regex.Match(sHTML, "\[Content:(\d+)\]")
                If Not oMatch.Success Then Exit Do
                ' The tag is cut out by position and length and the content's HTML is put in its
                ' place; an unknown content type raises the wfAppException of sGetContent.
                sHTML = sHTML.Substring(0, oMatch.Index) & oInfo.oContent.sGetContent(oInfo, CInt(oMatch.Groups(1).Value)) & sHTML.Substring(oMatch.Index + oMatch.Length)
            Loop
            Return sHTML
        End Function

        ''' <summary>Replaces each [CMSInfo:Name] by the visitor's value of that name.</summary>
        Public Function sReplaceCMSInfo(ByVal oInfo As ASPCMSInfo, ByVal sText As String) As String
            ' A name the visitor has no value for yields "". [CMSInfo:Status_5] yields the value
            ' that gbStatusSetValue stored for status 5.
            Return System.Text.RegularExpressions.Regex.Replace(sText, "\[CMSInfo:([^\]]+)\]", Function(m) oInfo.oCMSInfos.sProp(m.Groups(1).Value, ""))
        End Function

        ''' <summary>Replaces [Menu:ContentID] like a content.</summary>
        Public Function sReplaceMenu(ByVal oInfo As ASPCMSInfo, ByVal sHTML As String) As String
            ' Regex.Replace makes a single pass, so menu tags inside a menu's own output are not
            ' expanded, unlike in sReplaceContent.
            Return System.Text.RegularExpressions.Regex.Replace(sHTML, "\[Menu:(\d+)\]", Function(m) oInfo.oContent.sGetContent(oInfo, CInt(m.Groups(1).Value)))
        End Function

        ''' <summary>Runs gbInitSiteType of the site type's add-in, when it has one.</summary>
        Public Function bInitSiteType(ByVal oInfo As ASPCMSInfo, ByVal lSiteID As Integer, ByVal lSiteTypeID As Integer) As Boolean
            Dim oAddIn As Object = ASPCMSMain.goGetAddIn(oInfo, lSiteTypeID)
            ' Only an add-in that implements ICMSAddinInit is run, and its result becomes the
            ' result here.
            If TypeOf oAddIn Is ICMSAddinInit Then Return DirectCast(oAddIn, ICMSAddinInit).gbInitSiteType(oInfo, lSiteTypeID)
            ' A site type without an add-in, or with one that has no init step, counts as ready.
            Return True
        End Function
    End Class

End Namespace
