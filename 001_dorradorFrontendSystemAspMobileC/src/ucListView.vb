Imports dorrador.FrontendSystem.AspControls
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools

Public Class mfListViewItem
    ' Represents a single list view item
    ' **** Variables and Properties ****
    Private msColValues(6) As String
    ''' <summary>
    ''' Per-column text-align value. An empty entry means no alignment style is written for that
    ''' cell.
    ''' </summary>
    Private msColAligns(6) As String
    ''' <summary>
    ''' Per-column CSS colour. bRender merges it with the alignment into a single style attribute on
    ''' the cell.
    ''' </summary>
    Private msColColors(6) As String
    ''' <summary>
    ''' Backing field for lGridCols. The property setter keeps it between 0 and 5.
    ''' </summary>
    Private mlGridCols As Integer

    ''' <summary>
    ''' Extra subtext lines beyond sSubText to sSubText5. The array starts with two empty slots
    ''' (indexes 0 and 1) and is enlarged on demand by the sSubTextAdd setter.
    ''' </summary>
    Private msSubTextAdd(1) As String

    Public Property sID As String
    ''' <summary>
    ''' Used only to build the li id, as "liItem_" followed by this value.
    ''' </summary>
    Public Property sListView As String
    Public Property bCheckbox As Boolean
    Public Property bCheckboxChecked As Boolean
    Public Property sCheckboxEvent As String

    ''' <summary>
    ''' Main text. It is written bare when no subtext is set; otherwise it is wrapped in an h3
    ''' heading above the subtext paragraphs.
    ''' </summary>
    Public Property sItemText As String
    ''' <summary>
    ''' Count bubble. For a linked item it sits inside the anchor; otherwise it follows the closing
    ''' span or anchor.
    ''' </summary>
    Public Property sNumber As String
    ''' <summary>
    ''' Any non-empty value turns the row into a real link. bRender prefixes the web root when the
    ''' value starts with "/", and appends ClientID unless it begins with http, www or tel.
    ''' </summary>
    Public Property sLink As String
    Public Property bLinkParent As Boolean
    Public Property bLinkNewPage As Boolean

    ''' <summary>
    ''' Marks the li as a list divider. When set, bLinkStyle no longer adds the data-icon attribute
    ''' to the li.
    ''' </summary>
    Public Property bDivider As Boolean

    Public Property sImage As String

    Public Property sSubText As String
    Public Property sSubText2 As String
    Public Property sSubText3 As String
    Public Property sSubText4 As String
    Public Property sSubText5 As String

    ''' <summary>
    ''' For items without sLink, wraps the content in an anchor pointing to "#". This gives link
    ''' styling without navigation, and the li gets data-icon false.
    ''' </summary>
    Public Property bLinkStyle As Boolean
    Public Property sStyle As String
    ''' <summary>
    ''' Has an effect only together with bDivider, where it adds the button-list class to the li.
    ''' </summary>
    Public Property bIsButtonList As Boolean

    Public Property lGridCols As Integer
        Get
            Return mlGridCols
        End Get
        Set(ByVal value As Integer)
            ' Values are clamped, so -3 becomes 0 and 9 becomes 5. This keeps the grid loop in
            ' bRender at index 4 or below. 0 disables the grid; 1 writes a wrapper div with no
            ' grid class.
            If value < 0 Then
                value = 0
            End If
            If value > 5 Then

                value = 5
            End If
            mlGridCols = value
        End Set
    End Property

    ''' <summary>
    ''' Index must be 0 to 6, otherwise the array access throws.
    ''' </summary>
    Default Public Property sColValue(lIndex As Integer) As String
        Get
            Return msColValues(lIndex)
        End Get
        Set(value As String)
            msColValues(lIndex) = value
        End Set
    End Property

    Public Property sColAlign(lIndex As Integer) As String
        Get
            Return msColAligns(lIndex)
        End Get
        Set(value As String)
            msColAligns(lIndex) = value
        End Set
    End Property

    Public Property sColColor(lIndex As Integer) As String
        Get
            Return msColColors(lIndex)
        End Get
        Set(value As String)
            msColColors(lIndex) = value
        End Set

    End Property

    Public Property sSubTextAdd(ByVal lIndex As Integer) As String
        Get
            ' Reading past the end returns an empty string instead of throwing.
            If msSubTextAdd.Length > lIndex Then
                Return (msSubTextAdd(lIndex))
            Else
                Return ("")
            End If
        End Get
        Set(value As String)
            ' Writing past the end grows the array while keeping existing values. For example,
            ' setting index 5 on the initial two-slot array resizes it to upper bound 15, so
            ' nearby later writes need no further resize.
            If Not (lIndex < msSubTextAdd.Length) Then
                ReDim Preserve msSubTextAdd(lIndex + 10)
            End If
            msSubTextAdd(lIndex) = value
        End Set
    End Property
    ''' <summary>
    ''' Appends the complete li markup for this item to osString and always returns True. The order
    ''' is: li attributes, then an opening anchor or span, image, text block, grid, link tail (count
    ''' and caret button), matching close tag, count for non-links, and finally the checkbox.
    ''' </summary>
    Public Function bRender(oClientInfo As Sys.Data.ClientInfo, osString As FastString) As Boolean
        ' Renders a listview item
        Dim bLink As Boolean = False
        ' Working copy of the link, so the property itself is left unchanged. The scheme test
        ' below still checks the original sLink.
        Dim sHLink As String = sLink

        If sLink <> "" Then
            bLink = True
            ' Root-relative links get the application root in front. With sWebPageRoot "/app",
            ' "/phone/x.aspx" becomes "/app/phone/x.aspx".
            If Sys.Tools.StringFunctions.Left(sHLink, 1) = "/" Then ' Start with "/" -> rootadressierung
                sHLink = oClientInfo.sWebPageRoot & sHLink

            End If

            ' The comparison is case-insensitive through LCase. Any link not starting with http,
            ' www or tel counts as a page of this application and receives the session's ClientID.
            If (LCase(Left(sLink, 4)) <> "http") And (LCase(Left(sLink, 3)) <> "www") And _
                (LCase(Left(sLink, 3)) <> "tel") Then ' Not relative


                ' Picks the separator from whether a query already exists. "Page.aspx?Id=4"
                ' becomes "Page.aspx?Id=4&ClientID=…", while "Page.aspx" becomes
                ' "Page.aspx?ClientID=…".
                If InStr(sHLink, "?") > 0 Then ' Add parameters
                    sHLink = sHLink & "&"
                Else
                    sHLink = sHLink & "?"
                End If

                sHLink = sHLink & "ClientID=" & oClientInfo.sClientID

            End If
        End If



        ' The li tag is left open so that divider or icon attributes can still be added before the
        ' closing ">".
        osString.bAppend("<li wfItemID=" + Chr(34) + sID + Chr(34) + " id=" + Chr(34) + "liItem_" + sListView + Chr(34))

        ' Divider takes precedence. Only when the row is not a divider and has no real link does
        ' bLinkStyle set data-icon false, which hides the default arrow icon.
        If bDivider Then
            osString.bAppend(" data-role=" + Chr(34) + "list-divider" + Chr(34) + " ")

            If bIsButtonList Then
                osString.bAppend(" class=" + Chr(34) + "button-list" + Chr(34) + " ")
            End If

        ElseIf bLinkStyle And Not bLink Then

            osString.bAppend(" data-icon=" + Chr(34) + "false" + Chr(34) + " ")
        End If

        osString.bAppend(">")


        ' Three opening forms are possible: a real link anchor with an inner span, a "#" anchor
        ' for bLinkStyle, or a plain span. The closing tags near the end mirror this choice.
        ' data-ajax false forces a full page load instead of an ajax page change.
        If bLink Then ' Close a with home loading page
            osString.bAppend("<a id=" + Chr(34) + "lstItem_" + sID + Chr(34) + "  " + _
                             "href=" + Chr(34) + sHLink + Chr(34) + "  " + _
                             "data-ajax=" + Chr(34) + "false" + Chr(34) + " ")

            ' The two target flags are checked independently, so setting both writes two target
            ' attributes.
            If bLinkNewPage Then
                osString.bAppend(" target=" + Chr(34) + "_blank" + Chr(34) + " ")
            End If
            If bLinkParent Then

                osString.bAppend(" target=" + Chr(34) + "_parent" + Chr(34) + " ")
            End If
            If sStyle <> "" Then

                osString.bAppend(" style=" + Chr(34) + sStyle + Chr(34) + " ")
            End If

            osString.bAppend(" >")
            osString.bAppend("<span>")
        ElseIf bLinkStyle Then

            osString.bAppend("<a " + _
                            "href=" + Chr(34) + "#" + Chr(34) + "  " + _
                            "data-ajax=" + Chr(34) + "false" + Chr(34) + " ")
            If sStyle <> "" Then

                osString.bAppend(" style=" + Chr(34) + sStyle + Chr(34) + " ")
            End If

            osString.bAppend(" >")

        Else
            osString.bAppend("<span")
            If sStyle <> "" Then
                osString.bAppend(" style=" + Chr(34) + sStyle + Chr(34) + " ")
            End If
            osString.bAppend(" >")

        End If

        'Als erstes kommt falls vorhanden das Bild
        If sImage <> "" Then
            osString.bAppend("<div id=" + Chr(34) + "item-img" + Chr(34) + ">" + "<img src=" + Chr(34) + sImage + Chr(34) + ">" + "</img></div>")
        End If


        'Nun der Text
        If sSubText = "" And sSubText2 = "" And sSubText3 = "" And sSubText4 = "" And sSubText5 = "" And String.Concat(msSubTextAdd) = "" Then ' No SubText

            osString.bAppend(sItemText)
        Else ' With SubText
            osString.bAppend("<h3>" + sItemText + "</h3>" + vbCrLf)

            If sSubText <> "" Then

                osString.bAppend("<p id=" + Chr(34) + "SubText" + Chr(34) + ">" + sSubText + "</p>" + vbCrLf)
            End If

            If sSubText2 <> "" Then
                osString.bAppend("<p id=" + Chr(34) + "SubText2" + Chr(34) + ">" + sSubText2 + "</p>" + vbCrLf)
            End If

            If sSubText3 <> "" Then

                osString.bAppend("<p id=" + Chr(34) + "SubText3" + Chr(34) + ">" + sSubText3 + "</p>" + vbCrLf)
            End If

            If sSubText4 <> "" Then

                osString.bAppend("<p id=" + Chr(34) + "SubText4" + Chr(34) + ">" + sSubText4 + "</p>" + vbCrLf)
            End If

            If sSubText5 <> "" Then

                osString.bAppend("<p id=" + Chr(34) + "SubText5" + Chr(34) + ">" + sSubText5 + "</p>" + vbCrLf)

            End If

            'Additional SubTexts
            For i As Integer = 0 To msSubTextAdd.Length - 1
                If msSubTextAdd(i) <> "" Then
                    osString.bAppend("<p id=" + Chr(34) + "SubTextAdd" + Chr(34) + ">" + msSubTextAdd(i) + "</p>" + vbCrLf)
                End If
            Next

        End If

        'GridCols for adding different Columns
        If lGridCols > 0 Then

            Dim sClass As String = ""
            Dim sAlign As String = ""
            ' This local sStyle shadows the item's sStyle property inside the grid block, so the
            ' row style written above is unaffected.
            Dim sStyle As String = ""

            ' The grid class follows the column count: 2 gives ui-grid-a up to 5 giving ui-grid-d.
            ' With 1 column, sClass stays empty and the wrapper div gets no class attribute.
            Select Case mlGridCols
                Case 2
                    sClass = "ui-grid-a"
                Case 3
                    sClass = "ui-grid-b"
                Case 4
                    sClass = "ui-grid-c"
                Case 5
                    sClass = "ui-grid-d"
            End Select


            osString.bAppend("<div " + IIf(sClass <> "", " class=" + Chr(34) + sClass + Chr(34) + " ", "") + ">" & vbCrLf)

            ' Each cell gets a block class by position. For example, with 3 columns, align "right"
            ' and colour "red" at index 1, the second cell is written with class ui-block-b and
            ' style "text-align:right;color:red;".
            For iCol As Integer = 0 To mlGridCols - 1
                ' Reset for every column so one cell's style does not carry into the next.
                sStyle = ""
                sAlign = msColAligns(iCol)


                Select Case iCol
                    Case 0
                        sClass = "ui-block-a"
                    Case 1
                        sClass = "ui-block-b"
                    Case 2
                        sClass = "ui-block-c"
                    Case 3
                        sClass = "ui-block-d"
                    Case 4
                        sClass = "ui-block-e"

                End Select

                osString.bAppend("    <div class=" + Chr(34) + sClass + Chr(34) + " ")

                If sAlign <> "" Then

                    sStyle = sStyle & "text-align:" & sAlign & ";"
                End If

                If msColColors(iCol) <> "" Then

                    sStyle = sStyle & "color:" & msColColors(iCol) & ";"
                End If

                If sStyle <> "" Then

                    osString.bAppend(" style=" + Chr(34) + sStyle + Chr(34) + " ")
                End If

                osString.bAppend(" >" + msColValues(iCol) + "</div>" & vbCrLf)

            Next

            osString.bAppend("</div>")

        End If

        ' Closes the inner span opened with the link anchor. The count and caret button are then
        ' placed inside the anchor before it is closed.
        If bLink Then

            osString.bAppend("</span>")

            If sNumber <> "" Then

                osString.bAppend("<span class=" + Chr(34) + "ui-li-count" + Chr(34) + ">" + sNumber + "</span>")

            End If

            osString.bAppend("<button>" + "<img src=" + Chr(34) + oClientInfo.sWebPageRoot + "/phone/assets/caret-ico.svg" + Chr(34) + _
                             " alt=" + Chr(34) + "caret" + Chr(34) + ">" + "</img>" + "</button>")

        End If

        ' Both the real link and the bLinkStyle form opened an anchor; every other item opened a
        ' span.
        If bLink Or bLinkStyle Then
            osString.bAppend("</a>")
        Else
            osString.bAppend("</span>")
        End If

        ' For items without a real link, the count is written after the closing tag rather than
        ' inside it.
        If bLink = False And sNumber <> "" Then

            osString.bAppend("<span class=" + Chr(34) + "ui-li-count" + Chr(34) + ">" + sNumber + "</span>")

        End If

        ' sCheckboxEvent is inserted as-is into the input tag, so it must carry its own attribute
        ' syntax. In the checked branch it follows "checked ", while in the unchecked branch it
        ' follows the class attribute's closing quote directly.
        If bCheckbox Then

            If bCheckboxChecked Then

                osString.bAppend("<input type=" + Chr(34) + "checkbox" + Chr(34) + " class=" + Chr(34) + "ListviewCheckbox" + Chr(34) + " " + _
                                 "checked " & sCheckboxEvent & ">")
            Else
                osString.bAppend("<input type=" + Chr(34) + "checkbox" + Chr(34) + " class=" + Chr(34) + "ListviewCheckbox" + Chr(34) + sCheckboxEvent + ">")
            End If

        End If
        osString.bAppend("</li>" & vbCrLf)

        Return True
    End Function

End Class

' Header

<System.Web.UI.ToolboxData("<{0}:mfHeader runat=""server""></{0}:mfHeader>")> _
Public Class mfHeader
    Inherits wfBaseControl


    Private msTranslatedText As String = ""
    Public Property sTranslatedText() As String
        Get
            Return (msTranslatedText)
        End Get
        Set(ByVal value As String)
            msTranslatedText = value
        End Set
    End Property

    Private mbCanHeaderTextClick As Boolean = False
    Public Property bCanHeaderTextClick() As Boolean
        Get
            Return (mbCanHeaderTextClick)
        End Get
        Set(ByVal value As Boolean)
            mbCanHeaderTextClick = value
        End Set
    End Property

    Private msText As String = ""
    Public Property sText() As String
        Get
            Return (msText)
        End Get
        Set(ByVal value As String)
            msText = value
        End Set
    End Property

    ''' <summary>
    ''' Theme letter written into the header div's data-theme attribute. It defaults to "b".
    ''' </summary>
    Private msDataTheme As String = "b"
    Public Property sDataTheme() As String
        Get
            Return (msDataTheme)
        End Get
        Set(ByVal value As String)
            msDataTheme = value
        End Set
    End Property

    ''' <summary>
    ''' Created on first access of oLeftButton, so callers can configure it without constructing it,
    ''' and it is marked as the left button.
    ''' </summary>
    Private moLeftButton As mfHeaderButton
    Public ReadOnly Property oLeftButton() As mfHeaderButton
        Get
            If moLeftButton Is Nothing Then
                moLeftButton = New mfHeaderButton
                moLeftButton.bLeft = True
            End If
            Return moLeftButton
        End Get
    End Property

    Private moRightButton As mfHeaderButton
    ''' <summary>
    ''' Created lazily. Render reads it, so it exists even if never configured, and its markup is
    ''' written only when its bValid is true.
    ''' </summary>
    Public ReadOnly Property oRightButton() As mfHeaderButton
        Get
            If moRightButton Is Nothing Then
                moRightButton = New mfHeaderButton
                moRightButton.bLeft = False
            End If
            Return moRightButton
        End Get
    End Property

    ' Division Settings
    Private msDivisionText As String = ""
    Public Property sDivisionText() As String
        Get
            Return (msDivisionText)
        End Get
        Set(ByVal value As String)
            msDivisionText = value
        End Set
    End Property

    Private msDivisionColor As String = ""
    Public Property sDivisionColor() As String
        Get
            Return (msDivisionColor)
        End Get
        Set(ByVal value As String)
            msDivisionColor = value
        End Set
    End Property

    ''' <summary>
    ''' Render overwrites this through mSetDivisionValues from the general property, so a value
    ''' assigned before rendering does not last.
    ''' </summary>
    Private mbShowDivisionInfo As Boolean = False
    Public Property bShowDivisionInfo() As Boolean
        Get
            Return (mbShowDivisionInfo)
        End Get
        Set(ByVal value As Boolean)
            mbShowDivisionInfo = value
        End Set
    End Property

    ''' <summary>
    ''' Writes the header bar, then the side-panel menu (dashboard, permitted modules, settings,
    ''' logout), the overlay and an optional division badge. The base DisposeControl is called as
    ''' the final step.
    ''' </summary>
    Protected Overrides Sub Render(oWriter As System.Web.UI.HtmlTextWriter)
        Dim sWebPageRoot As String = MyBase.oClientInfo.sWebPageRoot
        oWriter.Write("<div data-role=" + Chr(34) + "header" + Chr(34) + " data-theme=" + Chr(34) + msDataTheme + Chr(34) + " ")

        oWriter.Write(" data-position=" + Chr(34) + "inline" + Chr(34) + " ")

        oWriter.Write(" >" + vbCrLf)

        ' The hamburger link calls the client-side gHamburgerClick. The overlay written further
        ' down calls gCollapseMenu when clicked.
        oWriter.Write("<a href='javascript:gHamburgerClick();' data-ajax='false'  data-icon='home'  id='menu'><img src =" + Chr(34) + sWebPageRoot + "/phone/assets/hamburger.svg" + Chr(34) + " alt=" + Chr(34) + "hamburger" + Chr(34) + "></a>")


        If oRightButton.bValid Then

            oWriter.Write(oRightButton.sHTML(MyBase.oClientInfo))
        End If

        oWriter.Write("<img src =" + Chr(34) + sWebPageRoot + "/phone/assets/my-factory-logo.svg" + Chr(34) + " id=" + Chr(34) + "logo" + Chr(34) + " alt=" + Chr(34) + "logo" + Chr(34) + ">")

        oWriter.Write("</div>" + vbCrLf)


        ' Side panel
        oWriter.Write("<div id=" + Chr(34) + "side-panel" + Chr(34) + ">")

        oWriter.Write("<div id=" + Chr(34) + "menu-items" + Chr(34) + ">")

        oWriter.Write("<ul>")

        oWriter.Write("<li>")

        ' Every menu link carries the ClientID query parameter, the same convention bRender
        ' applies to item links.
        oWriter.Write("<a href=" + Chr(34) + sWebPageRoot + "/phone/Home/Home.aspx?" + _
                                    "ClientID=" + MyBase.oClientInfo.sClientID + _
                                    Chr(34) + " data-ajax=" + Chr(34) + "false" + Chr(34) + ">")

        oWriter.Write("<img src=" + Chr(34) + sWebPageRoot + "/phone/assets/dashboard-menu-ico.svg" + Chr(34) + " alt=" + Chr(34) + "dashboard-menu" + Chr(34) + ">")
        oWriter.Write("<p>" + Sys.Main.Dictionary.gsTranslate(MyBase.oClientInfo, "Dashboard") + "</p>")
        oWriter.Write("</a>")
        oWriter.Write("</li>")

        'Add Modules which have a "PhoneAccess"-Task and ParentModule
        Dim rsTemp As Sys.Data.Recordset = Nothing
        ' Loads only top-level phone modules (ParentModule IS NULL), sorted by ShowIndex, which
        ' sets the menu order.
        rsTemp = DataMethods.grsGetDBRecordset(MyBase.oClientInfo, "*", "tsPhoneModules", "ParentModule IS NULL", "", "ShowIndex", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

        While rsTemp.EOF = False
            ' Three checks run in sequence, each only if the previous one passed: the task
            ' permission "PhoneAccess_" plus ModuleName, the user's edition, then the add-in
            ' module permission. A module named "Orders" therefore needs the task
            ' "PhoneAccess_Orders".
            Dim bValid As Boolean = Sys.Permissions.Permissions.gbCheckTaskPermission(MyBase.oClientInfo, "PhoneAccess_" + rsTemp.Item("ModuleName").sValue, "")

            If bValid Then
                bValid = Sys.Permissions.Editions.gbCheckUserEditions(MyBase.oClientInfo, rsTemp.Item("Edition").sValue)
            End If

            If bValid Then
                bValid = Sys.Permissions.AddInModules.gbModulePermission(MyBase.oClientInfo, rsTemp.Item("PartnerID").sValue, rsTemp.Item("ModuleID").sValue, "")
            End If

            If bValid Then
                'Check existing image
                Dim sImageName As String = rsTemp.Item("ImageName").sValue

                ' Modules without their own image fall back to the dashboard icon path, which is
                ' relative to the web root like ImageName.
                If sImageName = "" Then
                    sImageName = "/phone/assets/dashboard-menu-ico.svg"
                End If

                oWriter.Write("<li>")

                ' PagePath is appended directly to the root and always followed by "?". It must
                ' therefore begin with "/" and carry no query string of its own.
                oWriter.Write("<a href=" + Chr(34) + sWebPageRoot + rsTemp.Item("PagePath").sValue + "?" + _
                                                "ClientID=" + MyBase.oClientInfo.sClientID + _
                                                Chr(34) + " data-ajax=" + Chr(34) + "false" + Chr(34) + ">")

                oWriter.Write("<img src=" + Chr(34) + sWebPageRoot + sImageName + Chr(34) + ">")
                oWriter.Write("<p>" + Sys.Main.Dictionary.gsTranslate(MyBase.oClientInfo, rsTemp.Item("ModuleDesc").sValue) + "</p>")

                oWriter.Write("</a>")

                oWriter.Write("</li>")
            End If

            ' Advances for every record, shown or not, so the loop reaches EOF.
            rsTemp.MoveNext()
        End While

        ' Settings
        oWriter.Write("<li>")

        oWriter.Write("<a href=" + Chr(34) + sWebPageRoot + "/phone/Modules/Settings/SettingsMain/SettingsMain.aspx?" + _
                                    "ClientID=" + MyBase.oClientInfo.sClientID + _
                                    Chr(34) + " data-ajax=" + Chr(34) + "false" + Chr(34) + ">")

        oWriter.Write("<img src=" + Chr(34) + sWebPageRoot + "/phone/assets/settings.svg" + Chr(34) + " alt=" + Chr(34) + "dashboard-menu" + Chr(34) + ">")
        oWriter.Write("<p>" + Sys.Main.Dictionary.gsTranslate(MyBase.oClientInfo, "Optionen") + "</p>")
        oWriter.Write("</a>")
        oWriter.Write("</li>")

        ' Logout
        oWriter.Write("<li>")

        ' The logout entry passes the session as LogOffClientID instead of ClientID.
        oWriter.Write("<a href=" + Chr(34) + sWebPageRoot + "/phone/Default.aspx?" + _
                                    "LogOffClientID=" + MyBase.oClientInfo.sClientID + _
                                    Chr(34) + " data-ajax=" + Chr(34) + "false" + Chr(34) + ">")

        oWriter.Write("<img src=" + Chr(34) + sWebPageRoot + "/phone/assets/logout-menu-ico.svg" + Chr(34) + " alt=" + Chr(34) + "dashboard-menu" + Chr(34) + ">")
        oWriter.Write("<p>" + Sys.Main.Dictionary.gsTranslate(MyBase.oClientInfo, "Logout") + "</p>")
        oWriter.Write("</a>")
        oWriter.Write("</li>")

        oWriter.Write("</ul>")
        oWriter.Write("</div>")


        ' Overlay
        oWriter.Write("<div id=" + Chr(34) + "overlay" + Chr(34) + " Class=" + Chr(34) + "overlay" + Chr(34) + " onclick=" + Chr(34) + "gCollapseMenu()" + Chr(34) + ">")
        oWriter.Write("</div>" + vbCrLf)


        ' ClientProperty for Header set division values 
        mSetDivisionValues(MyBase.oClientInfo)

        ' The badge appears only when the general property enables it and the division lookup
        ' returned non-empty text.
        If mbShowDivisionInfo And msDivisionText <> "" Then

            oWriter.Write("<div id=" + Chr(34) + "divHeaderDivisionText" + Chr(34) + " style=" + Chr(34) + "padding-top:7px;text-align:center;" + Chr(34) + ">" + vbCrLf)
            oWriter.Write("<span id=" + Chr(34) + "spanMenuDivisionText" + Chr(34) + " style=" + Chr(34) + "border:3px solid " + msDivisionColor + _
                          ";border-radius:10px;color:" + msDivisionColor + _
                          ";padding-left:15px;padding-right:15px;padding-bottom:3px;padding-top:3px" + Chr(34) + ">" & _
                          msDivisionText + "</span>")

            oWriter.Write("</div>" + vbCrLf)

        End If

        ' Base-class cleanup runs only after all output has been written.
        MyBase.DisposeControl()
    End Sub

    ' Property Set Division Values 
    Private Sub mSetDivisionValues(oClientInfo As Sys.Data.ClientInfo)
        ' Has to be called after mfInitSettings in Web Page !!
        bShowDivisionInfo = Sys.Main.GeneralProperties.gbGetGeneralProperty(oClientInfo, "PhoneShowDivisionInfo", False, 0, 0)

        ' The division table is queried only when the feature is switched on.
        If bShowDivisionInfo Then
            ' The filter uses the division number from the client properties, concatenated into
            ' the condition.
            Dim orsTemp As Recordset = DataMethods.grsGetDBRecordset(oClientInfo, "MenuText, " + _
                                                                     "MenuColor", _
                                                                     "tdDivisions", _
                                                                     "DivisionID=" & oClientInfo.oClientProperties.lDivisionNr, _
                                                                     "", "", _
                                                                     Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
            ' If no division row matches, the text stays empty and Render writes no badge.
            If Not orsTemp.EOF Then
                msDivisionText = orsTemp.Fields("MenuText").sValue
                msDivisionColor = orsTemp.Fields("MenuColor").sValue
            End If
        End If

    End Sub

End Class
