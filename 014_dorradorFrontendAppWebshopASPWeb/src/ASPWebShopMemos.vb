Option Strict Off
Option Explicit On 

Imports dorrador.Sys
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Tools.WebTools
Imports dorrador.Sys.Tools
Imports Microsoft.VisualBasic.DateAndTime

''' <summary>
''' Summary description for ASPWebShopMemoRef.
''' </summary>
Public Class ASPWebShopMemoRef
    ''' <summary>
    ''' Holt die Verknüpfung der Memos und zu welchem Zeitpunkt die eingefügt werden sollen
    ''' </summary>
    ''' <param name="oItem"></param>
    ''' <param name="lMemoType">Wo und wann soll der Memo eingefügt werden</param>
    ''' <returns></returns>
    Public Function gsGetMemo(ByVal oItem As ASPWebShopItem, ByVal lMemoType As ASPWebShopEnum.wfEnumMemoType, ByVal sLanguage As String) As String
        Dim tRs As dorrador.Sys.Data.Recordset
        Dim sTemp As dorrador.Sys.Tools.FastString = New dorrador.Sys.Tools.FastString()
        Dim sTemp2 As String
        Dim sReturn As String
        Dim sLink As String

        ' Language is the only text value in this filter, so its single quotes are doubled; shop
        ' ID and memo type are numbers. Rows come back in MemoPos order.
        tRs = dorrador.Sys.Data.DataMethods.grsGetDBRecordset(oItem.oClientInfo, "MemoID", "tdWebShopMemoReference", "WebShopID=" & oItem.lShopID & " and  MemoType=" & lMemoType & " AND [Language]='" & Strings.Replace(sLanguage, "'", "''") & "'", , "MemoPos", wfEnumDataSources.wfDataSourceData)

        ' Each assigned memo becomes its own full-width table row, in MemoPos order. With no
        ' assignment the result is an empty string.
        While Not tRs.EOF
            sTemp.bAppend("<TR>")
            sTemp.bAppend("<TD width=""100%"">")
            sTemp.bAppend(ASPWebShopMemos.gsGetMemo(oItem, CInt(tRs.Fields("MemoID").Value)))
            sTemp.bAppend("</TD>")
            sTemp.bAppend("</TR>")
            tRs.MoveNext()
        End While

        ' The shop ID goes in as the $1$ placeholder and is filled in on the next line. For
        ' lShopID 7 the link carries "Shop=7", and the other parameters come from the item's
        ' cached values.
        sLink = oItem.wfWebshopFile(True) & "?ClientID=" & oItem.wfCacheClientID & "&Shop=$1$&Type=" & oItem.wfCacheType & "&Param=" & oItem.wfCacheParam & "&Group=" & oItem.wfCacheGroup & "&Language=" & oItem.wfCacheLanguage
        sTemp2 = StringFunctions.Replace(sLink, "$1$", DataTypeFunctions.gsCStr(oItem.lShopID), True)
        ' Every occurrence of the item's memo bookmark inside the memo HTML is swapped for the
        ' link to this page, so stored memo text can link back to the current view.
        sReturn = dorrador.Sys.Tools.StringFunctions.Replace(sTemp.sString, oItem.sMemoBookmark, sTemp2, True)

        gsGetMemo = sReturn
    End Function

    ''' <summary>
    ''' Holt für einen definierten zeitpunkt die detaillierte Anordnung der Memos
    ''' </summary>
    ''' <param name="oItem"></param>
    ''' <param name="lMemoType">Zeitpunkt</param>
    ''' <returns></returns>
    Public Shared Function sGetMemoText(ByVal oItem As ASPWebShopItem, ByVal lMemoType As ASPWebShopEnum.wfEnumMemoType, ByVal sLanguage As String) As String
        Dim tRs As Data.Recordset
        Dim sReturn As String = ""

        tRs = Data.DataMethods.grsGetDBRecordset(oItem.oClientInfo, "MemoID", "tdWebShopMemoReference", "WebShopID=" & oItem.lShopID & " and  MemoType=" & lMemoType & " AND [Language]='" & Strings.Replace(sLanguage, "'", "''") & "'", , "MemoPos", wfEnumDataSources.wfDataSourceData)
        ' Each row overwrites the previous value. Only the memo with the highest MemoPos is
        ' returned, or an empty string if none is assigned.
        While Not tRs.EOF
            sReturn = ASPWebShopMemos.gsGetMemo(oItem, CInt(tRs.Fields("MemoID").Value))
            tRs.MoveNext()
        End While

        Return sReturn
    End Function

    ''' <summary>
    ''' Speichert die Memos als Text in die Datenbank.
    ''' </summary>
    ''' <param name="oItem"></param>
    ''' <param name="lMemoType">Zeitpunkt der Memoanzeige</param>
    ''' <param name="sMemo">Gespeicherter Text</param>
    ''' <returns></returns>
    Public Function gbSetMemoText(ByVal oItem As ASPWebShopItem, ByVal lMemoType As ASPWebShopEnum.wfEnumMemoType, ByVal sMemo As String, ByVal sLanguage As String) As Boolean
        Dim tRs As Data.Recordset
        Dim lItemID As Integer
        Dim sToExecute As String

        tRs = Data.DataMethods.grsGetDBRecordset(oItem.oClientInfo, "MemoID", "tdWebShopMemoReference", "WebShopID=" & oItem.lShopID & " and  MemoType=" & lMemoType & " AND [Language]='" & Strings.Replace(sLanguage, "'", "''") & "'", , "MemoPos", wfEnumDataSources.wfDataSourceData)
        ' If an assignment already exists, only the first memo by MemoPos is updated in place. Any
        ' further assigned memos stay unchanged.
        If Not tRs.EOF Then
            lItemID = tRs.Fields("MemoID").lValue()
            lItemID = ASPWebShopMemos.lSaveMemo(oItem, lItemID, sMemo)
            Return True
        Else
            ' MemoID 0 makes lSaveMemo create a new memo. The new ID is then linked to this shop,
            ' type and language at position 1.
            lItemID = ASPWebShopMemos.lSaveMemo(oItem, 0, sMemo)
            If lItemID = 0 Then Return False
            'Verknüpfung eintragen 
            sToExecute = "Insert into tdWebShopMemoReference"
            sToExecute &= " (WebShopID,MemoType,MemoID,MemoPos,[Language])"
            sToExecute &= " VALUES(" & oItem.lShopID & "," & lMemoType & "," & lItemID & ",1,'" & Strings.Replace(sLanguage, "'", "''") & "')"
            Data.DataMethods2.glDBExecute(oItem.oClientInfo, sToExecute)
        End If
        ' The update path reports True without checking the result of lSaveMemo.
        Return True
    End Function
