' Turns a web shop's style rows (name, property, value) from the tdWebShopStyles table into an
' inline CSS block, and reads, caches, replaces and deletes those rows. Every query is keyed by
' the item's lShopID, and text values are passed through msQuoteSQL before being placed inside
' quoted SQL literals. For repeated lookups, callers can load one style's rows with
' grsGetStyleCache and hand that recordset to gsGetStyleInfo2, which scans it and rewinds it
' instead of querying the database again.
Option Explicit On
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.FileSystem
Imports dorrador.Sys.Xml
Imports dorrador.FrontendApp.Webshop


Public Class ASPWebShopStyles

    Public Shared Function gsGetStyles(ByVal oItem As ASPWebShopItem) As String


        Dim oFS As New FastString
        Dim rs As Recordset
        Dim sSQl As String
        Dim sStyle As String
        Dim sStyleName As String
        Dim sValue As String

        sStyle = ""
        sSQl = ""
        sStyleName = ""
        sValue = ""

        ' Ordering by StyleName keeps all properties of one style next to each other, so each
        ' style needs only one open and one close brace.
        sSQl = "select * from tdWebShopStyles where WebShopID =$1$ order by StyleName"

        sSQl = Replace(sSQl, "$1$", gsCStr(oItem.lShopID))

        oFS.bAppend("<STYLE>" & vbCrLf)

        rs = grsGetDBRecordsetDirect(oItem.oClientInfo, sSQl)

        Do While Not rs.EOF

            ' Rows whose raw name begins with "Internal" are left out of the CSS. The prefix check
            ' is case-sensitive and is done before trimming.
            If Not Left(rs.Fields("StyleName").sValue, 8) = "Internal" Then

                ' A new block starts only when the trimmed name differs from the current one,
                ' ignoring case. Rows "Body/color/red", "body/Font-Size/10" and "H1/color/blue"
                ' produce one Body block with color:red; and Font-Size:10pt;, followed by an H1
                ' block.
                If Not UCase(sStyleName) = UCase(Trim(rs.Fields("StyleName").sValue)) Then

                    ' An empty sStyleName means no block is open yet, so the first style writes no
                    ' closing brace.
                    If Not sStyleName = "" Then
                        oFS.bAppend("}" & vbCrLf)

                    End If

                    sStyleName = Trim(rs.Fields("StyleName").sValue)
                    oFS.bAppend(sStyleName & vbCrLf)
                    oFS.bAppend("{" & vbCrLf)

                End If

                If UCase(rs.Fields("StyleProperty").sValue) = UCase("Font-Size") Then
                    ' Font-Size values are stored as bare numbers and get the pt unit here.
                    sValue = rs.Fields("StylePropertyValue").sValue & "pt"
                Else
                    sValue = rs.Fields("StylePropertyValue").sValue

                End If

                If Not sValue = "" Then
                    oFS.bAppend(rs.Fields("StyleProperty").sValue & ":" & sValue & ";" & vbCrLf)
                End If
            End If
            rs.MoveNext()

        Loop

        ' Closes the last open block. If no row was written, the result is just the empty STYLE
        ' tags.
        If Not sStyleName = "" Then
            oFS.bAppend("}" & vbCrLf)
        End If

        oFS.bAppend("</STYLE>" & vbCrLf)

        Return oFS.sString

    End Function

    Public Shared Function gsGetStyleInfo(ByVal oItem As ASPWebShopItem, ByVal sStyleName As String, ByVal sStyleProperty As String) As String

        Dim oFS As New FastString
        Dim sSQL As String
        Dim sValue As String

        sSQL = "WebShopID =$1$ AND StyleName = '$2$' AND StyleProperty = '$3$'"

        sSQL = Replace(sSQL, "$1$", gsCStr(oItem.lShopID))
        sSQL = Replace(sSQL, "$2$", msQuoteSQL(sStyleName))
        sSQL = Replace(sSQL, "$3$", msQuoteSQL(sStyleProperty))

        ' Returns the StylePropertyValue of the matching row, with "" passed as the fallback
        ' argument when none is found.
        sValue = gsGetDBValue(oItem.oClientInfo, "StylePropertyValue", "tdWebShopStyles", sSQL, "", PublicEnums.wfEnumDataSources.wfDataSourceData)

        Return sValue

    End Function

    Public Shared Function gsGetStyleInfo2(ByVal oItem As ASPWebShopItem, ByVal sStyleName As String, ByVal sStyleProperty As String, ByVal rsCache As Recordset) As String

        Dim oFS As New FastString
        Dim sValue As String


        With rsCache

            ' An empty cache falls back to a direct database lookup.
            If .EOF Then
                gsGetStyleInfo2 = gsGetStyleInfo(oItem, sStyleName, sStyleProperty)
                Exit Function
            End If


            Do While Not .EOF
                ' The match is an exact, case-sensitive comparison, unlike the case-insensitive
                ' name grouping in gsGetStyles.
                If .Fields("StyleName").sValue = sStyleName And _
                .Fields("StyleProperty").sValue = sStyleProperty Then
                    gsGetStyleInfo2 = .Fields("StylePropertyValue").sValue
                    ' The cursor is rewound on both the hit and miss paths, so the same recordset
                    ' can serve the next lookup.
                    rsCache.MoveFirst()
                    Exit Function
                End If
                .MoveNext()
            Loop

            .MoveFirst()
        End With


        ' A miss in a non-empty cache returns "" without querying the database.
        Return ""

    End Function

    Public Shared Function grsGetStyleCache(ByVal oItem As ASPWebShopItem, ByVal sStyleName As String) As Recordset

        Dim sSQL As String
        Dim rs As Recordset


        sSQL = "WebShopID =$1$ AND StyleName = '$2$'"

        sSQL = Replace(sSQL, "$1$", gsCStr(oItem.lShopID))
        sSQL = Replace(sSQL, "$2$", msQuoteSQL(sStyleName))

        grsGetStyleCache = grsGetDBRecordset(oItem.oClientInfo, "StyleName,StyleProperty,StylePropertyValue", _
                "tdWebShopStyles", sSQL, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData)

    End Function

    Public Shared Function gbSetStyleInfo(ByVal oItem As ASPWebShopItem, ByVal sStyleName As String, _
     ByVal sStyleProperty As String, ByVal sStylePropertyValue As String, _
     Optional ByVal bWithDelete As Boolean = True) As Boolean


        Dim sSQL As String

        ' With the delete step, the call replaces the existing value. Without it, an extra row is
        ' added beside any existing ones.
        If bWithDelete Then

            sSQL = "WebShopID =$1$ AND StyleName = '$2$' AND StyleProperty = '$3$'"

            sSQL = Replace(sSQL, "$1$", gsCStr(oItem.lShopID))
            sSQL = Replace(sSQL, "$2$", msQuoteSQL(sStyleName))
            sSQL = Replace(sSQL, "$3$", msQuoteSQL(sStyleProperty))

            glDBDelete(oItem.oClientInfo, "tdWebShopStyles", sSQL)

        End If

        ' An empty value stores nothing, so with bWithDelete it only removes the property.
        If Not sStylePropertyValue = "" Then

            sSQL = "INSERT INTO tdWebShopStyles(WebShopID,StyleName,StyleProperty,StylePropertyValue) " & _
               "VALUES($1$,'$2$','$3$','$4$')"

            sSQL = Replace(sSQL, "$1$", gsCStr(oItem.lShopID))
            sSQL = Replace(sSQL, "$2$", msQuoteSQL(sStyleName))
            sSQL = Replace(sSQL, "$3$", msQuoteSQL(sStyleProperty))
            sSQL = Replace(sSQL, "$4$", msQuoteSQL(sStylePropertyValue))

            glDBExecute(oItem.oClientInfo, sSQL)

        End If

        ' Returns True on every path; the results of glDBDelete and glDBExecute are not checked.
        Return True

    End Function
    Public Shared Function gbDeleteStyle(ByVal oItem As ASPWebShopItem, ByVal sStyleName As String) As Boolean

        Dim sSQL As String

        sSQL = "WebShopID =$1$ AND StyleName = '$2$' "

        sSQL = Replace(sSQL, "$1$", gsCStr(oItem.lShopID))
        sSQL = Replace(sSQL, "$2$", msQuoteSQL(sStyleName))

        glDBDelete(oItem.oClientInfo, "tdWebShopStyles", sSQL)

        Return True

    End Function

    ''' <summary>
    ''' Doubles single quotes so the value fits inside a quoted SQL literal, e.g. O'Neil becomes
    ''' O''Neil. Nothing becomes "".
    ''' </summary>
    Private Shared Function msQuoteSQL(ByVal sValue As String) As String

        If sValue Is Nothing Then Return ""

        Return sValue.Replace("'", "''")

    End Function


End Class
