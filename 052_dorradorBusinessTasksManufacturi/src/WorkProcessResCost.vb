' Holds one cost entry of a work-process resource in a dynamic property bag, which is read from
' XML or a recordset, written as XML by sXml and stored in tdWorkProcessResourceCosts by gbSave. A
' WorkProcessResourceCostID of 0 marks a new entry, which gbSave inserts under a freshly fetched
' ID. Any other ID leads to an update that writes only the fields differing from msXMLLoadValues.
' That snapshot is set by gbNew and refreshed at the end of gbSave, so it is the baseline for the
' next update.
Option Strict On
Option Explicit On

Public Class WorkProcessResCost

    Private moDynamic As Sys.Tools.DynamicObject

    ''' <summary>
    ''' Baseline XML for change detection on update. gbInitFromXML leaves it unchanged, so fields
    ''' loaded from XML are compared against the earlier snapshot.
    ''' </summary>
    Public msXMLLoadValues As String

    Public ReadOnly Property oMember() As Sys.Tools.DynamicObject
        Get
            If moDynamic Is Nothing Then
                moDynamic = New Sys.Tools.DynamicObject()
            End If
            oMember = moDynamic
        End Get
    End Property

    Public Function gbNew(ByVal oClientInfo As Sys.Data.ClientInfo) As Boolean
        Call mbClear()
        gbNew = True
        msXMLLoadValues = "<tdWorkProcessResourceCosts></tdWorkProcessResourceCosts>"
    End Function


    ''' <summary>
    ''' Clears the bag, then copies each direct child element of the root into a property of the
    ''' same name. A parse failure logs the reason and returns False.
    ''' </summary>
    Public Function gbInitFromXML(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sXmlWorkProcessResCost As String) As Boolean

        Dim oField As Sys.Xml.XmlNode
        Dim oXMLRoot As Sys.Xml.XmlNode
        Dim oXMLDoc As Sys.Xml.XmlDocument
        Dim sFieldName As String

        mbClear()
        oXMLDoc = New Sys.Xml.XmlDocument

        If oXMLDoc.loadXML(sXmlWorkProcessResCost) = False Then
            oClientInfo.LogSysEvent(Sys.Tools.StringFunctions.vbCrLf() & _
                "WorkprocessResCost:gbInitFromXml " & oXMLDoc.parseError.reason & Sys.Tools.StringFunctions.vbCrLf)
            Exit Function
        Else
            oXMLRoot = oXMLDoc.documentElement
            For Each oField In oXMLRoot.childNodes()
                sFieldName = oField.nodeName
                oMember.Prop(sFieldName) = oField.text
            Next
        End If

        gbInitFromXML = True

    End Function


    ''' <summary>
    ''' Uses one element per property under a tdWorkProcessResourceCosts root, so the result can be
    ''' embedded in the parent's XML and fed to the expression builders.
    ''' </summary>
    Public Function sXml() As String
        Dim oField As Sys.Tools.DynamicObjectProperty
        Dim oXml As New Sys.Tools.FastString

        oXml.bAppend("<tdWorkProcessResourceCosts>" & Sys.Tools.StringFunctions.vbCrLf())

        For Each oField In oMember

            oXml.bAppend("<" & oField.sName & ">" & Sys.Xml.XmlFunctions.gsXMLEncode(CType(oField.vntValue, String)) & "</" & oField.sName & ">" & Sys.Tools.StringFunctions.vbCrLf())

        Next

        oXml.bAppend("</tdWorkProcessResourceCosts>" & Sys.Tools.StringFunctions.vbCrLf())

        sXml = oXml.sString

    End Function


    Public ReadOnly Property lWorkProcessID() As Integer
        Get
            lWorkProcessID = oMember.lProp("WorkProcessID", 0)
        End Get
    End Property

    Public ReadOnly Property lResourceID() As Integer
        Get
            lResourceID = oMember.lProp("ResourceID", 0)
        End Get
    End Property

    Public ReadOnly Property lResourceGroupID() As Integer
        Get
            lResourceGroupID = oMember.lProp("ResourceGroupID", 0)
        End Get
    End Property

    ''' <summary>
    ''' Reads 0 when the property is absent, which gbSave treats as a new entry.
    ''' </summary>
    Public ReadOnly Property lWorkProcessResourceCostID() As Integer
        Get
            lWorkProcessResourceCostID = oMember.lProp("WorkProcessResourceCostID", 0)
        End Get
    End Property

    Public Function gbSave(ByVal oClientInfo As Sys.Data.ClientInfo) As Boolean

        Dim lID As Integer
        Dim sSql As String
        Dim sUpdate As String = ""
        Dim sFields As String = ""
        Dim sErrors As String = ""
        Dim sValues As String = ""
        Dim sTempFile As String

        ' bNew records the state on entry, because the insert branch overwrites the ID before it
        ' knows whether the insert succeeds.
        lID = oMember.lProp("WorkProcessResourceCostID", 0)
        Dim bNew As Boolean = (lID = 0)

        Try

            ' Path under the application folder that is passed to both expression builders along
            ' with the XML.
            sTempFile = oClientInfo.sAppPath & "\ie50\manufacturing\basedata\workprocesses\tableworkprocessrescost.xml"

            If lID = 0 Then
                ' The new ID is stored before the insert expression is built, so it becomes one of
                ' the inserted fields. It is reset to 0 if the insert fails, so a later call inserts
                ' again.
                lID = Sys.Data.RecordID.glGetNextRecordID(oClientInfo, "tdWorkProcessResourceCosts")
                oMember.Prop("WorkProcessResourceCostID") = lID
                ' The builder turns the bag's XML into matching column and value lists for the
                ' insert.
                If Sys.Main.TableDefFunctions.gbBuildInsertExpression(oClientInfo, Me.sXml, sTempFile, sFields, sValues, sErrors, False, -1) = True Then
                    sSql = "INSERT INTO tdWorkProcessResourceCosts(" & sFields & ") VALUES(" & sValues & ")"
                    If Sys.Data.DataMethods2.glDBExecute(oClientInfo, sSql) > 0 Then
                        gbSave = True
                    Else
                        oClientInfo.LogSysEvent("Error saving WorkProcessResCost:Fields(" & sFields & "):Values(" & sValues & "):Errors(" & sErrors & ")")
                        oClientInfo.oErrors.bAdd(0, "Error saving WorkProcessResCost:Fields(" & sFields & "):Values(" & sValues & "):Errors(" & sErrors & ")", "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0)
                    End If
                Else
                    ' A failed build is turned into a table-specific message and recorded; the
                    ' early exit skips the snapshot refresh.
                    sErrors = Base.Updates.wfIBaseUpdate.BaseUpdateData.gsGetUpdateErrorMessage(oClientInfo, _
                         "tdWorkProcessResourceCosts", sErrors)
                    oClientInfo.oErrors.bAdd(sErrors)
                    oMember.Prop("WorkProcessResourceCostID") = 0
                    Exit Function
                End If
            Else

                ' Compares the snapshot with the current XML. When nothing changed, sUpdate stays
                ' empty, and that counts as success without touching the database.
                If Sys.Main.TableDefFunctions.gbBuildUpdateExpression(oClientInfo, msXMLLoadValues, Me.sXml, sTempFile, sUpdate, sErrors, False, -1) = True Then
                    If sUpdate <> "" Then
                        ' Only the row with this entry's ID is updated, and a result of 0 rows
                        ' counts as failure.
                        If Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tdWorkProcessResourceCosts", sUpdate, "WorkProcessResourceCostID=" & lID) > 0 Then
                            gbSave = True
                        Else
                            oClientInfo.LogSysEvent("Error saving WorkProcessResCost:Update(" & sUpdate & "):Errors(" & sErrors & ")")
                            oClientInfo.oErrors.bAdd(0, "Error saving WorkProcessResCost:Update(" & sUpdate & "):Errors(" & sErrors & ")", "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0)
                        End If
                    Else
                        gbSave = True
                    End If
                Else
                    sErrors = Base.Updates.wfIBaseUpdate.BaseUpdateData.gsGetUpdateErrorMessage(oClientInfo, _
                              "tdWorkProcessResourceCosts", sErrors)
                    oClientInfo.oErrors.bAdd(sErrors)
                    ' Returns False and keeps the old snapshot, so a later call compares against
                    ' the same baseline.
                    Exit Function
                End If
            End If

        Catch ex As Exception
            ' Exceptions are logged and recorded, and the result stays False.
            oClientInfo.LogSysEvent("Error saving WorkProcessResCost:" & ex.Message)
            oClientInfo.oErrors.bAdd(0, "Error saving WorkProcessResCost:" & ex.Message, "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0)
        End Try

        ' Covers a failed insert statement and any exception after the ID was assigned, so a new
        ' entry does not keep an ID that was not stored.
        If bNew AndAlso Not gbSave Then oMember.Prop("WorkProcessResourceCostID") = 0
        ' Refreshed on every path that reaches here, whether it succeeded or failed, so the next
        ' update compares against the bag as it is now.
        msXMLLoadValues = Me.sXml

    End Function


    ''' <summary>
    ''' Empties the bag only if it was created; this class has no child lists.
    ''' </summary>
    Private Function mbClear() As Boolean
        If moDynamic IsNot Nothing Then
            moDynamic.gbClear()
        End If
        Return True
    End Function

End Class
