' Builds an HTML block for showing a message in the shop. The block is an outer table with a
' centred title row, then a nested table that holds a header row and a detail row. The public
' gsGetMessage hands off to msGetMessageInfo. That method opens the tables, then calls
' msGetMessageHeader and msGetMessageDetail in that order, and closes the tables again. Every cell
' takes its CSS class from a style property of the passed ASPWebShopItem, and every tag ends with
' a CRLF.
Option Strict Off
Option Explicit On 

Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.WebTools

Public Class ASPWebShopMessage

    ''' <summary>
    ''' Returns the full message markup from msGetMessageInfo with one more CRLF added at the end.
    ''' </summary>
    Public Shared Function gsGetMessage(ByVal oItem As ASPWebShopItem, _
                                        ByVal sTitel As String, _
                                        ByVal sHeader As String, _
                                        ByVal asMessages() As String) As String

        'Tables fur die definierte Warenkorb-Anordnung
        Dim sTemp As dorrador.Sys.Tools.FastString = New dorrador.Sys.Tools.FastString()

        'Text
        sTemp.bAppend(msGetMessageInfo(oItem, sTitel, sHeader, asMessages) & StringFunctions.vbCrLf)
        gsGetMessage = sTemp.sString
    End Function
    'Bekommt die Dienstinforamtionen
    Private Shared Function msGetMessageInfo(ByVal oItem As ASPWebShopItem, _
                                      ByVal sTitel As String, _
                                      ByVal sHeader As String, _
                                      ByVal asMessages() As String) As String
        Dim sTemp As dorrador.Sys.Tools.FastString = New dorrador.Sys.Tools.FastString()
        'Haupttabelle Anfange
        sTemp.bAppend("<TABLE height=""100%"" width=""100%"">" & StringFunctions.vbCrLf)

        'Formalismus
        sTemp.bAppend("<!-- BEGIN Überschrift -->" & StringFunctions.vbCrLf)
        sTemp.bAppend("<TR>" & StringFunctions.vbCrLf)
        ' The title cell spans the full width and is centred, using the shopping cart title style
        ' of oItem.
        sTemp.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartTitel & """ align=""CENTER"" width=""100%"">" & StringFunctions.vbCrLf)
        sTemp.bAppend(sTitel & StringFunctions.vbCrLf)
        sTemp.bAppend("</TD>" & StringFunctions.vbCrLf)
        sTemp.bAppend("</TR>" & StringFunctions.vbCrLf)
        sTemp.bAppend("<!-- END Überschrift -->" & StringFunctions.vbCrLf)


        'Haupttabelle Reihe einfügen
        sTemp.bAppend("<TR >" & StringFunctions.vbCrLf)
        'Haupttabelle Zelle einfügen
        sTemp.bAppend("<TD width=""100%"">" & StringFunctions.vbCrLf)

        'Detailtabelle anfangen
        sTemp.bAppend("<TABLE " & ASPWebShopLink.gsGetTableStyle(oItem, "Main") & " CELLSPACING=""1"" CELLPADDING=""1"" WIDTH=""100%"">" & StringFunctions.vbCrLf)

        'Kopfzeile einfügen
        sTemp.bAppend("<!-- BEGIN Kopfzeile -->" & StringFunctions.vbCrLf)
        ' The header row must be added before the detail row so it shows above the messages. Both
        ' helpers return complete TR rows, which keeps the nested table well formed.
        sTemp.bAppend(msGetMessageHeader(oItem, sHeader))
        sTemp.bAppend("<!-- END Kopfzeile -->" & StringFunctions.vbCrLf)

        'ProduktTitel
        sTemp.bAppend("<!-- BEGIN Thanks -->" & StringFunctions.vbCrLf)
        sTemp.bAppend(msGetMessageDetail(oItem, asMessages))
        sTemp.bAppend("<!-- END Thanks -->" & StringFunctions.vbCrLf)

        'Detailtabelle abschließen
        sTemp.bAppend("</TABLE>" & StringFunctions.vbCrLf)

        'Haupttabelle Zelle abschließen
        sTemp.bAppend("</TD>" & StringFunctions.vbCrLf)
        'Haupttabelle Reihe abschließen
        sTemp.bAppend("</TR>" & StringFunctions.vbCrLf)

        ' Closes the outer table. Elements are closed in the reverse order of their opening, inner
        ' table first, then cell, row and outer table.
        sTemp.bAppend("</TABLE>" & StringFunctions.vbCrLf)

        msGetMessageInfo = sTemp.sString
    End Function

    ''' <summary>
    ''' Gibt die Kopfzeile der Artikeldeteilierung zurück
    ''' </summary>
    ''' <param name="oItem"></param>
    ''' <returns></returns>
    Private Shared Function msGetMessageHeader(ByVal oItem As ASPWebShopItem, ByVal sHeader As String) As String
        Dim sTemp As dorrador.Sys.Tools.FastString = New dorrador.Sys.Tools.FastString()

        'Reihe anfangen und Zelle mit Angabe der Spalten einfügen 
        'Zwischen Berechnung und Vater wird keine Zelle eingefügt
        sTemp.bAppend("<TR>" & StringFunctions.vbCrLf)
        ' The single header cell uses the shopping cart header style and holds sHeader as given.
        sTemp.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartHeader & """ width=""5%"">" & StringFunctions.vbCrLf)
        sTemp.bAppend(sHeader & StringFunctions.vbCrLf)
        sTemp.bAppend("</TD>" & StringFunctions.vbCrLf)

        'Reihe schließen
        sTemp.bAppend("</TR>" & StringFunctions.vbCrLf)

        msGetMessageHeader = sTemp.sString
    End Function


    ''' <summary>
    ''' Gibt festen text aus dem IWebshopMessage.asp aus
    ''' </summary>
    ''' <param name="oItem"></param>
    ''' <param name="asMessages"></param>
    ''' <returns></returns>
    Private Shared Function msGetMessageDetail(ByVal oItem As ASPWebShopItem, ByVal asMessages() As String) As String
        Dim sTemp As dorrador.Sys.Tools.FastString = New dorrador.Sys.Tools.FastString()
        Dim lIndex As Integer

        'Nachricht
        sTemp.bAppend("<TR>" & StringFunctions.vbCrLf)
        ' All messages are placed in one outer detail cell that holds its own borderless table,
        ' one row per message.
        sTemp.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""5%"">" & StringFunctions.vbCrLf)
        sTemp.bAppend("<TABLE BORDER=""0"" CELLSPACING=""1"" CELLPADDING=""0"" WIDTH=""100%"">" & StringFunctions.vbCrLf)
        ' The loop runs from index 0 up to the upper bound of asMessages, so a two-element array
        ' gives rows for indices 0 and 1.
        For lIndex = 0 To BasicFunctions.UBound(asMessages)
            sTemp.bAppend("<TR>" & StringFunctions.vbCrLf)
            sTemp.bAppend("<TD colspan=""2"" Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""5%"">" & StringFunctions.vbCrLf)
            ' Each message is appended as given, with no CRLF and no escaping, so any markup in it
            ' is rendered as HTML.
            sTemp.bAppend(asMessages(lIndex))
            sTemp.bAppend("</TD>" & StringFunctions.vbCrLf)
            sTemp.bAppend("</TR>" & StringFunctions.vbCrLf)
        Next
        ' Closes the inner table, then the detail cell and row, in the reverse of the order they
        ' were opened.
        sTemp.bAppend("</TABLE>" & StringFunctions.vbCrLf)
        sTemp.bAppend("</TD>" & StringFunctions.vbCrLf)
        sTemp.bAppend("</TR>" & StringFunctions.vbCrLf)
        msGetMessageDetail = sTemp.sString

    End Function
End Class
