' Builds front-end script text from the tsFrontendEvents rows that match a publisher, an event
' name and an event type. Both functions first raise a before or after event under a class name
' made from the publisher. If that raise returns False, they return sRes as it stands. Otherwise
' they read the matching rows in EventIndex order and keep only rows whose partner and module pass
' gbModulePermission. gsFrontendEvent joins the plain ActionCommand texts. gsFrontendEventCb wraps
' each callback command in a JavaScript function and chains them inside a case clause.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports dorrador.Sys.Permissions
Imports dorrador.Sys.Tools

'************************************************************
'* Klasse:          FrontendEvents
'* Beschreibung:    Frontend-Events
'************************************************************
Public Class FrontendEvents

'************************************************************
'* provides a Plugin-Feature for Custom Events
'************************************************************
Public Shared Function gsFrontendEvent(ByVal oClientInfo As ClientInfo, ByVal sEventPublisher As String, ByVal sEventName As String, ByVal lEventType As Integer) As String

    Dim bRaise As Boolean
    Dim rs As Recordset

    Dim sRes As String = ""
    Dim sEventClass As String = ""

    ' The publisher "Order", for example, becomes the event class "ASP_Order".
    sEventClass = "ASP_" & sEventPublisher
    ' Only type 1 raises the before-event; every other value raises the after-event.
    If (lEventType = 1) Then
        bRaise = gbRaiseBeforeEvent(oClientInfo, sEventClass, sEventName, "", sRes)
    Else
        bRaise = gbRaiseAfterEvent(oClientInfo, sEventClass, sEventName, "", sRes)
    End If

    ' A False raise skips the table lookup, so no configured commands are added.
    If Not bRaise Then Return sRes

    '---EventListener-Class Interfaces auslesen
    rs = grsGetDBRecordset(oClientInfo, "*", "tsFrontendEvents", "EventPublisher=" & gsStr2Sql(sEventPublisher) & " AND EventName=" & gsStr2Sql(sEventName) & " AND EventType=" & lEventType & " AND ISNULL(CallbackEvent,0)=0 ", , "EventIndex")

    Do While Not rs.EOF
        If gbModulePermission(oClientInfo, rs.Item("PartnerID").sValue, rs.Item("ModuleID").sValue, "") Then
            ' Each permitted command is appended after any text the raise left in sRes and is
            ' followed by a blank line.
            sRes = sRes & rs.Item("ActionCommand").sValue & vbCrLf & vbCrLf
        End If
        rs.MoveNext()
    Loop
    rs.Close()

    Return sRes

End Function

'************************************************************
'* provides a Plugin-Feature for Custom Events (Callback-Events)
'************************************************************
Public Shared Function gsFrontendEventCb(ByVal oClientInfo As ClientInfo, ByVal sEventPublisher As String, ByVal sEventName As String, ByVal lEventType As Integer) As String

    Dim bRaise As Boolean
    Dim rs As Recordset
    Dim rs1 As Recordset

    Dim lItem As Integer = 0

    Dim sRes As String = ""
    Dim sCode As String = ""
    Dim sCallback As String = ""
    Dim sEventClass As String = ""

    sEventClass = "ASP_" & sEventPublisher
    ' Callback events use a separate class, e.g. "ASP_Order_CB".
    sEventClass = sEventClass & "_CB"

    If (lEventType = 1) Then
        bRaise = gbRaiseBeforeEvent(oClientInfo, sEventClass, sEventName, "", sRes)
    Else
        bRaise = gbRaiseAfterEvent(oClientInfo, sEventClass, sEventName, "", sRes)
    End If

    If Not bRaise Then Return sRes

    '---EventListener-Class Interfaces auslesen

    rs = grsGetDBRecordset(oClientInfo, "*", "tsFrontendEvents", "EventPublisher=" & gsStr2Sql(sEventPublisher) & " AND EventName=" & gsStr2Sql(sEventName) & " AND EventType=" & lEventType & " AND ISNULL(CallbackEvent,0)=-1 ", , "EventIndex")

    lItem = 0
    sCallback = ""
    sCallback = sCallback & "            case """ & sEventName & """: " & vbCrLf
    sCallback = sCallback & " " & vbCrLf

    ' Rows with an empty command or without permission are skipped before lItem grows, so the
    ' generated names fe1..feN stay contiguous.
    Do While Not rs.EOF

        sCode = rs.Item("ActionCommand").sValue

        If sCode = "" Then

            rs.MoveNext()

        Else

            If Not gbModulePermission(oClientInfo, rs.Item("PartnerID").sValue, rs.Item("ModuleID").sValue, "") Then
                rs.MoveNext()
            Else

                lItem = lItem + 1

                ' Each feN takes the shared oParams and oRes plus the next step fnNext and returns
                ' a closure. The closure does nothing once oRes.bBreak is set and swallows any
                ' exception thrown by the command.
                sCallback = sCallback & "                var fe" & CStr(lItem) & " = function (oParams, oRes, fnNext) { " & vbCrLf

                sCallback = sCallback & "                    return function () { " & vbCrLf
                sCallback = sCallback & "                        if (oRes.bBreak) return; " & vbCrLf

                sCallback = sCallback & "                        try { " & vbCrLf
                sCallback = sCallback & "                            " & sCode & "; " & vbCrLf
                sCallback = sCallback & "                        } catch (e) { } " & vbCrLf

                sCallback = sCallback & "                    } " & vbCrLf

                sCallback = sCallback & "                } " & vbCrLf
                sCallback = sCallback & " " & vbCrLf

                rs.MoveNext()

            End If

        End If

    Loop
    rs.Close()

    If lItem > 0 Then
        For I As Integer = 1 To lItem
            ' The calls are nested so that each closure becomes the fnNext of the one before it.
            ' For two items this emits fe1(oParams, oRes, fe2(oParams, oRes, fnRes))(), so fnRes
            ' is the last step and the outermost closure runs at once.
            sCallback = sCallback & "                fe" & CStr(I) & "(oParams, oRes, " & vbCrLf
        Next I
        sCallback = sCallback & "                        fnRes " & vbCrLf
        For I As Integer = 1 To lItem
            sCallback = sCallback & "                ) " & vbCrLf
        Next I
        sCallback = sCallback & "                (); " & vbCrLf
    End If

    sCallback = sCallback & " " & vbCrLf
    sCallback = sCallback & "                break; " & vbCrLf

    ' When no row qualifies, the whole case clause is dropped and only sRes is returned.
    If lItem > 0 Then
        sRes = sRes & sCallback
    End If

    Return sRes

End Function


End Class
