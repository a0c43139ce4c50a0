Imports System.Xml
Imports System.Xml.Linq


Public Class XMLFunctions

    ''' <summary>
    ''' "&amp;" must be replaced first so the entities added by later replacements are not escaped
    ''' again.
    ''' </summary>
    Public Shared Function gsXMLEncode(ByVal sValue As String) As String
        Select Case sValue
            Case ""
            Case Else
                sValue = Replace(sValue, "&", "&amp;")
                sValue = Replace(sValue, "<", "&lt;")
                sValue = Replace(sValue, ">", "&gt;")
                sValue = Replace(sValue, "'", "&apos;")
                sValue = Replace(sValue, """", "&quot;")
        End Select
        Return sValue
    End Function

    ' the general XML structure must be like this - otherwise the result is NULL automatically :
    ' XDocument
    ' outer node (any name)
    '   Term (any X elements called Term and below the outer node)
    ' and not like this - else everything is NULL :
    ' Document
    ' Node
    '   Term
    '     Node
    '       Node
    Public Shared Function gasXML2StringArray(ByVal sXML As String) As String()
        ' Malformed input throws an XmlException, which callers catch.
        Dim oXDoc As XDocument = XDocument.Parse(sXML)

        Dim asRet As String() = New String(0) {}

        For Each node As XElement In oXDoc.Nodes
            Dim i As Integer
            ' Sized to the root's child count, e.g. three Term elements give an array of length 3,
            ' and an empty root gives length 0.
            ReDim asRet(node.Nodes().Count - 1)
            For Each subNode As XElement In node.Nodes

                Try
                    asRet(i) = subNode.Value.ToString()
                    i += 1
                Catch ex As Exception
                End Try
            Next
        Next

        Return asRet
    End Function

    ''' <summary>
    ''' Produces the shape gasXML2StringArray reads, e.g. {"a","b"} gives
    ''' "&lt;VALUES&gt;&lt;Term&gt;a&lt;/Term&gt;&lt;Term&gt;b&lt;/Term&gt;&lt;/VALUES&gt;".
    ''' </summary>
    Public Shared Function gsStringArray2XML(ByVal asTerm As String()) As String

        Dim sRet As String = "<VALUES>"
        For Each sTerm As String In asTerm
            ' Terms are inserted as they are, so text containing "<" or "&" must be escaped first,
            ' e.g. with gsXMLEncode.
            sRet &= "<Term>" & sTerm & "</Term>"
        Next
        sRet &= "</VALUES>"

        Return sRet

    End Function

End Class
