' Turns text, byte arrays or files into private documents. The bytes are stored with
' DocStorage.glStoreBinary, then a document is registered through DocDocumentsT.glAddDocument with
' the returned storage id and the size in KB. Reading goes back through DocStorage for private
' documents, or to the file below the document folder otherwise.
Imports System.Text
Imports System.Text.Encoding
Imports dorrador.Sys.Data

Public Class DocumentTools
  Public Shared Function glStr2PrivateDocument(oClientInfo As ClientInfo, sFileName As String, fsText As Tools.FastString,
                                               sDesc As String, lRefType As Integer, lEntityID As Integer,
                                               Optional bAllDivisions As Boolean = True) As Integer

    Dim abyBuffer() As Byte
    Dim lPrivateDocID As Integer
    Dim lStoreID As Integer
    Dim cSize As Decimal
    Dim sType As String = "text/html"

    ' Text is stored as UTF-16 bytes and registered as text/html; lPrivateDocID is never set in
    ' these methods and passes 0. The size is bytes/1024, e.g. 10 characters give 20 bytes and
    ' 20/1024 KB.
    abyBuffer = Encoding.Unicode.GetBytes(fsText.sString)
    lStoreID = DocStorage.glStoreBinary(oClientInfo, abyBuffer, "")

    cSize = Tools.DataTypeFunctions.gcCCur(abyBuffer.Length / 1024)
    glStr2PrivateDocument = DocDocumentsT.glAddDocument(oClientInfo, "", sFileName, sDesc, sType, lPrivateDocID, lRefType, lEntityID, bAllDivisions, lStoreID, False, "", 0, cSize)

  End Function

  Public Shared Function glBin2PrivateDocument(oClientInfo As ClientInfo, sFileName As String, abBuffer() As Byte,
                                               sDesc As String, sMimeType As String, Optional lRefType As Integer = 0, Optional lEntityID As Integer = 0,
                                               Optional bAllDivisions As Boolean = True) As Integer

    Dim lStoreID As Integer
    Dim lPrivateDocID As Integer
    Dim cSize As Decimal

    lStoreID = DocStorage.glStoreBinary(oClientInfo, abBuffer, "")
    cSize = Tools.DataTypeFunctions.gcCCur(abBuffer.Length / 1024)
    glBin2PrivateDocument = DocDocumentsT.glAddDocument(oClientInfo, "", sFileName, sDesc, sMimeType, lPrivateDocID, lRefType, lEntityID, bAllDivisions, lStoreID, False, "", 0, cSize)

  End Function

  Public Shared Function glFile2PrivateDocument(oClientInfo As ClientInfo, sFileName As String, sPath As String,
                                                sDesc As String, sMimeType As String,
                                                Optional lRefType As Integer = 0, Optional lEntityID As Integer = 0, Optional bAllDivisions As Boolean = True) As Integer

    Dim abBuffer() As Byte
    Dim oFile As FileObjects.BinReader
    Dim lStoreID As Integer
    Dim lPrivateDocID As Integer
    Dim cSize As Decimal

    ' A missing file returns 0 without storing or registering anything.
    If FileObjects.FileSystem.FileExists(sPath) = False Then Return 0

    ' The whole file is read into memory before it is stored.
    oFile = FileObjects.FileSystem.OpenBinaryFile(sPath)
    abBuffer = oFile.ReadAllByte
    oFile.Close()
    oFile = Nothing

    lStoreID = DocStorage.glStoreBinary(oClientInfo, abBuffer, "")
    cSize = Tools.DataTypeFunctions.gcCCur(abBuffer.Length / 1024)

    glFile2PrivateDocument = DocDocumentsT.glAddDocument(oClientInfo, "", sFileName, sDesc, sMimeType, lPrivateDocID, lRefType, lEntityID, bAllDivisions,
                                                         lStoreID, False, "", 0, cSize)

  End Function

  Public Shared Function galGetDocumentBinaryData(oClientInfo As ClientInfo, lDocumentID As Int32) As Byte()

    Dim sPath As String
    Dim oStream As FileObjects.BinReader

    ' Link documents yield Nothing. Private ones are read from DocStorage by their tdDocuments id,
    ' which galGetBinaryData maps to the private id.
    If DocDocumentsT.gbCheckDocIsLink(oClientInfo, lDocumentID) Then
      'Not supported for links
      Return Nothing
    End If

    If DocDocumentsT.gbCheckDocIsPrivate(oClientInfo, lDocumentID) Then
      Return DocStorage.galGetBinaryData(oClientInfo, lDocumentID, False)
    End If

    ' Other documents are files below oClientInfo.sDocPath; forward slashes become backslashes,
    ' e.g. "a/b.pdf" gives sDocPath & "\a\b.pdf".
    sPath = DocDocumentsT.gsGetDocumentPath(oClientInfo, lDocumentID).Replace("/", "\")
    sPath = oClientInfo.sDocPath & "\" & sPath
    oStream = FileObjects.FileSystem.OpenBinaryFile(sPath)


    galGetDocumentBinaryData = oStream.ReadAllByte
    oStream.Close()

  End Function

End Class
