' Holds one print-state record of a production order position as a name/value bag, and moves it
' between XML text, the tdProductionOrderPrintStates table and a simple list. A record is filled
' by gbNew (empty), gbInitFromXML or gbLoad. sXml turns the bag back into XML, which gbSave hands
' to the table-definition helpers. gbSave inserts when ProductionOrderPrintStateID is 0 and
' otherwise updates, building the update from msXMLLoadValues as old values and the current XML as
' new values. ProductionOrderPrintStates keeps such records in a 1-based Collection created on
' first use.
Option Strict Off
Option Explicit On
Imports dorrador.Sys.Main
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DynamicObjectTools
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Permissions
Imports dorrador.Sys.Data.DataMethods
Public Class ProductionOrderPrintState

    ''' <summary>
    ''' Backing store for oMember, created lazily, so mbClear skips clearing when nothing was ever
    ''' stored.
    ''' </summary>
    Private moDynamic As DynamicObject
    ''' <summary>
    ''' Baseline XML that gbSave passes as the old values to gbBuildUpdateExpression; every reset in
    ''' this class sets it to an empty root element.
    ''' </summary>
    Public msXMLLoadValues As String


    Public ReadOnly Property oMember() As DynamicObject
        Get
            If moDynamic Is Nothing Then
                moDynamic = New DynamicObject
            End If
            oMember = moDynamic
        End Get
    End Property

    Public Function gbNew(ByVal oClientInfo As ClientInfo) As Boolean
        ' Clearing first keeps properties from an earlier load or init out of the new record.
        Call mbClear()

        gbNew = True
        msXMLLoadValues = "<tdProductionOrderPrintState></tdProductionOrderPrintState>"
    End Function

    Public Function gbInitFromXML(ByVal oClientInfo As ClientInfo, ByVal sXmlProductionOrderPrintStates As String) As Boolean
        Dim oFld As XmlNode
        Dim oDoc As XmlDocument
        Dim oParent As XmlNode
        Dim sName As String

        Call mbClear()

        oDoc = New XmlDocument
        ' On a parse failure the reason is logged and the function returns False, with the bag
        ' already cleared.
        If oDoc.loadXML(sXmlProductionOrderPrintStates) = False Then
            Call oClientInfo.LogSysEvent(vbCrLf & "ProductionOrderPrintStates:gbInitFromXml " & oDoc.parseError.reason & vbCrLf)
            Exit Function
        End If

        oParent = oDoc.documentElement
        ' Each direct child element becomes one property named after the element and holding its
        ' text; attributes and the root element's name are not read.
        For Each oFld In oParent.childNodes()
            sName = oFld.nodeName
            oMember.Prop(sName) = oFld.text
        Next

        gbInitFromXML = True

    End Function

    Public Function sXml() As String
        Dim oFld As DynamicObjectProperty
        Dim oFastString As New FastString

        oFastString.bAppend("<tdProductionOrderPrintState>" & vbCrLf)
        ' Values are converted with CStr and XML-encoded so gbInitFromXML can read the text back,
        ' while property names are written unencoded as element names.
        For Each oFld In oMember
            oFastString.bAppend("<" & oFld.sName & ">" & XmlFunctions.gsXMLEncode(CStr(oFld.vntValue)) & "</" & oFld.sName & ">" & vbCrLf)
        Next
        oFastString.bAppend("</tdProductionOrderPrintState>" & vbCrLf)

        sXml = oFastString.sString

    End Function

    Public ReadOnly Property lProductionOrderPosID As Integer
        Get
            lProductionOrderPosID = oMember.lProp("ProductionOrderPosID")
        End Get
    End Property
    Public ReadOnly Property lProductionOrderPrintStateID As Integer
        Get
            lProductionOrderPrintStateID = oMember.lProp("ProductionOrderPrintStateID")
        End Get
    End Property


    Public Function gbLoad(ByVal oClientInfo As ClientInfo, ByVal lProductionOrderPrintStateID As Integer) As Boolean
        Dim rs As Recordset

        ' The numeric ID is concatenated into the filter; an empty result leaves gbLoad False
        ' without touching the bag.
        rs = grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderPrintStates", "ProductionOrderPrintStateID=" & lProductionOrderPrintStateID, "", "")
        If rs.EOF = False Then
            If gbInit(oMember, rs) = False Then
                ' The recordset is closed on this early exit as well as at the end, so both paths
                ' release it.
                rs.Close()
                Exit Function
            End If
            gbLoad = True
        Else
            'Nicht gefunden...
        End If
        rs.Close()

        ' Reached on every path except the gbInit failure, so a successful load leaves the
        ' baseline as an empty root.
        msXMLLoadValues = "<tdProductionOrderPrintState></tdProductionOrderPrintState>"

    End Function

    Public Function gbSave(ByVal oClientInfo As ClientInfo, ByVal lProductionOrderID As Integer, ByVal lProductionOrderPosID As Integer) As Boolean
        Dim lID As Integer
        Dim sSQL As String
        Dim sSetSQL As String
        Dim sInsertFields As String
        Dim sInsertValues As String
        Dim sTableName As String
        Dim sError As String

        sSQL = ""
        sError = ""
        sTableName = ""
        sInsertFields = ""
        sInsertValues = ""
        sSetSQL = ""

        ' The parent keys are stamped into the bag before sXml is built, so both the insert and
        ' the update carry the IDs passed in.
        oMember.Prop("ProductionOrderPosID") = lProductionOrderPosID
        oMember.Prop("ProductionOrderID") = lProductionOrderID

        Try
            ' Table definition file under the application path, handed to both expression
            ' builders.
            sTableName = oClientInfo.sAppPath & "\ie50\manufacturing\basedata\ProductionOrders\tableProductionOrderPrintStates.xml"


            ' A zero ID means the record has no row yet and is inserted; any other value updates
            ' the row with that ID.
            If lProductionOrderPrintStateID = 0 Then
                'insert
                If TableDefFunctions.gbBuildInsertExpression(oClientInfo, sXml(), sTableName, sInsertFields, sInsertValues, sError) Then
                    ' The new key comes from RecordID, not from the database, and is written back
                    ' to the bag only after the INSERT reports affected rows.
                    lID = RecordID.glGetNextRecordID(oClientInfo, "tdProductionOrderPrintStates")
                    sSQL = "INSERT INTO tdProductionOrderPrintStates(ProductionOrderPrintStateID," & sInsertFields & ") VALUES(" & lID & "," & sInsertValues & ")"

                    If glDBExecute(oClientInfo, sSQL) > 0 Then
                        oMember.Prop("ProductionOrderPrintStateID") = lID
                        gbSave = True
                    Else
                        oClientInfo.LogSysEvent("Fehler beim Speichern der Produktionsauftragsdruckstatus:" & sSQL)
                        oClientInfo.oErrors.bAdd(0, "Fehler beim Speichern der Produktionsauftragsdruckstatus:" & sSQL, "", wfEnumErrorTypes.wfErrorTypeError)
                    End If
                Else
                    Call oClientInfo.LogSysEvent("Fehler beim Speichern der Produktionsauftragsdruckstatus:Fields(" & sInsertFields & "):Values(" & sInsertValues & "):Errors(" & sError & ")")
                    Call oClientInfo.oErrors.bAdd(0, "Fehler beim Speichern der Produktionsauftragsdruckstatus:" & sError, "", wfEnumErrorTypes.wfErrorTypeError)
                End If
            Else
                'Update
                If TableDefFunctions.gbBuildUpdateExpression(oClientInfo, msXMLLoadValues, sXml(), sTableName, sSetSQL, sError) Then
                    If sSetSQL <> "" Then sSetSQL = sSetSQL & ","
                    ' Success requires at least one affected row; otherwise the SET clause and
                    ' builder errors are logged and added to oErrors.
                    If glDBUpdate(oClientInfo, "tdProductionOrderPrintStates", sSetSQL, "ProductionOrderPrintStateID=" & lProductionOrderPrintStateID) > 0 Then
                        gbSave = True
                    Else
                        Call oClientInfo.LogSysEvent("Fehler beim Speichern der Produktionsauftragsdruckstatus:Update(" & sSetSQL & "):Errors(" & sError & ")")
                        Call oClientInfo.oErrors.bAdd(0, "Fehler beim Speichern der Produktionsauftragsdruckstatus:" & sError, "", wfEnumErrorTypes.wfErrorTypeError)
                    End If
                End If
            End If


        Catch ex As Exception
            ' Any exception from the builders or database calls is logged and queued in oErrors,
            ' leaving gbSave False.
            Call oClientInfo.LogSysEvent("Fehler beim Speichern der Produktionsauftragsdruckstatus:" & ex.Message)
            Call oClientInfo.oErrors.bAdd(0, "Fehler beim Speichern der Produktionsauftragsdruckstatus:" & ex.Message, "", wfEnumErrorTypes.wfErrorTypeError)
        End Try
    End Function

    Private Function mbClear() As Boolean

        ' Only an existing bag is cleared, because going through oMember would create one
        ' needlessly.
        If Not moDynamic Is Nothing Then
            Call moDynamic.gbClear()
        End If

        mbClear = True
        msXMLLoadValues = "<tdProductionOrderPrintState></tdProductionOrderPrintState>"

    End Function

