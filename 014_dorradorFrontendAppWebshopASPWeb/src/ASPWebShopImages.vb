' Stores and resolves image file names in tdWebShopImages by ImageID. Only the bare file name is
' stored: glSetImagePath strips any leading path on write, and gsGetImagePath adds the web prefix
' from sGetPathPrefix on read.
Option Strict On
Option Explicit On
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Tools

Public Class ASPWebShopImages
  Public Shared Function gsGetImagePath(ByVal oItem As ASPWebShopItem, ByVal lImageID As Integer, Optional ByVal bFileOnly As Boolean = False) As String
    Dim sTmp As String

    sTmp = gsGetDBValue(oItem.oClientInfo, "ImagePath", "tdWebShopImages", "ImageID=" & lImageID, "", wfEnumDataSources.wfDataSourceData)

    ' With bFileOnly the stored file name is returned as is, and an empty result never gets a
    ' prefix.
    If Not bFileOnly Then
      If sTmp <> "" Then
        sTmp = sGetPathPrefix(oItem, True) & sTmp
      End If
    End If
    gsGetImagePath = sTmp
  End Function

  Public Shared Function glSetImagePath(ByVal oItem As ASPWebShopItem, ByVal lImageID As Integer, ByVal sImagePath As String) As Integer
    Dim sSQL As String
    sImagePath = msRemovePathPrefix(sImagePath)
    ' ImageID 0 asks for a new row, using the next ID from RecordID. For an existing ID, an empty
    ' path deletes the row and any other path replaces the file name. The returned ID is either
    ' the new one or the one passed in.
    If lImageID = 0 Then
      lImageID = RecordID.glGetNextRecordID(oItem.oClientInfo, "tdWebShopImages")
      sSQL = "Insert into tdWebShopImages(ImageID,ImagePath) Values($1,'$2')"
      sSQL = Replace(sSQL, "$1", gsCStr(lImageID), True)
      sSQL = Replace(sSQL, "$2", gsSqlText(sImagePath), True)
      Call glDBExecute(oItem.oClientInfo, sSQL)
    Else
      If sImagePath <> "" Then
        Call glDBUpdate(oItem.oClientInfo, "tdWebShopImages", "ImagePath = '" & gsSqlText(sImagePath) & "'", "ImageID=" & lImageID)
      Else
        Call glDBDelete(oItem.oClientInfo, "tdWebShopImages", "ImageID=" & lImageID)
      End If
    End If

    glSetImagePath = lImageID

  End Function

      ''' <summary>
      ''' The prefix is made of the web root, /CustomUpload/, the current database name passed
      ''' through gsEncryptString, and also /WebShop/ when bWebshop is True.
      ''' </summary>
      Public Shared Function sGetPathPrefix(ByVal oItem As ASPWebShopItem, ByRef bWebshop As Boolean) As String
          Dim sDB As String
          sDB = oItem.oClientInfo.oClientProperties.sCurrentDatabase(False)
          sDB = gsEncryptString(sDB)

          If bWebshop Then
              Return (oItem.sWebPageRoot & "/CustomUpload/" & sDB & "/WebShop/")
          Else
              Return (oItem.sWebPageRoot & "/CustomUpload/" & sDB & "/")
          End If
      End Function

      ''' <summary>
      ''' Keeps only the text after the last "/", so "img/a/logo.gif" becomes "logo.gif"; a path
      ''' without "/" is returned whole.
      ''' </summary>
      Private Shared Function msRemovePathPrefix(ByVal sPath As String) As String
          Dim aDummy() As String
          Dim sTmp As String = ""
          If sPath <> "" Then
              aDummy = Split(sPath, "/")
              sTmp = aDummy(UBound(aDummy))
          End If

          Return (sTmp)
      End Function

      ''' <summary>
      ''' Doubles each single quote so the value can sit inside a quoted SQL literal; for example,
      ''' it's becomes it''s.
      ''' </summary>
      Friend Shared Function gsSqlText(ByVal sValue As String) As String
          If sValue = "" Then Return ""
          Return Replace(sValue, "'", "''", True)
      End Function
  End Class