End Class

''' <summary>
''' Summary description for ASPWebShopMemos.
''' </summary>
Public Class ASPWebShopMemos

    ''' <summary>
    ''' Holt den memo text aus der Datenbank
    ''' </summary>
    ''' <param name="oItem"></param>
    ''' <param name="lMemoID">ID des Memos</param>
    ''' <returns></returns>
    Public Shared Function gsGetMemo(ByVal oItem As ASPWebShopItem, ByVal lMemoID As Integer) As String
        Return Data.DataMethods.gsGetDBValue(oItem.oClientInfo, "MemoContent", "tdWebShopMemos", "MemoID=" & lMemoID, , wfEnumDataSources.wfDataSourceData)
    End Function

    ''' <summary>
    ''' Speichert den Memo-Text in die Datenbank
    ''' </summary>
    ''' <param name="oItem"></param>
    ''' <param name="lMemoID">ID des Memos</param>
    ''' <param name="sMemo">Inhalt des Memos</param>
    ''' <returns>ID des Memos</returns>
    Public Shared Function lSaveMemo(ByVal oItem As ASPWebShopItem, ByVal lMemoID As Integer, ByVal sMemo As String) As Integer
        Dim sToExecute As String
        Try
            ' 0 means "no memo yet". A free ID is taken, and an empty row is inserted first so the
            ' update below has a row to write to.
            If lMemoID = 0 Then
                'Hole eine freie Memo ID
                lMemoID = Data.RecordID.glGetNextRecordID(oItem.oClientInfo, "tdWebShopMemos")
                sToExecute = "INSERT tdWebShopMemos(MemoID,MemoContent) VALUES($1,'')"
                sToExecute = StringFunctions.Replace(sToExecute, "$1", DataTypeFunctions.gsCStr(lMemoID), True)
                Data.DataMethods2.glDBExecute(oItem.oClientInfo, sToExecute)
            End If
            ' The text is written through gbUpdateMemo rather than placed inside the INSERT
            ' statement, so it never becomes part of a built SQL string here.
            Data.DataMethods2.gbUpdateMemo(oItem.oClientInfo, "tdWebShopMemos", "MemoContent", sMemo, "MemoID=" & lMemoID)
            Return lMemoID
        Catch
            Return 0
        End Try
    End Function
End Class
