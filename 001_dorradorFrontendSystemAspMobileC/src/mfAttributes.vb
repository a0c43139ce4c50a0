' Renders an editable mobile form listing the attributes that apply to one entity, showing the
' current values of one record. Render builds a single recordset query from the entity and record
' IDs plus an optional per-entity name filter. It then walks the rows in group order, writing a
' bold group label whenever the group changes and one input or select per attribute. msConvertDate
' reshapes stored dates for date inputs, and mlstValues supplies the options for list attributes.
' Both IDs are read inside Render, so they are set before rendering.
Option Strict On
Option Explicit On

Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Main

<System.Web.UI.ToolboxData("<{0}:mfAttributes runat=""server""></{0}:mfAttributes>")>
Public Class mfAttributes
    Inherits AspControls.wfBaseControl

    ''' <summary>
    ''' Entity whose targeted attributes are listed; it is spliced into the join condition and into
    ''' the name of the filter property.
    ''' </summary>
    Private mlEntityID As Integer
    ''' <summary>
    ''' Record whose values are shown; it is matched against tdAttributeValues.RecordID in the join.
    ''' </summary>
    Private mlRecordID As Integer

#Region "Properties"
    Public Property lEntityID As Integer
        Get
            Return mlEntityID
        End Get
        Set(value As Integer)
            mlEntityID = value
        End Set
    End Property

    Public Property lRecordID As Integer
        Get
            Return mlRecordID
        End Get
        Set(value As Integer)
            mlRecordID = value
        End Set
    End Property
#End Region

#Region "Render"
    Protected Overrides Sub Render(ByVal oWriter As System.Web.UI.HtmlTextWriter)
        Dim sTLQuery As String = "ag.AttributeGroupDesc,a.AttributeName, a.AttributeDesc,a.AttributeType, av.*"

        ' The INNER JOIN on tdAttributeTargets keeps only attributes targeted at this entity.
        ' Groups and values are LEFT JOINs, so attributes with no group or no stored value still
        ' appear, with empty fields.
        Dim sFullFrom As String = "tdAttributes a LEFT JOIN tdAttributeGroups ag ON a.AttributeGroup = ag.AttributeGroupName INNER JOIN tdAttributeTargets at ON at.AttributeName = a.AttributeName AND at.AttributeEntity = " & mlEntityID &
            " LEFT JOIN tdAttributeValues av ON av.EntityID = at.AttributeEntity AND av.RecordID=" & mlRecordID
        Dim sFullFilter As String = ""

        ' The memo property holds a semicolon-separated list of attribute names. For example,
        ' "Color;Size" becomes two entries, each passed through gs2Sql and joined by commas for
        ' the IN filter. An empty property leaves the filter blank, so every targeted attribute is
        ' listed.
        Dim sShowAttributes As String = GeneralProperties.gsGetGeneralPropertyMemo(oClientInfo, "Phone_AttributeFilter_" & mlEntityID.ToString)
        If (Not String.IsNullOrEmpty(sShowAttributes)) Then
            sShowAttributes = String.Join(",", sShowAttributes.Split(";"c).Select(Function(sName) sName.gs2Sql))
        End If
        If (Not String.IsNullOrEmpty(sShowAttributes)) Then
            sFullFilter = "a.AttributeName IN (" & sShowAttributes & ")"
        End If
        ' Sorting by group description first lets the loop emit each group header once, since the
        ' header check only compares with the previous row.
        Dim sFullSort As String = "ag.AttributeGroupDesc, a.AttributeDesc"
        Dim oRS As Recordset
        oRS = DataMethods.grsGetDBRecordset(oClientInfo, sTLQuery, sFullFrom, sFullFilter, "", sFullSort)

        Dim sGroup As String = ""
        Dim sGroupOld As String = ""
        Dim sAttrDesc As String = ""
        Dim sAttributeName As String = ""
        Dim sAttributeValue As String = ""
        Dim lAttributeType As Integer = 0
        Dim bReadOnly As Boolean = False
        While (Not oRS.EOF)

            Dim sCurType As String = "text"
            Dim sExtraHTML As String = ""
            Dim sSelected As String = ""

            sGroup = oRS("AttributeGroupDesc").sValue
            sAttrDesc = oRS("AttributeDesc").sValue
            sAttributeName = oRS("AttributeName").sValue
            ' Values are stored in one column per attribute, named Attr_ followed by the attribute
            ' name, so the value is read through that derived column name.
            sAttributeValue = oRS("Attr_" & oRS("AttributeName").sValue).sValue
            lAttributeType = oRS("AttributeType").lValue
            ' Type codes: 3 is a date, 1 and 2 are numbers, 4 is a checkbox and 5 is a list
            ' select; any other code keeps the text input.
            If (lAttributeType = 3) Then
                sCurType = "date"
                If (Not String.IsNullOrEmpty(sAttributeValue)) Then
                    sAttributeValue = msConvertDate(sAttributeValue)
                End If
            End If
            If (lAttributeType = 1) Then
                sCurType = "number"
            End If
            If (lAttributeType = 2) Then
                sCurType = "number"
            End If

            If (lAttributeType = 4) Then
                sCurType = "checkbox"
                ' A stored -1, the Visual Basic True value, marks the checkbox as checked. Any
                ' other value leaves it unchecked, while the value attribute still carries the raw
                ' string.
                If sAttributeValue = "-1" Then
                    sExtraHTML = "checked"
                End If
            End If

            ' sGroupOld starts empty, so a first row whose group is also empty gets no header.
            If (sGroup <> sGroupOld) Then
                oWriter.Write("<label><b>" & System.Web.HttpUtility.HtmlEncode(sGroup) & "</b></label><br>")
                sGroupOld = sGroup
            End If

            Dim sNameHtml As String = System.Web.HttpUtility.HtmlEncode(sAttributeName)
            Dim sDescHtml As String = System.Web.HttpUtility.HtmlEncode(sAttrDesc)

            If Not (lAttributeType = 5) Then

                oWriter.Write("<label for = """ & sNameHtml & """>" & sDescHtml & "</label>")

                ' Every input calls the client-side mChangeMobileAttribute on change and uses the
                ' attribute name as both name and id.
                oWriter.Write("<input type=""" & sCurType & """ " & sExtraHTML & " data-clear-btn="" true"" onchange=""mChangeMobileAttribute(this)"" name=""" & sNameHtml & """ id=""" & sNameHtml & """ value=""" & System.Web.HttpUtility.HtmlEncode(sAttributeValue) & """>")
            Else
                oWriter.Write(" <div  class=""entryField"">")
                oWriter.Write("<label for = """ & sNameHtml & """>" & sDescHtml & "</label>")
                oWriter.Write("<select name=""" & sNameHtml & """ onchange=""mChangeMobileAttribute(this)"" id=""" & sNameHtml & """>")
                For Each sValue As String In mlstValues(oClientInfo, sAttributeName)
                    sSelected = ""
                    ' An exact string match picks the selected option, so an empty stored value
                    ' selects the leading blank option added by mlstValues.
                    If sValue = sAttributeValue Then
                        sSelected = "selected"
                    End If
                    Dim sValueHtml As String = System.Web.HttpUtility.HtmlEncode(sValue)
                    oWriter.Write("<option value=""" & sValueHtml & """ " & sSelected & ">" & sValueHtml & "</option>")
                Next
                oWriter.Write(" </select>")
                oWriter.Write("</div>")
            End If

            oRS.MoveNext()
        End While
    End Sub

    ''' <summary>
    ''' Returns the value as yyyy-MM-dd, the form a date input accepts. If gdtCDate throws, it
    ''' returns an empty string, so an unparseable stored date shows as blank.
    ''' </summary>
    Private Function msConvertDate(ByVal sValue As String) As String
        Try
            Return DataTypeFunctions.gdtCDate(sValue).ToString("yyyy-MM-dd")
        Catch ex As Exception
        End Try
        Return ""
    End Function

    Private Function mlstValues(oClientInfo As ClientInfo, ByVal sAttribute As String) As List(Of String)
        Dim lstValues As New List(Of String)
        ' The leading empty entry gives each list select a blank choice ahead of the values read
        ' from tdAttributesLists.
        lstValues.Add("")
        Dim oRS As Recordset = DataMethods.grsGetDBRecordset(oClientInfo, "ListValue", "tdAttributesLists", "AttributeName=" & sAttribute.gs2Sql, "")
        While Not oRS.EOF
            lstValues.Add(oRS("ListValue").sValue)
            oRS.MoveNext()
        End While
        Return lstValues
    End Function
#End Region

End Class
