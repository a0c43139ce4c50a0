' Reads and writes the start action stored per shop and position in tdWebShopStartAction, with
' WebShopID and ActionPos as the key. The ActionID is read back as an
' ASPWebShopEnum.wfEnumStartActionType value.
Imports Tools = dorrador.Sys.Tools
Imports Data = dorrador.Sys.Data

Public Class ASPWebShopStartAction

    ''' <summary>
    ''' Position defaults to 1. When no row matches, the default 0 is returned, cast to the enum.
    ''' </summary>
    Public Shared Function glGetStartAction(ByVal oItem As ASPWebShopItem, Optional ByVal lActionPos As Integer = 1) As ASPWebShopEnum.wfEnumStartActionType
        Dim osFcts As New Tools.FastString

        Dim cWhere As String = "WebShopID =$1$ AND ActionPos = $2$"
        cWhere = Tools.StringFunctions.Replace(cWhere, "$1$", Tools.DataTypeFunctions.gsCStr(oItem.lShopID), True)
        cWhere = Tools.StringFunctions.Replace(cWhere, "$2$", Tools.DataTypeFunctions.gsCStr(lActionPos), True)
        glGetStartAction = CType(Data.DataMethods.glGetDBValue(oItem.oClientInfo, "ActionID", "tdWebShopStartAction", cWhere, 0), ASPWebShopEnum.wfEnumStartActionType)
    End Function

    ''' <summary>
    ''' Deleting the matching row before inserting keeps at most one row per shop and position. The
    ''' function returns True without checking either database result.
    ''' </summary>
    Public Shared Function gbSetStartAction(ByVal oItem As ASPWebShopItem, ByVal lActionID As ASPWebShopEnum.wfEnumStartActionType, Optional ByVal lActionPos As Integer = 1) As Boolean
        Dim cWhere As String = "WebShopID =$1$ AND ActionPos = $3$"
        cWhere = Tools.StringFunctions.Replace(cWhere, "$1$", Tools.DataTypeFunctions.gsCStr(oItem.lShopID), True)
        cWhere = Tools.StringFunctions.Replace(cWhere, "$2$", Tools.DataTypeFunctions.gsCStr(lActionID), True)
        cWhere = Tools.StringFunctions.Replace(cWhere, "$3$", Tools.DataTypeFunctions.gsCStr(lActionPos), True)

        Data.DataMethods2.glDBDelete(oItem.oClientInfo, "tdWebShopStartAction", cWhere)

        Dim sSQL As String = "INSERT INTO tdWebShopStartAction(WebShopID,ActionID,ActionPos) VALUES($1$,$2$,$3$)"
        sSQL = Tools.StringFunctions.Replace(sSQL, "$1$", Tools.DataTypeFunctions.gsCStr(oItem.lShopID), True)
        sSQL = Tools.StringFunctions.Replace(sSQL, "$2$", Tools.DataTypeFunctions.gsCStr(lActionID), True)
        sSQL = Tools.StringFunctions.Replace(sSQL, "$3$", Tools.DataTypeFunctions.gsCStr(lActionPos), True)
        Data.DataMethods2.glDBExecute(oItem.oClientInfo, sSQL)
        gbSetStartAction = True
    End Function

End Class
