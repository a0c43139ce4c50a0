' Builds the XML for a planning's tree view, with the planning as the root node and its non-group
' resource allocations as child nodes. Each child node can carry a row of reserve, remove and
' delete buttons plus a status cell, chosen from lGetState. mbFindDate is a separate helper that
' scans a recordset of time rows for a given hour.
Imports Microsoft.VisualBasic



Imports dorrador.Sys
Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports dorrador.Sys.Main.Dictionary
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.BasicFunctions
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.FileFunctions
Imports dorrador.Sys.Json
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Web.HttpTools


Partial Public Class Planning


  Public Enum wfEnumPlanningDirection
    FromTo = 2
    Forwards = 1
    Backwards = -1
  End Enum

  ''' <summary>
  ''' lGetState results are compared against these members when choosing which buttons are enabled
  ''' and which status icon is shown.
  ''' </summary>
  Public Enum wfEnumPlanningState
    Planned = 0
    Allocated = 1
    Modified = 2
    Collusion = 3
    CollusionMaster = 4
    Rejected = 5
    UnderReservation = 6
  End Enum


  ''' <summary>
  ''' Returns True at the first row whose FromTime, plus one second, falls in lhour, leaving the
  ''' cursor on that row. A Nothing or empty recordset returns False.
  ''' </summary>
  Private Function mbFindDate(rs As Recordset, lhour As Integer) As Boolean
    Dim Fromtime As Date
    Dim FromTimeWithControl As Date


    If rs Is Nothing Then Exit Function
    If Not rs.EOF Then rs.MoveFirst()

    Do While Not rs.EOF
      Fromtime = rs("FromTime").dtValue
      ' The extra second moves an end-of-hour time into the next hour, so 09:59:59 counts as hour
      ' 10.
      FromTimeWithControl = Fromtime.AddSeconds(1)

      If FromTimeWithControl.Hour = lhour Then
        mbFindDate = True
        Exit Function
      End If
      rs.MoveNext()
    Loop

    If Not rs.EOF Then rs.MoveFirst()
  End Function


  Public Function sGetTreeXML(Optional oClientInfo As ClientInfo = Nothing, Optional lPlanningID As Integer = -1, Optional bAppendButtons As Boolean = True) As String
    Dim oFs As New FastString
    Dim oResource As New Resource


    Dim rs As Recordset
    Dim sButtons As String = ""
    Dim sSQL As String
    Dim sTemp As String
    Dim lResourceID As Integer

    ' -1 means use this instance's own planning ID, and Nothing means use its own client info.
    If lPlanningID = -1 Then lPlanningID = mlPlanningID
    If oClientInfo Is Nothing Then oClientInfo = moClientInfo


    ' Group resources are excluded, and rows are sorted by resource description, which fixes the
    ' order of the child nodes.
    sSQL = "SELECT PlanningID, PlanningAllocationID, tdResources.ResourceID " &
           " FROM tdResourcePlanningAllocation JOIN tdResources ON tdResourcePlanningAllocation.ResourceID=tdResources.ResourceID" &
           " WHERE PlanningID=" & lPlanningID & " AND IsGroup<>-1 ORDER BY ResourceDesc "


    rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL)

    sTemp = "<wfTreeView>"

    ' This node is closed only after the loop, so every resource node becomes its child.
    sTemp &= "<TreeViewNode>" &
             vbCrLf &
             "<ID>" & lPlanningID & "</ID>" &
             vbCrLf &
             "<Text>" & XmlFunctions.gsXMLEncode(DataMethods.gsGetDBValue(oClientInfo, "PlanningDesc", "tdResourcePlannings",
                                                      "PlanningID=" & lPlanningID, "",
                                                      Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)) &
             "</Text>" &
             vbCrLf


    Do While Not rs.EOF
      ' Without buttons, a row is skipped when its ResourceID equals the previous emitted row's,
      ' which collapses consecutive duplicates. With buttons, every allocation gets its own node.
      If lResourceID <> rs("ResourceID").lValue Or bAppendButtons Then
        oResource.bInit(oClientInfo, rs("ResourceID").lValue)
        If bAppendButtons Then
          sButtons = "<table><tr>"

          ' Reserve is disabled once the allocation is Allocated, and the next button is disabled
          ' until it is, so only one of the two is active.
          sButtons &= "<td>" &
            "<BUTTON style='height:19px' id='cmdAllocate' name='cmdAllocate' " & IIf(lGetState(lPlanningID, rs("PlanningAllocationID").lValue) = wfEnumPlanningState.Allocated, " DISABLED ", "") &
            " onclick='mAllocateEntry(" & rs("PlanningAllocationID").lValue & ")'><FONT size=1>" &
            gsTranslate(oClientInfo, "Reservieren") &
            "</FONT></BUTTON>" &
            "</td>"

          sButtons &= "<td>" &
            "<BUTTON style='height:19px' id='cmdAllocate' name='cmdAllocate' " & IIf(lGetState(lPlanningID, rs("PlanningAllocationID").lValue) <> wfEnumPlanningState.Allocated, " DISABLED ", "") &
            " onclick='mDeAllocateEntry(" & rs("PlanningAllocationID").lValue & ")'><FONT size=1>" &
            gsTranslate(oClientInfo, "Austragen ") &
            "</FONT></BUTTON>" &
            "</td>"

          sButtons &= "<td>" &
            "<BUTTON style='height:19px' id='cmdDel' name='cmdDel'  onclick='mDelEntry(" & rs("PlanningAllocationID").lValue & ")'><FONT size=1>" &
            gsTranslate(oClientInfo, "Entf.") &
            "</FONT></BUTTON>" &
            "</td>"



          sButtons &= "<td>"
          ' Allocated and Collusion show an image and Planned shows text. Any other state leaves
          ' the cell empty.
          Select Case lGetState(lPlanningID, rs("PlanningAllocationID").lValue)
            Case wfEnumPlanningState.Allocated
              sButtons &= "<IMG  SRC='" & oClientInfo.sWebPageRoot & "/images/button_done.gif'></img>"
            Case wfEnumPlanningState.Collusion
              sButtons &= "<IMG  SRC='" & oClientInfo.sWebPageRoot & "/images/button_record.gif'></img>"
            Case wfEnumPlanningState.Planned
              sButtons &= gsTranslate(oClientInfo, "möglich")
          End Select
          sButtons &= "</td>"

          sButtons &= "</tr></table>"

        End If

        ' When bAppendButtons is False, sButtons is still its initial empty string.
        sTemp &= oResource.sTreeNodeXML(False, lPlanningID, rs("PlanningAllocationID").lValue, sButtons, bAppendButtons)
        lResourceID = rs("ResourceID").lValue
      End If
      rs.MoveNext()
    Loop

    sTemp &= "</TreeViewNode>"
    sTemp &= "</wfTreeView>"

    Return sTemp
  End Function


End Class
