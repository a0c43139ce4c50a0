' Takes user data sent as XML with an event and writes it to the hosting tables. OnBefore gets the
' XML from the event parameter and passes it to mbSaveData. mbSaveData reads three RECORD nodes,
' gives the user a name not yet used in tdHostingUsers and new numbered initials, and inserts one
' row into tdHostingUsers and one into tdHostingUserEditions. It also inserts into tdHosting when
' that record is present. The initials are written into both user records before the INSERTs are
' built, so both rows carry the same value.
Option Strict Off
Option Explicit On

Imports dorrador.Sys.Xml
Imports dorrador.Sys.Data
Imports dorrador.Sys
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Sys.Data.RecordID
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.FileFunctions
Imports dorrador.Sys.Tools.DataTypes

Public Class TransferUserData
    Implements Sys.Main.ISysEvents2

    Public Sub OnAfter(oClientInfo As Sys.Data.ClientInfo, sPublisher As String, sEventName As String, sParams As String, oParam As Object, ByRef bError As Boolean,
                                    ByRef sMsg As String) Implements Sys.Main.ISysEvents2.OnAfter
    End Sub

    Public Sub OnBefore(oClientInfo As Sys.Data.ClientInfo, sPublisher As String, sEventName As String, sParams As String, oParam As Object, ByRef bCancel As Boolean,
                                     ByRef sMsg As String) Implements Sys.Main.ISysEvents2.OnBefore
        Dim oDynParam As Sys.Tools.DynamicObject
        Dim sXML As String

        ' oParam must be a DynamicObject with a Params property holding the XML; CallerNumber
        ' falls back to an empty string.
        oDynParam = oParam

        sXML = oDynParam.sProp("Params")
        Dim sCallerNumber As String = oDynParam.sProp("CallerNumber", "")
        ' On failure the translated prefix goes in front of any detail mbSaveData left in sMsg,
        ' and the result is logged; on success sMsg is overwritten with "OK".
        If Not mbSaveData(oClientInfo, sXML, sCallerNumber, sMsg) Then
            sMsg = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Weiterleiten der Benutzerdaten.") & sMsg
            oClientInfo.LogSysEvent("TransferUserData" & sMsg)
        Else
            sMsg = "OK"
        End If
    End Sub

    Public Sub OnInfo(oClientInfo As Sys.Data.ClientInfo, sPublisher As String, sEventName As String, sParams As String, oParam As Object, ByRef sMsg As String) Implements Sys.Main.ISysEvents2.OnInfo
    End Sub

    ''' <summary>
    ''' Returns True only when every step finishes; each early exit keeps the False set at the
    ''' start. The INSERTs run one after another, so rows already written stay in place when a later
    ''' step fails.
    ''' </summary>
    Private Function mbSaveData(ByVal oClientInfo As ClientInfo, ByVal sXML As String, ByVal sCallerNumber As String, ByRef sMsg As String) As Boolean
        Dim sQuery As String
        Dim sSelect As String = ""
        Dim iHostingID As Integer
        Dim sFirstName As String, sLastName As String, sNewUserName As String, sNewInitials As String
        Dim sInsertFields As String = ""
        iHostingID = 0
        mbSaveData = False
        Try
            Dim oXml As New XmlDocument
            If Not oXml.loadXML(sXML) Then
                sMsg = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Error - Fehler bei der Parameterübergabe ") & sXML
                oClientInfo.LogSysEvent(sMsg)
                Exit Function
            End If

            Dim oUserNode As XmlNode, oUserEditionsNode As XmlNode
            Dim oHostingNode As XmlNode
            ' Only the first match of each path is used. The tsUsers and tsUserEditions records
            ' are required: if either is missing, the member access below throws and the Catch
            ' returns False.
            oUserNode = oXml.documentElement.selectSingleNode("//DlgParams/tsUsers/RECORD")
            oUserEditionsNode = oXml.documentElement.selectSingleNode("//DlgParams/tsUserEditions/RECORD")
            oHostingNode = oXml.documentElement.selectSingleNode("//DlgParams/tdHosting/RECORD")
            '###################
            '    tdHostingUsers
            '###################
            sNewUserName = oUserNode.selectSingleNode("UserName").text
            sFirstName = oUserNode.selectSingleNode("UserName1").text
            sLastName = oUserNode.selectSingleNode("UserName2").text
            ' The checked name and the new initials are written back into the node because the
            ' INSERT is built from oUserNode.xml, not from these variables.
            sNewUserName = msCheckUserID(oClientInfo, sNewUserName)
            oUserNode.selectSingleNode("UserName").text = sNewUserName
            sNewInitials = msCalcInitials(oClientInfo, sFirstName, sLastName)
            oUserNode.selectSingleNode("UserInitials").text = sNewInitials
            If Not Sys.Main.TableDefFunctions.gbBuildInsertExpression(oClientInfo, oUserNode.xml, (oClientInfo.sAppPath + "/ie50/Transfer/UserData/tableUsers.xml"),
                                                                         sInsertFields, sSelect, sMsg, False, -1) Then
                sMsg = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler bei Generierung INSERT:") & sMsg
                oClientInfo.LogSysEvent("TransferUserData:" & sMsg)
                Exit Function
            End If
            ' An empty field list skips the INSERT without counting as a failure.
            If sInsertFields <> "" Then
                sQuery = "INSERT INTO tdHostingUsers(" & sInsertFields & ")VALUES (" & sSelect & ")"
                glDBExecute(oClientInfo, sQuery)
            End If
            ' Both strings are passed ByRef to every build call, so they are cleared before the
            ' next table.
            sInsertFields = ""
            sSelect = ""
            '###################
            '  tdHostingUserEditions
            '###################
            oUserEditionsNode.selectSingleNode("UserInitials").text = sNewInitials
            If Not Sys.Main.TableDefFunctions.gbBuildInsertExpression(oClientInfo, oUserEditionsNode.xml, (oClientInfo.sAppPath + "/ie50/Transfer/UserData/tableUserEditions.xml"),
                                                                      sInsertFields, sSelect, sMsg, False, -1) Then
                sMsg = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler bei Generierung INSERT:") & sMsg
                oClientInfo.LogSysEvent("TransferUserData:" & sMsg)
                Exit Function
            End If
            If sInsertFields <> "" Then
                sQuery = "INSERT INTO tdHostingUserEditions(" & sInsertFields & ")VALUES (" & sSelect & ")"
                glDBExecute(oClientInfo, sQuery, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceGlobal)
            End If
            sInsertFields = ""
            sSelect = ""
            '###################
            '   tdHosting
            '###################
            If Not oHostingNode Is Nothing Then
                If Not Sys.Main.TableDefFunctions.gbBuildInsertExpression(oClientInfo, oHostingNode.xml, (oClientInfo.sAppPath + "/ie50/Transfer/UserData/tableHosting.xml"),
                                                                          sInsertFields, sSelect, sMsg, False, -1) Then
                    sMsg = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler bei Generierung INSERT:") & sMsg
                    oClientInfo.LogSysEvent("TransferUserData:" & sMsg)
                    Exit Function
                End If
                If sInsertFields <> "" Then
                    ' HostingID does not come from the XML: it is fetched here and placed first in
                    ' both the field list and the value list.
                    iHostingID = glGetNextRecordID(oClientInfo, "tdHosting")
                    sQuery = "INSERT INTO tdHosting(HostingID," & sInsertFields & ")VALUES (" & iHostingID & "," & sSelect & ")"
                    glDBExecute(oClientInfo, sQuery)
                End If
            End If
        Catch ex As Exception
            ' sMsg is not set here, so the message OnBefore builds holds no exception detail; that
            ' detail goes only to the log.
            mbSaveData = False
            oClientInfo.LogSysEvent("Fehler bei TransferUserData.mbSaveData: Err:" & ex.Message)
            Exit Function
        End Try
        mbSaveData = True
    End Function

    Private Function msCheckUserID(ByVal oClientInfo As ClientInfo, ByVal sUserID As String) As String
        Dim iNewID As Integer
        msCheckUserID = sUserID
        ' Existence is checked in the global data source, and the recursion stops at the first
        ' free name. Only the last character is looked at, so a taken "meier10" ends in 0 and
        ' becomes "meier11".
        If gbDBExists(oClientInfo, "UserName", "tdHostingUsers", "UserName=" & gsStr2Sql(sUserID), Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceGlobal) Then
            ' The trailing digit is incremented and the new name checked again, so "meier1" taken
            ' gives "meier2", and "meier9" gives "meier10". A taken name that does not end in a
            ' digit gets "1" appended and is checked again.
            If IsNumeric(Right(sUserID, 1)) = True Then
                iNewID = glCInt(Right(sUserID, 1)) + 1
                Dim sNewUserName As String = Left(sUserID, Len(sUserID) - 1) & iNewID.ToString()
                msCheckUserID = msCheckUserID(oClientInfo, sNewUserName)
                Exit Function
            End If
            msCheckUserID = msCheckUserID(oClientInfo, sUserID & "1")
        End If
    End Function


    Private Function msCalcInitials(ByVal oClientInfo As ClientInfo, ByVal sFirstName As String, ByVal sLastName As String) As String
        Dim i As Integer
        Dim iMin As Integer
        Dim iNew As Integer
        Dim rs As Recordset
        Dim sPart1 As String
        Dim sFilter As String
        ' For example "anna" and "berg" give "AB"; an empty name adds no letter.
        sPart1 = UCase(Mid(sFirstName, 1, 1)) & UCase(Mid(sLastName, 1, 1))
        ' The underscore is bracketed so LIKE matches it literally. The three "_" added below each
        ' match one character, so only prefix-plus-three-character initials are read, sorted by
        ' UserInitials.
        sFilter = Replace(sPart1, "_", "[_]")
        rs = grsGetDBRecordset(oClientInfo, "UserInitials", "tdHostingUsers", "UserInitials LIKE " & gsStr2Sql(sFilter & "___"), "", "UserInitials")
        iMin = 0
        ' Takes the number from character 3 on and stops at the first gap after a nonzero start.
        ' AB001, AB002, AB004 leave iMin at 2, giving AB003. The gap test is skipped while iMin is
        ' 0, so a lowest entry of AB002 becomes the start. With no rows, iMin stays 0.
        Do While Not rs.EOF
            iNew = glCInt(Mid(rs.Fields(0).sValue, 3, Len(rs.Fields(0).sValue)))
            If iMin <> 0 And iMin + 1 < iNew Then Exit Do
            iMin = iNew
            rs.MoveNext()
        Loop
        ' With Step -1 the loop runs from 0 down to Len-2. It adds two zeros for a one-digit
        ' number, one for two digits and none for three: iMin 0 gives AB001, and iMin 41 gives
        ' AB042.
        For i = 0 To Len(CStr(iMin + 1)) - 2 Step -1
            sPart1 = sPart1 & "0"
        Next
        msCalcInitials = sPart1 & CStr(iMin + 1)
    End Function

End Class
