''' <summary>
''' Converts a DynamicObject to and from flat XML whose root holds one child element per property.
''' gbInit parses the text, clears the object and stores each child's text under its element name,
''' so every value read back is a string. gsXml enumerates the properties into a FastString, one
''' line per element inside a Values root. msFormatVariantValue writes DBNull as empty, valid dates
''' through gdtCDate, integers unchanged and other text XML-encoded. Numbers with at most two
''' decimals use #,##0.00, so 1234.5 becomes 1,234.50, while 1.234 is written in full.
''' </summary>
Public Class DynamicObjectTools

    Public Shared Function gbInit(ByVal oDyn As DynamicObject, ByVal sXml As String) As Boolean
        Dim oDoc As XDocument
        Dim xe As XElement
        oDoc = XDocument.Parse(sXml)
        oDyn.gbClear()
        For Each xe In oDoc.Root.Nodes
            oDyn.Prop(xe.Name.ToString) = xe.Value
        Next

        Return True
    End Function

    Public Shared Function gsXml(ByVal oDyn As DynamicObject) As String
        Dim oFastString As FastString
        Dim oProp As DynamicObjectProperty
        oFastString = New FastString
        oFastString.bAppend("<Values>" & vbCrLf)
        For Each oProp In oDyn
            oFastString.bAppend("<" & oProp.sName & ">" & msFormatVariantValue(oProp.vntValue) & "</" & oProp.sName & ">" & vbCrLf)
        Next
        oFastString.bAppend("</Values>" & vbCrLf)

        Return oFastString.sString
    End Function

    Private Shared Function msFormatVariantValue(ByVal vntValue As Object) As String
        Dim sValue As String
        Dim nDataType As wfEnumDataTypes
        sValue = ""
        If IsDBNull(vntValue) Then
            sValue = ""
        Else
            nDataType = DatatypeFunctions.glGetDataType(vntValue)
            If nDataType = wfEnumDataTypes.wfDataTypeDate Then
                If DatatypeFunctions.gbDate(vntValue) Then
                    sValue = DatatypeFunctions.gdtCDate(CStr(vntValue))
                Else
                    'invalid date found
                End If
            ElseIf nDataType = wfEnumDataTypes.wfDataTypeInt Then
                sValue = vntValue
            ElseIf nDataType = wfEnumDataTypes.wfDataTypeNumber Then
                If DatatypeFunctions.gcRound(CDec(vntValue), 2, wfEnumRoundMode.wfRoundModeNormal) = CDec(vntValue) Then
                    sValue = Format(CDec(vntValue), "#,##0.00")
                Else
                    sValue = CStr(CDec(vntValue))
                End If
            Else
                If vntValue.GetType.FullName = "System.Guid" Then
                    sValue = XMLFunctions.gsXMLEncode(vntValue.ToString)
                Else
                    sValue = XMLFunctions.gsXMLEncode(vntValue)
                End If
            End If

        End If
        Return sValue
    End Function

End Class
