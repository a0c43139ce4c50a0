' Builds the HTML for one radio-button input of a CMS form from its tdCMSOptions row, which is
' joined to its site type field by content id. The input's name comes from the internal name,
' possibly replaced by an individual name and suffixed by a status value. The preselection is read
' from a CMS info property or from the fixed value with a status substitution, and the input is
' marked Checked when that value equals the fixed value. Any failure is rethrown as a
' wfAppException carrying the content id.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.FrontendApp.CMS.ASPCMS
Imports dorrador.FrontendApp.CMS.ASPCMS.ASPCMSInfo
Imports dorrador.FrontendApp.CMS.ASPCMS.ASPCMSFunctions
Imports dorrador.BusinessTasks.CMS.CMSContentTypes.wfICMSContentTypes

Public Class OptionPage
  Implements ICMSContentTypeClass

  ''' <summary>
  ''' With no matching row every field stays empty, so the result is an input with no ID or NAME,
  ''' Value="" and Checked, because the empty preselection equals the empty fixed value.
  ''' </summary>
  Public Function gsGetContent(ByVal oInfo As Object, ByVal lContentID As Integer) As String Implements ICMSContentTypeClass.gsGetContent

    Dim oCMSInfo As ASPCMSInfo
    Dim sCode As FastString
    Dim rsData As Recordset

    Dim sValue As String = ""
    Dim sNameExtensionStatus As String = ""
    Dim sNameIndividuell As String = ""
    Dim sOptionIDAttr As String
    Dim sScript As String = ""
    Dim sScriptInclude As String = ""
    Dim sTabIndexAttr As String
    Dim sValueAttr As String
    Dim sValueField As String = ""
    Dim sValueFix As String = ""

    sTabIndexAttr = ""
    sValueAttr = ""
    sOptionIDAttr = ""

    Try
      oCMSInfo = CType(oInfo, ASPCMSInfo)

      rsData = grsGetDBRecordset(oCMSInfo.oClientInfo, "*", "tdCMSOptions left outer join tdCMSSiteTypeFields on tdCMSOptions.SiteTypeFieldID=tdCMSSiteTypeFields.SiteTypeFieldID", "ContentID=" & lContentID, "", "", wfEnumDataSources.wfDataSourceData)
      If rsData.EOF = False Then
        sValue = rsData.Fields("InternalName").sValue
        sNameExtensionStatus = rsData.Fields("InternalNameExtensionStatus").sValue
        sNameIndividuell = rsData.Fields("NameIndividual").sValue
        sScript = rsData.Fields("Script").sValue
        sScriptInclude = rsData.Fields("ScriptInclude").sValue
        sValueField = rsData.Fields("ValueField").sValue
        sValueFix = rsData.Fields("ValueFix").sValue
        sTabIndexAttr = rsData.Fields("TabIndex").sValue
      End If

      sOptionIDAttr = sValue

      ' The individual name either fills the @Internal@ placeholder or replaces the internal name
      ' entirely; for example, "Pay_@Internal@" with "Card" becomes "Pay_Card".
      If sNameIndividuell <> "" Then
        If InStr(0, sValue, "@Internal@", True) > 0 Then
          sValue = Replace(sValue, "@Internal@", sNameIndividuell, True)
        Else
          sValue = sNameIndividuell
        End If
      End If

      ' The preselection source is picked here. The user attribute placeholders take sValue from
      ' character 9 or 19 onward, because Mid is 1-based. "@InternalName@" reads the property
      ' "Temp" plus the name. Any other field drops its first and last character to form the
      ' property name, so "@Color@" reads "Color". Without a value field, a status extension
      ' substitutes into the fixed value instead.
      If sValueField <> "" Then
        If InStr(0, sValueField, "@UserAttribute,1000@", True) > 0 Then sValueField = Replace(sValueField, "@UserAttribute,1000@", Mid(sValue, 9), True)
        If InStr(0, sValueField, "@UserAttribute,2010@", True) > 0 Then sValueField = Replace(sValueField, "@UserAttribute,2010@", Mid(sValue, 19), True)
        If sValueField = "@InternalName@" Then
          sValueAttr = oCMSInfo.oCMSInfos.sProp("Temp" & sValue, "")
        Else
          sValueAttr = oCMSInfo.oCMSInfos.sProp(Mid(sValueField, 2, Len(sValueField) - 2), "")
        End If
      ElseIf sNameExtensionStatus <> "" Then
        sValueAttr = Replace(sValueFix, "@NameExtension@", gsStatusGetValue(oCMSInfo, glCInt(sNameExtensionStatus), True, True), True)
      End If

      sCode = New FastString
      sCode.bAppend("<INPUT ")

      ' With a status extension, ID and NAME both get the status value appended, and only this
      ' branch sets the TEMPNoCache flag for the content id to -1.
      If sNameExtensionStatus <> "" Then
        If sValue <> "" Then
          sCode.bAppend(" ID=""" & sValue & gsStatusGetValue(oCMSInfo, glCInt(sNameExtensionStatus), True, True) & """ ")
          sCode.bAppend(" NAME=""" & sValue & gsStatusGetValue(oCMSInfo, glCInt(sNameExtensionStatus), True, True) & """ ")
          oCMSInfo.oCMSInfos.Prop("TEMPNoCache" & lContentID) = -1
        End If
      Else
        If sValue <> "" Then
          sCode.bAppend(" ID=""" & sValue & """ ")
          sCode.bAppend(" NAME=""" & sValue & """ ")
        End If
      End If
      sCode.bAppend(" Type=""Radio"" ")
      If sTabIndexAttr <> "" Then sCode.bAppend(" tabindex=""" & sTabIndexAttr & """")
      sCode.bAppend(" Value = """ & sValueFix & """ ")
      ' The button starts selected only when the computed preselection exactly matches the value
      ' this button submits.
      If sValueAttr = sValueFix Then
        sCode.bAppend(" Checked ")
      End If
      sCode.bAppend(" ")

      ' The script has $1 replaced by the field name and $NameExt$ by the status value, and it is
      ' written inside the INPUT tag before the closing bracket.
      If sScript <> "" Then
        sScript = Replace(sScript, "$1", sValue, True)
        sScript = Replace(sScript, "$NameExt$", gsStatusGetValue(oCMSInfo, glCInt(sNameExtensionStatus), True, True), True)
        sCode.bAppend(vbCrLf & sScript)
      End If

      sCode.bAppend(">" & vbCrLf)
      sCode.bAppend("</INPUT>" & vbCrLf)

      ' The include is registered only once the markup has been built without error.
      If sScriptInclude <> "" Then gbAddScriptInclude(oCMSInfo, sScriptInclude)

      gsGetContent = sCode.sString

    Catch ex As Exception
      gsGetContent = ""
      ' The caller receives the exception rather than the empty string assigned just above.
      Throw New wfAppException("Fehler bei Content Option (" & lContentID & "):" & ex.Message)
    End Try

  End Function

  Private Sub Class_Terminate_Renamed()
    'Clean Up

  End Sub
End Class
