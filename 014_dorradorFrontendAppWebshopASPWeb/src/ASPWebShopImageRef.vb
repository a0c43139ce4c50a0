' Looks up, stores and lists the images attached to a web shop by image type and language, using
' the reference table tdWebShopImageReference and the image rows handled by ASPWebShopImages. The
' three readers share one lookup. They read two collections keyed by "ID" plus image type plus
' language. When that read throws, they query the reference table for the requested language, then
' for the item's internal language unless bNoUseInternalLanguage is set, and add the ImageID and
' description under that key. gbSetImage writes to the database directly, and gsGetFileList builds
' its list from the table without the collections.
Option Strict On
Option Explicit On
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Main
Imports dorrador.FrontendSystem.AspTools
Imports dorrador.FrontendApp.Webshop.ASPWebshop.ASPWebShopEnum

Public Class ASPWebShopImageRef
  ''' <summary>
  ''' ImageIDs and descriptions are kept in two parallel collections under the same key; an ID of 0
  ''' stands for no image found.
  ''' </summary>
  Private mcolImagesID As New Collection
  Private mcolImageDesc As New Collection

  ''' <summary>
  ''' Returns the path and the description joined by ";", so when neither language has a row the
  ''' result is just ";". bFileOnly is passed to ASPWebShopImages.gsGetImagePath, which then gives
  ''' the stored file name without the upload prefix.
  ''' </summary>
  Public Function gsGetImageInfo(ByVal oItem As ASPWebShopItem, ByVal lImageType As wfEnumImageType, Optional ByVal bFileOnly As Boolean = False, Optional ByVal sLanguage As String = "") As String
      Dim lImageID As Integer
      Dim rs As Recordset
      Dim sTmp As String
      Dim sImageDesc As String = ""
      ' An empty language falls back to the item's language, then to its internal language. The
      ' chosen value also forms the key, for example "ID" & 3 & "de" gives "ID3de".
      If sLanguage = "" Then sLanguage = oItem.sLanguage
      If sLanguage = "" Then sLanguage = oItem.sLanguageInternal

      Try
        ' A key that is not in the collection makes this read throw, which sends control into the
        ' Catch that loads the value from the database.
        lImageID = glCInt(mcolImagesID("ID" & lImageType & sLanguage))
        sImageDesc = gsCStr(mcolImageDesc("ID" & lImageType & sLanguage))

      Catch
        rs = grsGetDBRecordset(oItem.oClientInfo, "ImageID,ImageDesc", "tdWebShopImageReference",
        "WebShopID=" & oItem.lShopID & " AND ImageType=" & lImageType & " AND [Language]='" & ASPWebShopImages.gsSqlText(sLanguage) & "'", "", "",
        wfEnumDataSources.wfDataSourceData)

        If Not rs.EOF Then
          lImageID = rs.Fields("ImageID").lValue
          sImageDesc = rs.Fields("ImageDesc").sValue
        Else
          ' The internal-language query runs only when that language differs from the requested
          ' one and fallback is allowed. Its result is still stored under the requested language's
          ' key.
          If oItem.sLanguageInternal <> sLanguage And Not oItem.bNoUseInternalLanguage Then
            rs = grsGetDBRecordset(oItem.oClientInfo, "ImageID,ImageDesc", "tdWebShopImageReference", "WebShopID=" & oItem.lShopID & " AND ImageType=" & lImageType & " AND [Language]='" & ASPWebShopImages.gsSqlText(oItem.sLanguageInternal) & "'", "", "", wfEnumDataSources.wfDataSourceData)
            If Not rs.EOF Then
              lImageID = rs.Fields("ImageID").lValue
              sImageDesc = rs.Fields("ImageDesc").sValue
            End If
          End If
        End If

        mcolImagesID.Add((lImageID), "ID" & lImageType & sLanguage, -1, -1)        'key is required
        mcolImageDesc.Add((sImageDesc), "ID" & lImageType & sLanguage, -1, -1)        'key is required
      End Try

      ' An ID of 0 means neither query found a row, so no path is looked up.
      If lImageID <> 0 Then
        sTmp = ASPWebShopImages.gsGetImagePath(oItem, lImageID, bFileOnly)
      Else
        sTmp = ""
      End If

      rs = Nothing

      gsGetImageInfo = (sTmp & ";" & sImageDesc)
  End Function

      ''' <summary>
      ''' Same lookup as gsGetImageInfo, but returns only the path, which is empty when no image is
      ''' found.
      ''' </summary>
      Public Function gsGetImagePath(ByVal oItem As ASPWebShopItem, ByVal lImageType As wfEnumImageType, Optional ByVal bFileOnly As Boolean = False, Optional ByVal sLanguage As String = "") As String
          Dim rs As Recordset
          Dim lImageID As Integer
          Dim sTmp As String
          Dim sImageDesc As String = ""
          If sLanguage = "" Then sLanguage = oItem.sLanguage
          If sLanguage = "" Then sLanguage = oItem.sLanguageInternal
          Try
              lImageID = glCInt(mcolImagesID("ID" & lImageType & sLanguage))
              sImageDesc = gsCStr(mcolImageDesc("ID" & lImageType & sLanguage))

          Catch
              rs = grsGetDBRecordset(oItem.oClientInfo, "ImageID,ImageDesc", "tdWebShopImageReference", _
              "WebShopID=" & oItem.lShopID & " and  ImageType=" & lImageType & " AND [Language]='" & ASPWebShopImages.gsSqlText(sLanguage) & "'", "", "", _
              wfEnumDataSources.wfDataSourceData)

              If Not rs.EOF Then
                  lImageID = rs.Fields("ImageID").lValue
                  sImageDesc = rs.Fields("ImageDesc").sValue
              Else
                  If oItem.sLanguageInternal <> sLanguage And Not oItem.bNoUseInternalLanguage Then
                      rs = grsGetDBRecordset(oItem.oClientInfo, "ImageID,ImageDesc", "tdWebShopImageReference", "WebShopID=" & oItem.lShopID & " and  ImageType=" & lImageType & " AND [Language]='" & ASPWebShopImages.gsSqlText(oItem.sLanguageInternal) & "'", "", "", wfEnumDataSources.wfDataSourceData)
                      If Not rs.EOF Then
                          lImageID = rs.Fields("ImageID").lValue
                          sImageDesc = rs.Fields("ImageDesc").sValue
                      End If
                  End If
              End If

              mcolImagesID.Add((lImageID), "ID" & lImageType & sLanguage, -1, -1)    'key is required
              mcolImageDesc.Add((sImageDesc), "ID" & lImageType & sLanguage, -1, -1)

          End Try


          If lImageID <> 0 Then
              sTmp = ASPWebShopImages.gsGetImagePath(oItem, lImageID, bFileOnly)
          Else
              sTmp = ""
          End If
          rs = Nothing
          gsGetImagePath = (sTmp)

      End Function

      ''' <summary>
      ''' Same lookup again, but returns an IMG tag with the full path as SRC and the description as
      ''' ALT, or an empty string when no image is found. This method has no file-only option.
      ''' </summary>
      Public Function gsGetImage(ByVal oItem As ASPWebShopItem, ByVal lImageType As wfEnumImageType, Optional ByVal sLanguage As String = "") As String
          Dim lImageID As Integer
          Dim sImagePath As String = ""
          Dim sTmp As String
          Dim sImageDesc As String = ""
          Dim rs As Recordset
          If sLanguage = "" Then sLanguage = oItem.sLanguage
          If sLanguage = "" Then sLanguage = oItem.sLanguageInternal

          Try
              lImageID = glCInt(mcolImagesID("ID" & lImageType & sLanguage))
              sImageDesc = gsCStr(mcolImageDesc("ID" & lImageType & sLanguage))
          Catch

              rs = grsGetDBRecordset(oItem.oClientInfo, "ImageID,ImageDesc", "tdWebShopImageReference", "WebShopID=" & oItem.lShopID & " and  ImageType=" & lImageType & " AND [Language]='" & ASPWebShopImages.gsSqlText(sLanguage) & "'", "", "", wfEnumDataSources.wfDataSourceData)

              If Not rs.EOF Then
                  lImageID = rs.Fields("ImageID").lValue
                  sImageDesc = rs.Fields("ImageDesc").sValue
              Else
                  If oItem.sLanguageInternal <> sLanguage And Not oItem.bNoUseInternalLanguage Then
                      rs = grsGetDBRecordset(oItem.oClientInfo, "ImageID,ImageDesc", "tdWebShopImageReference", "WebShopID=" & oItem.lShopID & " and  ImageType=" & lImageType & " AND [Language]='" & ASPWebShopImages.gsSqlText(oItem.sLanguageInternal) & "'", "", "", wfEnumDataSources.wfDataSourceData)
                      If Not rs.EOF Then
                          lImageID = rs.Fields("ImageID").lValue
                          sImageDesc = rs.Fields("ImageDesc").sValue
                      End If
                  End If
              End If

              mcolImagesID.Add((lImageID), "ID" & lImageType & sLanguage, -1, -1)    'key is required
              mcolImageDesc.Add((sImageDesc), "ID" & lImageType & sLanguage, -1, -1)

          End Try


          If lImageID <> 0 Then
              sImagePath = ASPWebShopImages.gsGetImagePath(oItem, lImageID)
              sTmp = "<IMG SRC=""$1$"" ALT=""$2$"" BORDER=""0"">"
              sTmp = Replace(sTmp, "$1$", sImagePath, True)
              sTmp = Replace(sTmp, "$2$", sImageDesc, True)
          Else
              sTmp = ""
          End If
          rs = Nothing
          gsGetImage = (sTmp)
      End Function

      ''' <summary>
      ''' Creates, changes or removes the image for one type and language. It looks only at the
      ''' requested language, with no internal-language fallback, and returns True on every path.
      ''' Values that the readers already put in the collections of this instance stay as they were.
      ''' </summary>
      Public Function gbSetImage(ByVal oItem As ASPWebShopItem, ByVal sImagePath As String, ByVal sImageDesc As String, ByVal lImageType As wfEnumImageType, Optional ByVal sLanguage As String = "") As Boolean
          Dim lImageID As Integer
          Dim rs As Recordset
          Dim sSQL As String
          If sLanguage = "" Then sLanguage = oItem.sLanguage
          If sLanguage = "" Then sLanguage = oItem.sLanguageInternal

          rs = grsGetDBRecordset(oItem.oClientInfo, "ImageID", "tdWebShopImageReference", "WebShopID=" & oItem.lShopID & " and  ImageType=" & lImageType & " AND [Language]='" & ASPWebShopImages.gsSqlText(sLanguage) & "'", "", "", wfEnumDataSources.wfDataSourceData)

          If Not rs.EOF Then
              lImageID = rs.Fields("ImageID").lValue

              ' With a path, glSetImagePath keeps the existing ImageID and rewrites its stored
              ' file name, and the description is updated on the reference row.
              If sImagePath <> "" Then
                  lImageID = ASPWebShopImages.glSetImagePath(oItem, lImageID, sImagePath)
                  glDBUpdate(oItem.oClientInfo, "tdWebShopImageReference", "ImageDesc='" & ASPWebShopImages.gsSqlText(sImageDesc) & "'", "WebShopID=" & oItem.lShopID & " and  ImageType=" & lImageType & " AND [Language]='" & ASPWebShopImages.gsSqlText(sLanguage) & "'")
              Else
                  ' An empty path removes the reference row, and glSetImagePath with an empty path
                  ' then removes the image row itself.
                  glDBDelete(oItem.oClientInfo, "tdWebShopImageReference", "WebShopID=" & oItem.lShopID & " and  ImageType=" & lImageType & " AND [Language]='" & ASPWebShopImages.gsSqlText(sLanguage) & "'")
                  ASPWebShopImages.glSetImagePath(oItem, lImageID, "")
              End If

          Else
              ' If no reference row exists and the path is empty, nothing happens. Otherwise the
              ' image row is created first, so its new ID can go into the inserted reference row.
              If sImagePath <> "" Then
                  lImageID = ASPWebShopImages.glSetImagePath(oItem, 0, sImagePath)
                  sSQL = "Insert into tdWebShopImageReference"
                  sSQL = sSQL & " (WebShopID,ImageType,ImageID, ImageDesc, [Language])"
                  sSQL = sSQL & " VALUES(" & oItem.lShopID & "," & lImageType & "," & lImageID & ",'" & ASPWebShopImages.gsSqlText(sImageDesc) & "','" & ASPWebShopImages.gsSqlText(sLanguage) & "')"
                  glDBExecute(oItem.oClientInfo, sSQL)
              End If
          End If
          gbSetImage = True
      End Function

  ' Liste mit allen verfuegbaren Linkbildern erstellen (durch Semikolon getrennt).
  Public Function gsGetFileList(ByVal oItem As ASPWebShopItem, Optional ByVal sLanguage As String = "") As String
    ' With no language, every reference row of the shop is read regardless of language; with a
    ' language, only that language's rows are read.
    Dim rs As Recordset

    Dim sImagePath As String
    Dim sList As String = ""

    If sLanguage = "" Then
      rs = grsGetDBRecordset(oItem.oClientInfo, "ImageID", "tdWebShopImageReference", "WebShopID=" & oItem.lShopID,
                           "", "", wfEnumDataSources.wfDataSourceData)
    Else
      rs = grsGetDBRecordset(oItem.oClientInfo, "ImageID", "tdWebShopImageReference", "WebShopID=" & oItem.lShopID & " AND [Language]='" & ASPWebShopImages.gsSqlText(sLanguage) & "'", "", "", wfEnumDataSources.wfDataSourceData)
    End If

    ' If that query finds nothing, the internal language is tried, unless it equals the requested
    ' one or fallback is turned off.
    If rs.EOF And Not oItem.sLanguageInternal = sLanguage And Not oItem.bNoUseInternalLanguage Then
      rs = grsGetDBRecordset(oItem.oClientInfo, "ImageID", "tdWebShopImageReference", "WebShopID=" & oItem.lShopID & " AND [Language]='" & ASPWebShopImages.gsSqlText(oItem.sLanguageInternal) & "'", "", "", wfEnumDataSources.wfDataSourceData)
    End If

    While Not rs.EOF
      ' Each entry is the full web path from ASPWebShopImages.gsGetImagePath, in the order the
      ' recordset returns its rows.
      sImagePath = ASPWebShopImages.gsGetImagePath(oItem, rs.Fields("ImageID").lValue)

      If Not sList = "" Then sList = sList & ";"
      sList = sList & sImagePath
      rs.MoveNext()
    End While

    gsGetFileList = (sList)
  End Function

End Class
