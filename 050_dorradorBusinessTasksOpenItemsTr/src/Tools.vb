''' <summary>
''' Allgemeine Tools für Buchhaltung/Datev
''' </summary>
Public Class Tools

    ''' <summary>
    ''' Nummernkreistransformation
    ''' </summary>
    ''' <param name="sNumber">Auf Klartext reduziert.</param>
    ''' <param name="lLength">Gesamtlength der zu transformierenden Nummer.</param>
    ''' <param name="lTransformMethod">1: Nummernkreis bleibt erhalten, vergleichen mit Datev-Dtvnumkre-Methode.</param>
    ''' <remarks>Die Transformationsmethoden:
    ''' 0: Anlagen werden gewandelt in 4*, Anlagewert >=3800 (BEWEGT).
    ''' 1:Hauptnummernkreis bleibt erhalten, Kunden werden gewandelt in 1* außer Sach Dtv setzt Prefix</remarks>
    Public Shared Function gsTransformAccountNumber(
        ByVal oClientInfo As Sys.Data.ClientInfo,
        ByVal sNumber As String,
        ByVal lLength As Int32,
        ByVal lTransformMethod As Int32,
        ByVal bCustomer As Boolean) _
        As String
        ' Every early exit returns this empty string, which marks the number as not
        ' convertible.
        gsTransformAccountNumber = ""
        Dim lPrefix As Int32
        Dim oTmp As New Sys.Tools.DynamicObject

        oTmp.Prop("Number") = sNumber
        oTmp.Prop("Length") = lLength
        oTmp.Prop("TransformMethod") = lTransformMethod
        oTmp.Prop("Customer") = bCustomer
        Sys.Main.SysEvents.gbRaiseBeforeEventObject(
            oClientInfo,
            "TransferAccountingDatev",
            "TransformAccountNumber",
            "",
            oTmp)
        ' A non-empty NewNumber set by the event hook replaces the whole built-in
        ' transformation, including the length and range checks.
        If oTmp.sProp("NewNumber", "") <> "" Then
            Return oTmp.sProp("NewNumber", "")
        End If

        ' Leading characters are dropped until the rest starts with a non-zero digit and is
        ' fully numeric; if nothing remains, the result stays empty.
        Do
            If sNumber = "" Then Exit Function
            If Sys.Tools.StringFunctions.Left(sNumber, 1) <> "0" Then
                If Sys.Tools.DataTypeFunctions.IsNumeric(sNumber) Then Exit Do
            End If
            sNumber = Sys.Tools.StringFunctions.Mid(sNumber, 2)
        Loop

        If Sys.Tools.StringFunctions.Len(sNumber) > lLength Then Exit Function

        If lTransformMethod = 0 Then
            '0: Anlagen werden gewandelt in 4*, Anlagewert >=3800 (BEWEGT)
            sNumber = Sys.Tools.StringFunctions.Format(CInt(sNumber), New String("0"c, lLength))
            ' With length 4, "42" becomes "0042" and has prefix 0, which is rejected for
            ' customers (only 1–6 pass); other accounts need 7–9.
            lPrefix = CInt(Sys.Tools.StringFunctions.Left(sNumber, 1))
            If bCustomer Then
                If lPrefix < 1 Or lPrefix > 6 Then
                    Exit Function
                End If
            Else
                If lPrefix < 7 Then
                    Exit Function
                End If
            End If
            gsTransformAccountNumber = sNumber
        ElseIf lTransformMethod = 1 Then
            '1: Hauptnummernkreis bleibt erhalten
            If Sys.Tools.StringFunctions.Len(sNumber) > lLength - 1 Then Exit Function
            ' One digit is reserved for the prefix, so with length 5, "42" becomes "10042" for
            ' customers or "70042" otherwise.
            sNumber = Sys.Tools.StringFunctions.Format(CInt(sNumber), New String("0"c, lLength - 1))

            If bCustomer Then
                'Sach Dtv setzt Prefix auf 1 bei Kunden
                sNumber = "1" & sNumber
            Else
                'Sach Dtv setzt Prefix auf 7 ohne Kunden
                sNumber = "7" & sNumber
            End If
            gsTransformAccountNumber = sNumber

        Else
            'Grundsächlich wie 0 aber Personenkonten werden um 1 erhöht
            sNumber = Sys.Tools.StringFunctions.Format(CInt(sNumber), New String("0"c, lLength))
            lPrefix = CInt(Sys.Tools.StringFunctions.Left(sNumber, 1))

            If bCustomer Then
                If lPrefix > 5 Then
                    Exit Function
                End If
                ' The prefix stays one digit here: customers move from 0–5 to 1–6, so "0042"
                ' becomes "1042".
                Mid$(sNumber, 1, 1) = lPrefix + 1
            Else
                If lPrefix > 2 Then
                    Exit Function
                End If
                ' Other accounts move from 0–2 to 7–9, so "2100" becomes "9100".
                Mid$(sNumber, 1, 1) = lPrefix + 7
            End If
            gsTransformAccountNumber = sNumber
        End If

    End Function


End Class