End Class

''' <summary>
''' Ordered list of print states backed by a 1-based Collection that stays Nothing until the first
''' add or enumeration.
''' </summary>
Public Class ProductionOrderPrintStates
    Implements System.Collections.IEnumerable

    Private mcolPositions As Collection

    Default Public ReadOnly Property oItem(ByVal lIndex As Integer) As ProductionOrderPositionTime
        Get
            oItem = mcolPositions(lIndex)
        End Get
    End Property

    Public Function lCount() As Integer
        ' Returns 0 while the collection has not been created or after bClear.
        If mcolPositions Is Nothing Then Exit Function
        lCount = mcolPositions.Count
    End Function

    Public Function bAdd(ByVal oProductionOrderPrintState As ProductionOrderPrintState, Optional ByVal lPos As Integer = -1) As Boolean
        ' Funktion fügt eine neue Position hinzu.
        If mcolPositions Is Nothing Then mcolPositions = New Collection

        ' An lPos below 1 or one beyond Count appends at the end. Otherwise the entry is
        ' inserted before the 1-based position lPos.
        If lPos < 1 Or lPos > mcolPositions.Count Then
            mcolPositions.Add((oProductionOrderPrintState))
        Else
            ' With three entries, lPos 3 inserts before the current third entry, which moves to
            ' fourth, while lPos 4 takes the append branch above.
            mcolPositions.Add((oProductionOrderPrintState), , lPos)
        End If

        Return True
    End Function
    Public Function bRemove(ByVal lIndex As Integer) As Boolean
        ' Funktion Löscht die angegebene Position.

        If mcolPositions Is Nothing Then Exit Function
        ' Only the upper bound is checked here; an index of 0 or below reaches Collection.Remove
        ' unchanged.
        If lIndex > mcolPositions.Count Then Exit Function
        mcolPositions.Remove(lIndex)

        Return True
    End Function

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        ' Creating an empty collection here lets For Each run over a list that has had nothing
        ' added.
        If mcolPositions Is Nothing Then mcolPositions = New Collection
        Return mcolPositions.GetEnumerator()
    End Function

    Public Function bClear() As Boolean

        ' The collection is dropped rather than emptied, so lCount then reports 0 and the next
        ' bAdd or enumeration creates a fresh one.
        mcolPositions = Nothing

        Return True
    End Function

End Class
