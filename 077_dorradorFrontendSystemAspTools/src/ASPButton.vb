' Builds the HTML markup for a clickable button as a single string for a page to write out. The
' public entry point fixes the style variant to "Normal" and hands off to a private builder. The
' builder wraps the caller's label in four nested one-cell tables and a focusable DIV. That DIV
' routes click, focus and blur events to client-side script functions, passing the control name to
' each.
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Data
Imports dorrador.Sys.Web.Controls
Imports dorrador.Sys.Web.Tools
Imports dorrador.Sys.Web.Data
Imports dorrador.Sys.Web.PageMode


Public Class ASPButton

    ''' <summary>
    ''' Every CSS class therefore ends in "Normal", so the outermost cell gets class
    ''' "clsButtonMainNormal".
    ''' </summary>
    Public Shared Function gsWriteButton(ByVal oClientInfo As ClientInfo, ByVal sHTMLValue As String, ByVal sControlName As String) As String

        Dim sHTML As String

        sHTML = msGetControl(sHTMLValue, sControlName, "Normal")

        Return sHTML

    End Function

    ''' <summary>
    ''' Every id and name comes from sControlName plus a fixed suffix; for "btnOk" they are
    ''' btnOkMain, btnOkMargin1, btnOkMargin2, btnOkMargin3 and btnOkSpan.
    ''' </summary>
    Private Shared Function msGetControl(ByVal sHTMLValue As String, ByVal sControlName As String, ByVal sClassExtension As String) As String

        Dim sHTML As String

        sHTML = "<TABLE height=""17px"" width=""30px""  border=""0"" CELLSPACING=""0"" CELLPADDING=""0"">" & vbCrLf
        sHTML = sHTML & "<TR>" & vbCrLf
        sHTML = sHTML & "<TD width=""100%"" id=""" & sControlName & "Main"" name=""" & sControlName & "Main"" class=""clsButtonMain" & sClassExtension & """>" & vbCrLf
        sHTML = sHTML & "<TABLE  width=""100%"" border=""0"" CELLSPACING=""0"" CELLPADDING=""0"">" & vbCrLf
        sHTML = sHTML & "<TR>" & vbCrLf
        sHTML = sHTML & "<TD width=""100%"" id=""" & sControlName & "Margin1"" name=""" & sControlName & "Margin1"" class=""clsButtonMargin1" & sClassExtension & """>" & vbCrLf
        sHTML = sHTML & "<TABLE width=""100%"" border=""0"" CELLSPACING=""0"" CELLPADDING=""0"">" & vbCrLf
        sHTML = sHTML & "<TR>" & vbCrLf
        sHTML = sHTML & "<TD width=""100%"" id=""" & sControlName & "Margin2"" name=""" & sControlName & "Margin2"" class=""clsButtonMargin2" & sClassExtension & """>" & vbCrLf
        sHTML = sHTML & "<TABLE width=""100%"" border=""0"" CELLSPACING=""0"" CELLPADDING=""0"">" & vbCrLf
        sHTML = sHTML & "<TR>" & vbCrLf
        sHTML = sHTML & "<TD width=""100%"" id=""" & sControlName & "Margin3"" name=""" & sControlName & "Margin3""  " & _
                                            "class=""clsButtonMargin3" & sClassExtension & """ >" & vbCrLf
        ' tabindex makes the DIV focusable so onfocus and onblur fire. A click runs gButtonClick
        ' and then mButtonClick, both with the control name.
        sHTML = sHTML & "<DIV align=""CENTER"" " & vbCrLf
        sHTML = sHTML & " onclick = ""gButtonClick('" & sControlName & "');mButtonClick('" & sControlName & "');""" & vbCrLf
        sHTML = sHTML & " onfocus = ""gButtonSetFocus('" & sControlName & "');""" & vbCrLf
        sHTML = sHTML & " onblur = ""gButtonLostFocus('" & sControlName & "');""" & vbCrLf
        sHTML = sHTML & " tabindex=""1"" >" & vbCrLf
        ' Unlike the cells, the span's class is the bare extension, such as "Normal".
        sHTML = sHTML & "<SPAN align=""CENTER"" id=""" & sControlName & "Span"" name=""" & sControlName & "Span""" & " class=""" & sClassExtension & """>" & vbCrLf
        ' The label markup is inserted as given, with no encoding.
        sHTML = sHTML & sHTMLValue & vbCrLf
        sHTML = sHTML & "</SPAN>" & vbCrLf
        sHTML = sHTML & "</DIV>" & vbCrLf
        ' These closing tags unwind the four tables innermost first, so each TD, TR and TABLE must
        ' stay paired with its opener above.
        sHTML = sHTML & "</TD>" & vbCrLf
        sHTML = sHTML & "</TR>" & vbCrLf
        sHTML = sHTML & "</TABLE>" & vbCrLf
        sHTML = sHTML & "</TD>" & vbCrLf
        sHTML = sHTML & "</TR>" & vbCrLf
        sHTML = sHTML & "</TABLE>" & vbCrLf
        sHTML = sHTML & "</TD>" & vbCrLf
        sHTML = sHTML & "</TR>" & vbCrLf
        sHTML = sHTML & "</TABLE>" & vbCrLf
        sHTML = sHTML & "</TD>" & vbCrLf
        sHTML = sHTML & "</TR>" & vbCrLf
        sHTML = sHTML & "</TABLE>" & vbCrLf

        Return sHTML

    End Function

End Class
