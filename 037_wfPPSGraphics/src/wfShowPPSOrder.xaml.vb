' Turns an XML list of scheduling rows into entry objects and draws them as horizontal bars on a
' zoomable time grid, with a column of row labels on the left. Callers load data with gbSetEntries
' and then call gShow, which sorts, labels, sizes, draws the hour grid and bars, and finally
' repositions everything for the current zoom. moInfo.sDialogType picks one of four entry kinds,
' and every parsing, drawing and detail step branches on it in the same way. mShowCount holds back
' gShow while collation requests started during parsing are still outstanding; each answer arrives
' in gShowData or gShowError, which count down and call gShow again. Labels and bars find each
' other through the element names txtEntryText and txtBlockText plus the entry number and through
' "$;$"-separated Tag strings, and zoom or resize changes reposition elements from the minute
' values kept in those Tags.
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes

Imports System.Xml.Linq
Imports wfPPSGraphics.Helper


''' <summary>
''' The label canvas canEntryDesc holds the row names, canList holds the hour grid and the bars, and
''' canEntries is moved right by the label column width in mSetWidth.
''' </summary>
Public Class wfShowPPSOrder
    Inherits UserControl
    ''' <summary>
    ''' Carries the dialog type that selects the entry kind, and is passed to the translation, data
    ''' and detail calls.
    ''' </summary>
    Private moInfo As wfInfo
    ''' <summary>
    ''' Entries keyed "ID" plus the entry number; mShowDetail and mReOrgEntries look entries up and
    ''' remove them by that key.
    ''' </summary>
    Private moEntries As Collection
    ''' <summary>
    ''' Number of drawn rows; mShowEntryDesc turns it into the canvas height at 30 px per row.
    ''' </summary>
    Private mlGroupIDs As Integer
    ''' <summary>
    ''' Earliest start over all entries; its midnight is the grid origin, so every bar offset is
    ''' counted in minutes from that midnight.
    ''' </summary>
    Private mdtMinStart As Date
    Private mdtMaxEndDate As Date
    ''' <summary>
    ''' Zoom value from the slider, 1 to 1000; mdGetMinuteWidth divides it by 100 to get pixels per
    ''' minute, and 1 means fit the whole span to the visible width.
    ''' </summary>
    Private mdFactor As Double = 1
    ''' <summary>
    ''' Width of the label column; mShowEntryDesc resets it to 200 and widens it to the widest
    ''' label.
    ''' </summary>
    Private mdWidthEntryDesc As Double = 200
    ''' <summary>
    ''' Pixel width of the whole time span; mSetWidth stretches it to the window when the span is
    ''' narrower.
    ''' </summary>
    Private mdWidthEntrys As Double
    ''' <summary>
    ''' Translated terms; index 0 is the title of the detail popup.
    ''' </summary>
    Private msTerms() As String
    ''' <summary>
    ''' Number of collation requests not yet answered; gShow draws nothing while it is above zero.
    ''' </summary>
    Private mShowCount As Integer
    ''' <summary>
    ''' Running entry counter for gbSetEntries; it is never reset, so keys from later calls do not
    ''' collide with earlier ones.
    ''' </summary>
    Private lID As Integer

    Public Sub New(ByVal oInfo As wfInfo)
        MyBase.New()

        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.
        moInfo = oInfo

        ' Holds the untranslated popup title until the translation arrives, so mShowDetail has a
        ' title even if the answer never comes.
        ReDim msTerms(0)
        msTerms(0) = "Detailanzeige"
        Dim oDictionary As New Dictionary
        AddHandler oDictionary.gEvtDictionaryCompleted, AddressOf mHandlerDictionaryCompleted
        AddHandler oDictionary.gEvtDictionaryError, AddressOf mHandlerDictionaryError
        ' The translation answers through the two handlers above, which replace msTerms or swap
        ' the whole content for an error view.
        oDictionary.gTranslate(moInfo, msTerms)

        ' The zoom slider is built in the Loaded handler, once the conParam host from the markup
        ' is available.
        AddHandler Me.Loaded, AddressOf mHandlerLoaded

    End Sub

    'Seite vergrössert, verkleinert
    Public Sub gChangeSize(ByVal dHeight As Double, ByVal dWidth As Double)
        ' The canvases get 100 px less than the given height; for example 700 leaves 600 for
        ' canMain and the outer scroll viewer.
        dHeight = dHeight - 100

        canMain.Height = dHeight
        canMain.Width = dWidth
        canMain.UpdateLayout()

        myScrollViewer.Height = dHeight
        myScrollViewer.Width = dWidth
        myScrollViewer.UpdateLayout()

        ' The entry area is the width left after the label column; for example 1000 minus 200
        ' gives 800.
        canEntries.Width = canMain.Width - mdWidthEntryDesc
        canEntries.UpdateLayout()

        ' mSetWidth runs first so that mChangeInfo computes positions from the new widths, which
        ' the fit-to-width minute width relies on.
        mSetWidth()
        mChangeInfo()
    End Sub

    ''' <summary>
    ''' Sets up the zoom slider and turns on the scroll viewers for input once the control is in the
    ''' visual tree.
    ''' </summary>
    Private Sub mHandlerLoaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        mbInitParams()
        myScrollViewer.Visibility = Windows.Visibility.Visible
        myScrollViewer.IsHitTestVisible = True
        myScrollViewerEntries.IsHitTestVisible = True
    End Sub

    ''' <summary>
    ''' Only repositions the existing grid lines, bars and texts from their Tag minute values;
    ''' nothing is rebuilt.
    ''' </summary>
    Private Sub mHandlerSliderValueChanged(ByVal sender As Object, ByVal args As System.Windows.RoutedPropertyChangedEventArgs(Of Double))
        Dim sldResize As Slider

        sldResize = sender
        mdFactor = sldResize.Value

        mChangeInfo()
    End Sub

    ''' <summary>
    ''' Replaces the whole control content with the error view, so the timeline is no longer visible
    ''' after a translation failure.
    ''' </summary>
    Public Sub mHandlerDictionaryError(ByVal sMessage As String)
        Dim oShowError As New wfShowError

        oShowError.sErrMessage = "error:" & moInfo.sClientID & vbNewLine & sMessage
        Me.Content = oShowError
    End Sub

    ''' <summary>
    ''' Replaces the default term array; the popup title in mShowDetail is read from index 0.
    ''' </summary>
    Public Sub mHandlerDictionaryCompleted(ByVal asTerms As String())
        msTerms = asTerms
    End Sub

    ''' <summary>
    ''' Hover feedback: a bar or its bar text lifts the bar and highlights the matching row label,
    ''' and a row label highlights itself; mHandlerOnMouseLeave undoes each change.
    ''' </summary>
    Private Sub mHandlerOnMouseEnter(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim lTop As Integer
        Dim oRectangle As Rectangle
        Dim oText As TextBlock
        Dim sEntry() As String
        Dim sType As String

        If TypeOf (sender) Is Rectangle Then
            oRectangle = CType(sender, Rectangle)
            ' The top is read into an Integer; tops set in mShowEntries are whole numbers (row
            ' times 30 plus 15), so nothing is lost.
            lTop = oRectangle.GetValue(Canvas.TopProperty)

            ' Moving up 5 px while growing from 20 to 30 px high keeps the bar centred; the leave
            ' handler moves it back down 5 px and restores 20, so the two must stay paired.
            oRectangle.SetValue(Canvas.TopProperty, CDbl(lTop - 5))
            oRectangle.Height = 30

            ' TimeBlock tag parts: 0 type, 1 duration in minutes, 2 minute offset, 3 entry ID, 4
            ' style suffix. Index 3 finds the matching row label.
            sEntry = Split(oRectangle.Tag.ToString, "$;$")

            'Detailtext, wenn das Hauptelement über der Maus ist
            oText = CType(canEntryDesc.FindName("txtEntryText" & sEntry(3)), TextBlock)
            oText.TextDecorations = TextDecorations.Underline
            ' The style suffix from the tag picks the colour: Collation rows stay red, others turn
            ' orange while hovered.
            oText.Foreground = moGetBrushEntryDesc(True, sEntry(4))
        End If
        If TypeOf (sender) Is TextBlock Then
            oText = CType(sender, TextBlock)
            sEntry = Split(oText.Tag.ToString, "$;$")

            sType = sEntry(0)
            Select Case sType
                ' EntryText tag parts: 0 type, 1 entry ID, 2 style suffix.
                Case "EntryText"
                    oText.TextDecorations = TextDecorations.Underline
                    oText.Foreground = moGetBrushEntryDesc(True, sEntry(2))
                Case "BlockText"
                    lTop = oText.GetValue(Canvas.TopProperty)
                    'Hier wird das Hauptelement zu dieser Detailanzeige aufgerufen und unterstrichen
                    oText.TextDecorations = TextDecorations.Underline

                    ' BlockText tag parts: 0 type, 1 minute offset, 2 entry ID, 3 style suffix.
                    oText = CType(canEntryDesc.FindName("txtEntryText" & sEntry(2)), TextBlock)
                    oText.TextDecorations = TextDecorations.Underline
                    oText.Foreground = moGetBrushEntryDesc(True, sEntry(3))
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Undoes mHandlerOnMouseEnter for the same three element kinds, using the same tag positions.
    ''' </summary>
    Private Sub mHandlerOnMouseLeave(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim lTop As Integer
        Dim oRectangle As Rectangle
        Dim oText As TextBlock
        Dim sEntry() As String
        Dim sType As String

        'Entry
        If TypeOf (sender) Is Rectangle Then
            oRectangle = CType(sender, Rectangle)
            lTop = oRectangle.GetValue(Canvas.TopProperty)

            ' Reverses the 5 px lift and 30 px height from the enter handler.
            oRectangle.SetValue(Canvas.TopProperty, CDbl(lTop + 5))
            oRectangle.Height = 20

            sEntry = Split(oRectangle.Tag.ToString, "$;$")

            'Detailtext, wenn das Hauptelement über der Maus ist
            oText = CType(canEntryDesc.FindName("txtEntryText" & sEntry(3)), TextBlock)
            oText.TextDecorations = Nothing
            ' Passing False returns black for ordinary rows, while Collation rows keep their red.
            oText.Foreground = moGetBrushEntryDesc(False, sEntry(4))
        End If

        'Detail
        If TypeOf (sender) Is TextBlock Then
            oText = CType(sender, TextBlock)
            sEntry = Split(oText.Tag.ToString, "$;$")

            sType = sEntry(0)
            Select Case sType
                Case "EntryText"
                    oText.TextDecorations = Nothing
                    oText.Foreground = moGetBrushEntryDesc(False, sEntry(2))
                Case "BlockText"
                    lTop = oText.GetValue(Canvas.TopProperty)
                    'Hier wird das Hauptelement zu dieser Detailanzeige aufgerufen und unterstrichen
                    oText.TextDecorations = Nothing

                    oText = CType(canEntryDesc.FindName("txtEntryText" & sEntry(2)), TextBlock)
                    oText.TextDecorations = Nothing
                    oText.Foreground = moGetBrushEntryDesc(False, sEntry(3))
            End Select
        End If
    End Sub

    ''' <summary>
    ''' A bar or bar text opens the detail popup for its entry, and a row label scrolls the timeline
    ''' to its bar; errors are written to InfoText instead of being raised.
    ''' </summary>
    Private Sub mHandlerOnMouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim sEntry() As String
        Dim oRectangle As Rectangle
        Dim oText As TextBlock
        ' This local lID hides the class counter of the same name, so clicking never changes the
        ' counter used by gbSetEntries.
        Dim lID As Integer
        Dim sType As String
        Dim dPos As Double

        Try
            If TypeOf (sender) Is Rectangle Then
                oRectangle = CType(sender, Rectangle)

                sEntry = Split(oRectangle.Tag, "$;$")
                ' Tag index 3 of a TimeBlock is the entry number used as the collection key.
                lID = glCInt(sEntry(3))

                mShowDetail(lID)
            End If

            If TypeOf (sender) Is TextBlock Then
                oText = CType(sender, TextBlock)
                sEntry = Split(oText.Tag.ToString, "$;$")

                sType = sEntry(0)
                Select Case sType
                    Case "EntryText"
                        lID = glCInt(sEntry(1))
                        ' The bar text of the same entry is found by name; its Left is in pixels
                        ' at the current zoom.
                        oText = CType(canEntryDesc.FindName("txtBlockText" & lID), TextBlock)
                        dPos = oText.GetValue(Canvas.LeftProperty)
                        'Zum Balk navigieren
                        dPos = dPos - 200
                        If dPos > 0 Then
                            myScrollViewerEntries.ScrollToHorizontalOffset(dPos)
                        End If
                    Case "BlockText"
                        'Hier wird das Hauptelement zu dieser Detailanzeige aufgerufen
                        lID = glCInt(sEntry(2))
                        mShowDetail(lID)
                End Select
            End If
        Catch ex As Exception
            InfoText.Text &= vbNewLine & "mHandlerOnMouseDown Fehler:" & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Builds the zoom slider in code and puts it into the conParam window, wiring it to
    ''' mHandlerSliderValueChanged.
    ''' </summary>
    Private Function mbInitParams() As Boolean
        Dim oSize As New Slider

        oSize.Name = "sldSize"
        ' With mdGetMinuteWidth dividing by 100, this range gives 0.01 to 10 px per minute; the
        ' minimum 1 is the fit-to-width mode.
        oSize.Minimum = 1
        oSize.Maximum = 1000
        oSize.LargeChange = 1
        oSize.Orientation = System.Windows.Controls.Orientation.Horizontal
        oSize.Width = 100
        oSize.IsHitTestVisible = True
        oSize.IsEnabled = True
        ' Starts at the current factor, 1 by default, so the first view shows the whole span
        ' fitted to the width.
        oSize.Value = mdFactor
        AddHandler oSize.ValueChanged, AddressOf mHandlerSliderValueChanged
        Me.conParam.WindowContent = oSize
        Me.conParam.bHasCloseButton = False
        Me.conParam.sWindowTitle = "Zoom"
        Me.conParam.HorizontalAlignment = System.Windows.HorizontalAlignment.Right
        Me.conParam.VerticalContentAlignment = VerticalAlignment.Top
        Me.conParam.IsHitTestVisible = True
        Me.myScrollViewer.IsEnabled = True

    End Function

    ''' <summary>
    ''' A full load: clears earlier entries and the time range before parsing.
    ''' </summary>
    Public Function gbSetEntries(ByVal sXML As String) As Boolean
        Return gbSetEntries(sXML, False)
    End Function

    ''' <summary>
    ''' Parses one XML answer into entry objects, adds them to moEntries and widens the earliest
    ''' start and latest end; with bSub True the rows are appended to the current set and the row
    ''' count is left as it is.
    ''' </summary>
    Public Function gbSetEntries(ByVal sXML As String, ByVal bSub As Boolean) As Boolean
        Dim lEntries As Integer
        Dim oEntries As XDocument
        Dim oRows As List(Of XNode)
        Dim oRow As XElement
        Dim oCols As List(Of XNode)
        Dim oCol As XElement
        Dim oOrderEntry As wfOrderEntryDetail
        Dim dtTemp As Date
        Dim oResourceEntry As wfResourceEntryDetail
        Dim oOrdersEntry As wfOrdersEntryDetail
        Dim oResourcesEntry As wfResourcesEntryDetail
        Dim sType As String
        Dim lResourceID As Integer
        Dim lGroupID As Integer

        ' Only a full load resets the collection and the range; an appended answer can only extend
        ' the range.
        If bSub = False Then
            moEntries = New Collection
            mdtMinStart = Nothing
            mdtMaxEndDate = Nothing
        End If

        ' Malformed XML raises from Parse to the caller; gShowData catches it and reports it
        ' through gShowError.
        oEntries = XDocument.Parse(sXML)

        ' The document's root is walked first, and each child of the root is one entry whose child
        ' elements hold the fields.
        For Each oRow In oEntries.Nodes
            For Each oCol In oRow.Nodes
                'Zähler starten für die ID
                lID += 1
                sType = moInfo.sDialogType
                Select Case sType
                    Case "PPSGraphicPPSOrder"
                        oOrderEntry = New wfOrderEntryDetail
                        oOrderEntry.lEntryID = lID
                        ' Element returns Nothing for a missing child, so a row without one of
                        ' these fields raises here and the rest of the answer is not parsed.
                        oOrderEntry.sDuration = oCol.Element("Duration").Value.ToString
                        oOrderEntry.dtStart = gdtCDate(oCol.Element("StartDate").Value.ToString)
                        oOrderEntry.dtEnd = gdtCDate(oCol.Element("EndDate").Value.ToString)
                        oOrderEntry.lWorkprocessid = glCInt(oCol.Element("Workprocessid").Value.ToString)
                        oOrderEntry.lTimeTypeID = glCInt(oCol.Element("TimeTypeID").Value.ToString)
                        oOrderEntry.sTimeDesc = oCol.Element("TimeDesc").Value.ToString
                        oOrderEntry.sName1 = oCol.Element("Name1").Value.ToString
                        oOrderEntry.sPPSOrderNumber = oCol.Element("PPSOrderNumber").Value.ToString
                        oOrderEntry.sDescriptionText = oCol.Element("DescriptionText").Value.ToString

                        oOrderEntry.lResourceID = glCInt(oCol.Element("ResourceID").Value.ToString)
                        oOrderEntry.sResourceDesc = oCol.Element("ResourceDesc").Value.ToString
                        oOrderEntry.lPlanningID = glCInt(oCol.Element("PlanningID").Value.ToString)
                        oOrderEntry.lCountCollations = glCInt(oCol.Element("CountCollations").Value.ToString)
                        ' ShowID is optional; when it is missing the entry keeps its default,
                        ' which the drawing treats as an ordinary row.
                        Try
                            oOrderEntry.lShowID = glCInt(oCol.Element("ShowID").Value.ToString)
                        Catch ex As Exception
                            'Mach nix
                        End Try

                        ' Each row with collations starts an asynchronous request and raises
                        ' mShowCount, so gShow waits until every answer has come back.
                        If oOrderEntry.lCountCollations > 0 Then
                            mShowCount += 1
                            mbGetCollation(oOrderEntry.lResourceID, oOrderEntry.dtStart, oOrderEntry.dtEnd, oOrderEntry.lPlanningID, oOrderEntry.lEntryID)
                        End If

                        'Das Ende darf nicht frühen sein als der Start
                        If oOrderEntry.dtStart > oOrderEntry.dtEnd Then
                            dtTemp = oOrderEntry.dtStart
                            oOrderEntry.dtStart = oOrderEntry.dtEnd
                            oOrderEntry.dtEnd = dtTemp
                        End If

                        'Negative Zeitabweichungen entfernen
                        If glCInt(oOrderEntry.sDuration) < 0 Then
                            oOrderEntry.sDuration = gsCStr(-1 * glCInt(oOrderEntry.sDuration))
                        End If

                        'Collection aufbauen
                        moEntries.Add(oOrderEntry, "ID" & lID, -1, -1)

                        'Das Minimum Start
                        If mdtMinStart > oOrderEntry.dtStart Or mdtMinStart = Nothing Then
                            mdtMinStart = oOrderEntry.dtStart
                        End If

                        'Das Maximum Ende
                        If mdtMaxEndDate < oOrderEntry.dtEnd Or mdtMaxEndDate = Nothing Then
                            mdtMaxEndDate = oOrderEntry.dtEnd
                        End If
                    ' Same fields and corrections as the order kind, without resource, planning or
                    ' collation data.
                    Case "PPSGraphicResource"
                        oResourceEntry = New wfResourceEntryDetail
                        oResourceEntry.lEntryID = lID
                        oResourceEntry.sDuration = oCol.Element("Duration").Value.ToString
                        oResourceEntry.dtStart = gdtCDate(oCol.Element("StartDate").Value.ToString)
                        oResourceEntry.dtEnd = gdtCDate(oCol.Element("EndDate").Value.ToString)
                        oResourceEntry.lWorkprocessid = glCInt(oCol.Element("Workprocessid").Value)
                        oResourceEntry.lTimeTypeID = glCInt(oCol.Element("TimeTypeID").Value)
                        oResourceEntry.sTimeDesc = oCol.Element("TimeDesc").Value.ToString
                        oResourceEntry.sName1 = oCol.Element("Name1").Value.ToString
                        oResourceEntry.sPPSOrderNumber = oCol.Element("PPSOrderNumber").Value.ToString
                        oResourceEntry.sDescriptionText = oCol.Element("DescriptionText").Value.ToString

                        'Das Ende darf nicht frühen sein als der Start
                        If oResourceEntry.dtStart > oResourceEntry.dtEnd Then
                            dtTemp = oResourceEntry.dtStart
                            oResourceEntry.dtStart = oResourceEntry.dtEnd
                            oResourceEntry.dtEnd = dtTemp
                        End If

                        'Negative Zeitabweichungen entfernen
                        If glCInt(oResourceEntry.sDuration) < 0 Then
                            oResourceEntry.sDuration = gsCStr(-1 * glCInt(oResourceEntry.sDuration))
                        End If

                        'Collection aufbauen
                        moEntries.Add(oResourceEntry, "ID" & lID, -1, -1)

                        'Das Minimum Start
                        If mdtMinStart > oResourceEntry.dtStart Or mdtMinStart = Nothing Then
                            mdtMinStart = oResourceEntry.dtStart
                        End If

                        'Das Maximum Ende
                        If mdtMaxEndDate < oResourceEntry.dtEnd Or mdtMaxEndDate = Nothing Then
                            mdtMaxEndDate = oResourceEntry.dtEnd
                        End If
                    ' No Duration is read for this kind; the bar width comes from the entry's
                    ' lDurationMinutes.
                    Case "PPSGraphicPPSOrders"
                        oOrdersEntry = New wfOrdersEntryDetail
                        oOrdersEntry.lEntryID = lID
                        oOrdersEntry.dtStart = gdtCDate(oCol.Element("StartDate").Value.ToString)
                        oOrdersEntry.dtEnd = gdtCDate(oCol.Element("EndDate").Value.ToString)
                        oOrdersEntry.sPPSOrderNumber = oCol.Element("PPSOrderNumber").Value.ToString
                        oOrdersEntry.sDescriptionText = oCol.Element("DescriptionText").Value.ToString
                        oOrdersEntry.lPPSOrderID = glCInt(oCol.Element("PPSOrderID").Value.ToString)

                        'Das Ende darf nicht frühen sein als der Start
                        If oOrdersEntry.dtStart > oOrdersEntry.dtEnd Then
                            dtTemp = oOrdersEntry.dtStart
                            oOrdersEntry.dtStart = oOrdersEntry.dtEnd
                            oOrdersEntry.dtEnd = dtTemp
                        End If

                        'Collection aufbauen
                        moEntries.Add(oOrdersEntry, "ID" & lID, -1, -1)

                        'Das Minimum Start
                        If mdtMinStart > oOrdersEntry.dtStart Or mdtMinStart = Nothing Then
                            mdtMinStart = oOrdersEntry.dtStart
                        End If

                        'Das Maximum Ende
                        If mdtMaxEndDate < oOrdersEntry.dtEnd Or mdtMaxEndDate = Nothing Then
                            mdtMaxEndDate = oOrdersEntry.dtEnd
                        End If
                    ' Adds resource data and groups consecutive rows of one resource onto a shared
                    ' drawing row.
                    Case "PPSGraphicResources"
                        oResourcesEntry = New wfResourcesEntryDetail
                        oResourcesEntry.lEntryID = lID
                        oResourcesEntry.dtStart = gdtCDate(oCol.Element("StartDate").Value.ToString)
                        oResourcesEntry.dtEnd = gdtCDate(oCol.Element("EndDate").Value.ToString)
                        oResourcesEntry.sDuration = oCol.Element("Duration").Value.ToString
                        oResourcesEntry.lWorkprocessid = glCInt(oCol.Element("Workprocessid").Value)
                        oResourcesEntry.lTimeTypeID = glCInt(oCol.Element("TimeTypeID").Value)
                        oResourcesEntry.sTimeDesc = oCol.Element("TimeDesc").Value.ToString
                        oResourcesEntry.sName1 = oCol.Element("Name1").Value.ToString
                        oResourcesEntry.sPPSOrderNumber = oCol.Element("PPSOrderNumber").Value.ToString
                        oResourcesEntry.sDescriptionText = oCol.Element("DescriptionText").Value.ToString

                        oResourcesEntry.lResourceID = glCInt(oCol.Element("ResourceID").Value)
                        oResourcesEntry.sResourceDesc = oCol.Element("ResourceDesc").Value
                        'Zeilengruppen zusammen fassen
                        If lResourceID <> oResourcesEntry.lResourceID Then
                            lGroupID += 1
                        End If
                        oResourcesEntry.lEntryGroupID = lGroupID
                        'Das Ende darf nicht frühen sein als der Start
                        If oResourcesEntry.dtStart > oResourcesEntry.dtEnd Then
                            dtTemp = oResourcesEntry.dtStart
                            oResourcesEntry.dtStart = oResourcesEntry.dtEnd
                            oResourcesEntry.dtEnd = dtTemp
                        End If

                        'Collection aufbauen
                        moEntries.Add(oResourcesEntry, "ID" & lID, -1, -1)

                        'Das Minimum Start
                        If mdtMinStart > oResourcesEntry.dtStart Or mdtMinStart = Nothing Then
                            mdtMinStart = oResourcesEntry.dtStart
                        End If

                        'Das Maximum Ende
                        If mdtMaxEndDate < oResourcesEntry.dtEnd Or mdtMaxEndDate = Nothing Then
                            mdtMaxEndDate = oResourcesEntry.dtEnd
                        End If
                        ' Remembered for the grouping comparison of the next row.
                        lResourceID = oResourcesEntry.lResourceID
                End Select
            Next
        Next

        ' After a full load the row count is the number of groups when grouping was used,
        ' otherwise the entry counter; appended answers leave it unchanged.
        If bSub = False Then
            If lGroupID <> 0 Then
                mlGroupIDs = lGroupID
            Else
                mlGroupIDs = lID
            End If
        End If

    End Function

    ''' <summary>
    ''' Builds the whole drawing once no collation request is outstanding; any exception is appended
    ''' to InfoText.
    ''' </summary>
    Public Sub gShow()
        Try
            'Nur der letzte Aufruf darf zeichnen
            'nach dem zusenden der daten
            If mShowCount > 0 Then
                Exit Sub
            End If

            ' The order matters: entries are renumbered before any element name is built from
            ' their number, the labels fix the label column width before mSetWidth uses it, and
            ' mSetWidth sets canEntries.Width, which mShowTime uses for its minimum line count.
            mReOrgEntries()
            mShowEntryDesc()
            mSetWidth()
            mShowTime()
            'Die Canvas für die Einträge Hauptanzeige
            mShowEntries()

            ' Applies the current zoom and hides crowded grid lines and labels, which the build
            ' steps above do not do.
            mChangeInfo()

        Catch ex As Exception
            InfoText.Text &= vbNewLine & "Fehler:" & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Draws one grey vertical line and one label per hour into canList, starting at midnight of
    ''' the earliest start day.
    ''' </summary>
    Private Sub mShowTime()
        'Einträge
        '30 Minuten sollen im Fenster sichtbar sein für eine Stunde
        '0 bis 12 Uhr: 20 * 30 Minuten
        'Tageszahl * 20 Stunden * 30 Minuten
        'In der Tageszeit soll zwischen Start/Endzeit 12 Stunden oder kleiner, die Tagsüber angezeigt
        'und Nachts verjüngt je 2 Stunden - 1 Stunde anzeige/ 1 Stunde translation,
        'in 4 worden 12 Stunden angezeigt
        '
        Dim bDay As Boolean
        Dim lMinuteWidth As Double

        ' Lines are placed at hour times 60 minutes times this width; mChangeInfo moves them again
        ' later at each zoom change.
        lMinuteWidth = mdGetMinuteWidth()

        Dim lCntHours As Long
        Dim lHour As Long
        Dim dtTime As Date
        Dim dtTemp As Date
        Dim oRectangle As Rectangle
        Dim oText As TextBlock

        'Zeit
        lCntHours = DateDiff(DateInterval.Hour, mdtMinStart.Date, mdtMaxEndDate.Date.AddDays(+1))
        ' The line count is the hour span, but at least one line per 60 px of the
        ' entries area, so the grid fills the visible width. Example: a 1200 px wide area gives at
        ' least 20.
        If lCntHours < (canEntries.Width / 60) Then
            lCntHours = canEntries.Width / 60
        End If

        ' The loop is inclusive, so it draws lCntHours plus one lines, the last one closing the
        ' span.
        For lHour = 0 To lCntHours
            Try
                dtTime = mdtMinStart.Date.AddHours(lHour)
                dtTemp = mdtMinStart.Date
                dtTemp = dtTemp.AddHours(lHour)
                ' True only on whole days, that is at hours 0, 24, 48 and so on, which get the
                ' full date label.
                If dtTime = dtTemp.Date Then
                    bDay = True
                Else
                    bDay = False
                End If

                oRectangle = New Rectangle
                oRectangle.Height = canEntryDesc.Height
                oRectangle.Width = 1
                oRectangle.Fill = New SolidColorBrush(Color.FromArgb(255, 150, 150, 150))
                oRectangle.StrokeThickness = 0
                oRectangle.SetValue(Canvas.TopProperty, CDbl(15))
                oRectangle.SetValue(Canvas.LeftProperty, CDbl(lHour * 60 * lMinuteWidth))
                ' Tag parts: 0 type, 1 hour number, 2 day flag; mChangeInfo treats a flag of -1 as
                ' a midnight line that is always kept.
                oRectangle.Tag = "TimeLine$;$" & lHour & "$;$" & glCInt(bDay)
                canList.Children.Add(oRectangle)


                oText = New TextBlock
                If bDay = True Then
                    ' Midnight lines show the full date and time in the top text row at 0; other
                    ' hours show only the time in the row below.
                    oText.Text = mdtMinStart.Date.AddHours(lHour)
                    oText.SetValue(Canvas.TopProperty, CDbl(0))
                Else
                    ' Pads the hour to two digits, for example 7 becomes "07:00".
                    oText.Text = Right("00" & mdtMinStart.Date.AddHours(lHour).TimeOfDay.Hours, 2) & ":00"
                    oText.SetValue(Canvas.TopProperty, CDbl(15))
                End If
                oText.HorizontalAlignment = HorizontalAlignment.Center
                oText.SetValue(Canvas.LeftProperty, CDbl(lHour * 60 * lMinuteWidth))
                oText.Tag = "TimeText$;$" & lHour & "$;$" & glCInt(bDay)
                canList.Children.Add(oText)
            Catch ex As Exception
            End Try
        Next

        canList.UpdateLayout()

    End Sub

    ''' <summary>
    ''' Draws one bar and one caption per entry into canList, placed by row and by minutes since the
    ''' grid origin, and wires the hover and click handlers to both.
    ''' </summary>
    Private Sub mShowEntries()
        Dim lEntry As Object
        Dim oRectangle As Rectangle
        Dim oTextBlock As TextBlock
        Dim dDuration As Double
        Dim dtStart As Date
        Dim lEntryID As Double
        Dim lEntryGroupID As Double
        Dim sText As String
        Dim oOrderEntry As wfOrderEntryDetail
        Dim oResourceEntry As wfResourceEntryDetail
        Dim oOrdersEntry As wfOrdersEntryDetail
        Dim oResourcesEntry As wfResourcesEntryDetail
        Dim sType As String
        Dim lMinuteWidth As Double
        Dim sFormat As String

        Try
            'Der Faktor
            lMinuteWidth = mdGetMinuteWidth()

            'Die Höhe des Zeichenbereiches Hauptanzeige
            canList.Height = moEntries.Count * 30 + 25

            myScrollViewer.Height = canMain.Height
            Try
                For Each lEntry In moEntries
                    Try
                        sFormat = ""
                        sType = moInfo.sDialogType
                        Select Case sType
                            Case "PPSGraphicPPSOrder"
                                oOrderEntry = lEntry
                                dDuration = oOrderEntry.lDurationMinutes
                                lEntryID = oOrderEntry.lEntryID
                                lEntryGroupID = lEntryID
                                dtStart = oOrderEntry.dtStart

                                sText = oOrderEntry.sTimeDesc
                                ' A non-zero ShowID marks a collation row, which takes the
                                ' "mfTimeEntryCollation" style and red label colour.
                                If oOrderEntry.lShowID = 0 Then
                                    sFormat = ""
                                Else
                                    sFormat = "Collation"
                                End If
                            Case "PPSGraphicResource"
                                oResourceEntry = lEntry
                                dDuration = oResourceEntry.lDurationMinutes
                                lEntryID = oResourceEntry.lEntryID
                                lEntryGroupID = lEntryID
                                dtStart = oResourceEntry.dtStart

                                sText = oResourceEntry.sTimeDesc
                            Case "PPSGraphicPPSOrders"
                                oOrdersEntry = lEntry
                                lEntryID = oOrdersEntry.lEntryID
                                lEntryGroupID = lEntryID
                                dDuration = oOrdersEntry.lDurationMinutes
                                dtStart = oOrdersEntry.dtStart

                                sText = oOrdersEntry.sPPSOrderNumber
                            Case "PPSGraphicResources"
                                oResourcesEntry = lEntry
                                lEntryID = oResourcesEntry.lEntryID
                                ' Only this kind uses the group as the row, so several bars of one
                                ' resource share a line; the other kinds use the entry number as
                                ' their row.
                                lEntryGroupID = oResourcesEntry.lEntryGroupID
                                dDuration = oResourcesEntry.lDurationMinutes
                                dtStart = oResourcesEntry.dtStart

                                sText = oResourcesEntry.sPPSOrderNumber

                        End Select
                        'Damit die Rahmen gliech gross sind, Höhe einstellen
                        oRectangle = New Rectangle
                        oRectangle.Height = 20
                        ' For example 90 minutes at 0.5 px per minute gives a bar 45 px wide.
                        oRectangle.Width = dDuration * lMinuteWidth
                        oRectangle.Style = Application.Current.Resources("mfTimeEntry" & sFormat)
                        oRectangle.StrokeThickness = 1
                        oRectangle.Stroke = New SolidColorBrush(Colors.Gray)

                        ' Each row is 30 px high and the first 15 px are left above it, so row 1
                        ' starts at 45 and row 2 at 75.
                        oRectangle.SetValue(Canvas.TopProperty, (lEntryGroupID * 30) + 15)
                        ' For example a start at 06:30 on the first day is 390 minutes after the
                        ' origin, so at 0.5 px per minute the bar starts at 195 px.
                        oRectangle.SetValue(Canvas.LeftProperty, DateDiff(DateInterval.Minute, mdtMinStart.Date, dtStart) * lMinuteWidth)
                        ' Duration and offset are kept in minutes, not pixels, so mChangeInfo can
                        ' rescale the bar at any zoom.
                        oRectangle.Tag = "TimeBlock$;$" & dDuration & "$;$" & DateDiff(DateInterval.Minute, mdtMinStart.Date, dtStart) & "$;$" & lEntryID & "$;$" & sFormat
                        oRectangle.Visibility = Windows.Visibility.Visible
                        AddHandler oRectangle.MouseEnter, AddressOf mHandlerOnMouseEnter
                        AddHandler oRectangle.MouseLeave, AddressOf mHandlerOnMouseLeave
                        AddHandler oRectangle.MouseLeftButtonDown, AddressOf mHandlerOnMouseDown
                        canList.Children.Add(oRectangle)

                        'Die Beschreibung
                        oTextBlock = New TextBlock
                        ' The name lets a click on the row label find this caption and scroll to
                        ' it.
                        oTextBlock.Name = "txtBlockText" & lEntryID
                        oTextBlock.Text = sText
                        oTextBlock.HorizontalAlignment = HorizontalAlignment.Center
                        ' The caption sits 2 px below the bar top and 5 px right of its start.
                        oTextBlock.SetValue(Canvas.TopProperty, CDbl((lEntryGroupID * 30) + 2 + 15))
                        oTextBlock.SetValue(Canvas.LeftProperty, CDbl(DateDiff(DateInterval.Minute, mdtMinStart.Date, dtStart) * lMinuteWidth + 5))
                        oTextBlock.IsHitTestVisible = True
                        oTextBlock.Tag = "BlockText$;$" & DateDiff(DateInterval.Minute, mdtMinStart.Date, dtStart) & "$;$" & lEntryID & "$;$" & sFormat
                        AddHandler oTextBlock.MouseEnter, AddressOf mHandlerOnMouseEnter
                        AddHandler oTextBlock.MouseLeave, AddressOf mHandlerOnMouseLeave
                        AddHandler oTextBlock.MouseLeftButtonDown, AddressOf mHandlerOnMouseDown
                        canList.Children.Add(oTextBlock)
                    Catch ex As Exception
                    End Try
                Next
            Catch ex As Exception
                'erledigt sein
            End Try
        Catch ex As Exception
            InfoText.Text &= vbNewLine & "mShowEntries Fehler:" & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the label column: one text per entry, hiding repeats within a group, and sizes all
    ''' vertical areas from the row count.
    ''' </summary>
    Private Sub mShowEntryDesc()
        Dim lEntry As Object
        Dim oTextBlock As TextBlock
        Dim sText As String
        Dim sCollationText As String = ""
        Dim sStyle As String = "TxbFmtStandard"
        Dim oOrderEntry As wfOrderEntryDetail
        Dim oResourceEntry As wfResourceEntryDetail
        Dim oOrdersEntry As wfOrdersEntryDetail
        Dim oResourcesEntry As wfResourcesEntryDetail
        Dim sType As String
        Dim lEntryGroupID As Double
        Dim lEntryID As Double
        Dim lOldGroupID As Double

        'Einträge
        Try
            canEntryDesc.Children.Clear()
            '30 Pixel x Anzahl der Einträge/Zeilen
            canScroll.Height = mlGroupIDs * 30 + 25

            'min. Liste Höhe aufzeichnung
            If canScroll.Height < 50 Then
                canScroll.Height = 50
            End If
            canScroll.Height = canScroll.Height + 50

            canEntryDesc.Height = canScroll.Height
            canEntries.Height = canScroll.Height
            myScrollViewerEntries.Height = canScroll.Height
            canList.Height = canScroll.Height

            ' Starts again at 200 so a narrower data set can shrink the column that an earlier,
            ' wider one grew.
            mdWidthEntryDesc = 200
            Try
                For Each lEntry In moEntries
                    sText = ""
                    lEntryID = 0
                    sType = moInfo.sDialogType
                    Select Case sType
                        Case "PPSGraphicPPSOrder"
                            oOrderEntry = lEntry
                            lEntryID = oOrderEntry.lEntryID
                            lEntryGroupID = lEntryID
                            'Collation in der Leiste anzeigen
                            If oOrderEntry.lShowID <> 0 Then
                                sText = oOrderEntry.sPPSOrderNumber & " " & oOrderEntry.sName1
                                If oOrderEntry.sPPSOrderNumber = "" Then
                                    sText = oOrderEntry.sDescriptionText
                                End If
                                sCollationText = "Collation"
                            Else
                                sText = oOrderEntry.sName1
                                If sText = "" Then
                                    sText = oOrderEntry.sDescriptionText
                                End If
                                sCollationText = ""
                            End If

                            ' The resource is appended in brackets when present, for example "Name
                            ' (Resource)".
                            If oOrderEntry.sResourceDesc <> "" Then
                                sText = sText & " (" & oOrderEntry.sResourceDesc & ")"
                            End If
                        Case "PPSGraphicResource"
                            oResourceEntry = lEntry
                            sText = oResourceEntry.sName1
                            lEntryID = oResourceEntry.lEntryID
                            lEntryGroupID = lEntryID
                        Case "PPSGraphicPPSOrders"
                            oOrdersEntry = lEntry
                            sText = oOrdersEntry.sPPSOrderNumber & " " & oOrdersEntry.sDescriptionText
                            lEntryID = oOrdersEntry.lEntryID
                            lEntryGroupID = lEntryID
                        Case "PPSGraphicResources"
                            oResourcesEntry = lEntry
                            sText = oResourcesEntry.sResourceDesc
                            lEntryID = oResourcesEntry.lEntryID
                            lEntryGroupID = oResourcesEntry.lEntryGroupID
                    End Select

                    oTextBlock = New TextBlock
                    ' This name is what the hover handlers look up to highlight the label for a
                    ' bar.
                    oTextBlock.Name = "txtEntryText" & lEntryID
                    oTextBlock.Text = sText
                    oTextBlock.HorizontalAlignment = HorizontalAlignment.Left
                    oTextBlock.SetValue(Canvas.TopProperty, CDbl((lEntryGroupID * 30) + 2 + 15))
                    oTextBlock.SetValue(Canvas.LeftProperty, CDbl(0))
                    oTextBlock.IsHitTestVisible = True
                    ' Tag parts: 0 type, 1 entry number, 2 style suffix, read by the mouse
                    ' handlers.
                    oTextBlock.Tag = "EntryText$;$" & lEntryID & "$;$" & sCollationText
                    ' The suffix picks "TxbFmtStandard" or "TxbFmtStandardCollation" from the
                    ' application resources.
                    oTextBlock.Style = Application.Current.Resources(sStyle & sCollationText)

                    ' A label whose group equals the previous row's group is collapsed, so each
                    ' run of grouped rows shows one label.
                    If lEntryGroupID = lOldGroupID Then
                        oTextBlock.Visibility = Windows.Visibility.Collapsed
                    End If
                    lOldGroupID = lEntryGroupID

                    AddHandler oTextBlock.MouseEnter, AddressOf mHandlerOnMouseEnter
                    AddHandler oTextBlock.MouseLeave, AddressOf mHandlerOnMouseLeave
                    AddHandler oTextBlock.MouseLeftButtonDown, AddressOf mHandlerOnMouseDown
                    ' The label column grows to fit the widest label, never below the 200 set
                    ' above.
                    oTextBlock.UpdateLayout()
                    If mdWidthEntryDesc < oTextBlock.ActualWidth Then
                        mdWidthEntryDesc = oTextBlock.ActualWidth
                    End If

                    canEntryDesc.Children.Add(oTextBlock)
                Next
            Finally
            End Try
        Catch ex As Exception
            ' The message names the last entry number reached, to locate the row that failed.
            InfoText.Text &= vbNewLine & "mShowEntryDesc Fehler:" & ex.Message & "ID" & lEntryID
        End Try
    End Sub

    ''' <summary>
    ''' Returns pixels per minute for the current zoom and also updates mdWidthEntrys.
    ''' </summary>
    Private Function mdGetMinuteWidth() As Double
        Dim lMinuteWidth As Double

        ' Guards against a zero factor, which would draw every element at zero width.
        If mdFactor = 0 Then
            mdFactor = 1
        End If
        ' For example a factor of 150 gives 1.5 px per minute, so an hour is 90 px.
        lMinuteWidth = mdFactor / 100

        'Total Wdith der Minute
        mdWidthEntrys = DateDiff(DateInterval.Hour, mdtMinStart.Date, mdtMaxEndDate.Date.AddDays(+1)) * lMinuteWidth
        mdWidthEntrys = mdWidthEntrys - mdWidthEntryDesc - 20

        If mdFactor = 1 Then
            ' At factor 1 the whole span is fitted to the visible width instead. The span runs
            ' from the first start day to the day after the last end day, so it is a whole number
            ' of days. Example: two days is 2880 minutes, and an ActualWidth of 2880 gives 1.
            lMinuteWidth = canEntries.ActualWidth / DateDiff(DateInterval.Minute, mdtMinStart.Date, mdtMaxEndDate.Date.AddDays(+1))

            'Schönheitsfehler beheben
            mdWidthEntrys = mdWidthEntrys - 20
        End If

        Return lMinuteWidth
    End Function

    ''' <summary>
    ''' Repositions and resizes every grid line, hour label, bar and caption in canList for the
    ''' current zoom, and thins out grid lines and labels that would be too close; errors are
    ''' ignored.
    ''' </summary>
    Private Sub mChangeInfo()
        Dim lMinuteWidth As Double
        Dim oModul As Rectangle
        Dim oText As TextBlock
        Dim sInfo() As String
        Dim dLeft As Double
        Dim dTop As Double
        Dim oTempObjs As IEnumerable(Of Rectangle)
        Dim oTempObjsText As IEnumerable(Of TextBlock)

        lMinuteWidth = mdGetMinuteWidth()
        ' Widths are set before positions are computed, so the label column and entry area match
        ' the zoom.
        mSetWidth()

        Try
            oTempObjs = canList.Children.OfType(Of Rectangle)()

            For Each oModul In oTempObjs
                sInfo = Split(oModul.Tag, "$;$")

                ' dLeft holds the position of the last shown line plus 50 px; an hour line closer
                ' than that is hidden, while midnight lines are always shown; for example at 0.5
                ' px per minute lines fall 30 px apart, so hours 0, 2, 4 stay and 1, 3 are hidden.
                If sInfo(0) = "TimeLine" Then
                    'Checkeck Breite
                    If dLeft > (CDbl(sInfo(1)) * 60 * lMinuteWidth) And sInfo(2) <> "-1" Then
                        oModul.Visibility = Windows.Visibility.Collapsed
                    Else
                        dLeft = (CDbl(sInfo(1)) * 60 * lMinuteWidth) + 50
                        oModul.Visibility = Windows.Visibility.Visible
                    End If
                    oModul.SetValue(Canvas.LeftProperty, CDbl(CDbl(sInfo(1)) * 60 * lMinuteWidth))

                    oModul.UpdateLayout()
                End If
                If sInfo(0) = "TimeBlock" Then
                    ' Width and left come from the minutes in the tag: index 1 duration, index 2
                    ' offset.
                    oModul.Width = CDbl(sInfo(1)) * lMinuteWidth
                    oModul.SetValue(Canvas.LeftProperty, CDbl(CDbl(sInfo(2)) * lMinuteWidth))
                    oModul.UpdateLayout()
                End If
            Next

            ' The label pass starts its spacing check from zero again, independent of the line
            ' pass.
            dLeft = 0
            oTempObjsText = canList.Children.OfType(Of TextBlock)()
            For Each oText In oTempObjsText
                sInfo = Split(oText.Tag, "$;$")

                If sInfo(0) = "TimeText" Then
                    'Checkeck Breite
                    If dLeft > (CDbl(sInfo(1)) * 60 * lMinuteWidth) And sInfo(2) <> "-1" Then
                        oText.Visibility = Windows.Visibility.Collapsed
                    Else
                        If sInfo(2) = "-1" Then
                            ' Midnight labels keep at least 80 px between each other besides the
                            ' hour 0 label; for example at 0.01 px per minute a day is 14.4 px, so
                            ' only every sixth day's label is shown.
                            If (CDbl(sInfo(1)) * 60 * lMinuteWidth) > (dTop + 80) Or CDbl(sInfo(1)) = 0 Then
                                oText.Visibility = Windows.Visibility.Visible
                                dTop = CDbl(sInfo(1)) * 60 * lMinuteWidth
                            Else
                                oText.Visibility = Windows.Visibility.Collapsed
                            End If
                        Else
                            oText.Visibility = Windows.Visibility.Visible
                        End If
                        ' Every kept or midnight label moves the 50 px spacing mark, so hour
                        ' labels just after a midnight are hidden.
                        dLeft = (CDbl(sInfo(1)) * 60 * lMinuteWidth) + 50
                    End If
                    oText.SetValue(Canvas.LeftProperty, CDbl(CDbl(sInfo(1)) * 60 * lMinuteWidth))

                    oText.UpdateLayout()
                End If
                If sInfo(0) = "BlockText" Then
                    ' Captions keep their 5 px gap from the bar start at every zoom.
                    oText.SetValue(Canvas.LeftProperty, CDbl(CDbl(sInfo(1)) * lMinuteWidth + 5))

                    oText.UpdateLayout()
                End If
            Next
            canList.UpdateLayout()
        Catch ex As Exception
            ' do nothing
        End Try
    End Sub

    ''' <summary>
    ''' Sets the widths of the scroll area, label column and entry canvases from the time span and
    ''' the current window width.
    ''' </summary>
    Private Sub mSetWidth()
        Dim lMinuteWidth As Double
        Dim dWidth As Double

        Try
            lMinuteWidth = mdGetMinuteWidth()

            dWidth = canMain.Width

            'Breite des Scroll
            mdWidthEntrys = DateDiff(DateInterval.Minute, mdtMinStart.Date, mdtMaxEndDate.Date.AddDays(+1)) * lMinuteWidth
            'wenn Scroll < Fenster Breite, dann maximieren auf Fensterbreite
            If (mdWidthEntrys + mdWidthEntryDesc) < canMain.Width Then
                mdWidthEntrys = canMain.Width - mdWidthEntryDesc
            End If
            ' The entry area starts right after the label column, so the column width decides
            ' where the time grid begins.
            canEntries.SetValue(Canvas.LeftProperty, mdWidthEntryDesc)

            myScrollViewer.Width = canMain.Width
            'canvas Svroll Breite mindestens mit Width auf width setzen
            canScroll.Width = dWidth
            canEntryDesc.Width = mdWidthEntryDesc
            ' The entry scroll viewer gets what the label column and 30 px leave of the window.
            myScrollViewerEntries.Width = dWidth - mdWidthEntryDesc - 30

            canEntries.Width = dWidth - mdWidthEntryDesc
            ' The drawing canvas is 50 px narrower than the computed span width.
            canList.Width = mdWidthEntrys - 20 - 30
        Catch ex As Exception
            InfoText.Text &= vbNewLine & "mSetWidth:" & ex.Message

        End Try
    End Sub

    ''' <summary>
    ''' Shows a popup with the detail view that matches the dialog type for the entry with this
    ''' number; an unknown dialog type does nothing.
    ''' </summary>
    Public Sub mShowDetail(ByVal lEntryID As Integer)
        Dim oPPSOrderDetail As wfPPSOrderDetail
        Dim oOrderEntry As wfOrderEntryDetail

        Dim oPPSResourceDetail As wfPPSResourceDetail
        Dim oResourceEntry As wfResourceEntryDetail

        Dim oPPSOrdersDetail As wfPPSOrdersDetail
        Dim oOrdersEntry As wfOrdersEntryDetail

        Dim oPPSResourcesDetail As wfPPSResourcesDetail
        Dim oResourcesEntry As wfResourcesEntryDetail

        Select Case moInfo.sDialogType
            Case "PPSGraphicPPSOrder"
                ' The number is the one after mReOrgEntries renumbered, which is also the number
                ' in the element tags.
                oOrderEntry = moEntries("ID" & lEntryID)

                'Detail Info aufrufen
                oPPSOrderDetail = New wfPPSOrderDetail(moInfo, oOrderEntry)

                ' The popup title is the translated term, or the default set in the constructor.
                Helper.ShowPopup(msTerms(0), oPPSOrderDetail, Me)
            Case "PPSGraphicResource"
                oResourceEntry = moEntries("ID" & lEntryID)

                'Detail Info aufrufen
                oPPSResourceDetail = New wfPPSResourceDetail(moInfo, oResourceEntry)

                Helper.ShowPopup(msTerms(0), oPPSResourceDetail, Me)
            Case "PPSGraphicPPSOrders"
                oOrdersEntry = moEntries("ID" & lEntryID)

                'Detail Info aufrufen
                oPPSOrdersDetail = New wfPPSOrdersDetail(moInfo, oOrdersEntry)

                Helper.ShowPopup(msTerms(0), oPPSOrdersDetail, Me)
            Case "PPSGraphicResources"
                oResourcesEntry = moEntries("ID" & lEntryID)

                'Detail Info aufrufen
                oPPSResourcesDetail = New wfPPSResourcesDetail(moInfo, oResourcesEntry)

                Helper.ShowPopup(msTerms(0), oPPSResourcesDetail, Me)
        End Select

    End Sub

    ''' <summary>
    ''' Returns a new brush for a row label: red for collation rows whether hovered or not, orange
    ''' for a hovered ordinary row, black otherwise.
    ''' </summary>
    Private Function moGetBrushEntryDesc(ByVal bSelected As Boolean, ByVal sEntryStyle As String) As Brush
        Dim oBrush As New SolidColorBrush

        Select Case sEntryStyle
            Case "Collation"
                oBrush.Color = Color.FromArgb(255, 255, 50, 50)
            Case Else
                If bSelected = True Then
                    oBrush.Color = Color.FromArgb(255, 255, 167, 78)
                Else
                    oBrush.Color = Colors.Black
                End If
        End Select
        Return oBrush

    End Function

    ''' <summary>
    ''' Requests the collations of one resource in a time window; the answer comes back
    ''' asynchronously through gShowData or gShowError.
    ''' </summary>
    Private Function mbGetCollation(ByVal lResourceID As Integer, ByVal sFromTime As Date, ByVal sToTime As Date, ByVal lPlanningID As Integer, ByVal lEntryID As Integer) As Boolean
        Dim oGetData As New GetData

        AddHandler oGetData.gEvtGetDataError, AddressOf gShowError
        AddHandler oGetData.gEvtGetDataCompleted, AddressOf gShowData
        ' The dates are joined in with Visual Basic's default date-to-string conversion, and the
        ' entry's number travels as ShowID.
        oGetData.gGetData(moInfo, "GetCollations", "&ResourceID=" & lResourceID & "&FromTime=" & sFromTime & "&ToTime=" & sToTime & "&PlanningID=" & lPlanningID & "&ShowID=" & lEntryID)

    End Function

    ''' <summary>
    ''' Handles one collation answer: counts down, appends its rows with bSub True, and calls gShow,
    ''' which draws only when no request is still open.
    ''' </summary>
    Public Sub gShowData(ByVal sXML As String)
        Try
            mShowCount -= 1

            ' Result in Entry verwandeln sub gbSetEntries
            gbSetEntries(sXML, True)

            gShow()

        Catch ex As Exception
            ' Takes back the count-down because gShowError counts down too, so a failed answer
            ' lowers the count by one in total.
            mShowCount += 1
            gShowError(ex.Message & vbNewLine & sXML)
        End Try
    End Sub

    Public Sub gShowError(ByVal sMessage As String)
        ' A failed request also counts down, so one failure does not hold up the drawing for good.
        ' It then calls gShow, which draws once no request is outstanding.
        mShowCount -= 1

        InfoText.Text &= vbNewLine & "Fehler Sub:" & sMessage

        gShow()
    End Sub

    ''' <summary>
    ''' For the order kind, sorts the entries by start and renumbers them 1 to n so row order and
    ''' entry numbers follow time; the other kinds keep their parsed order.
    ''' </summary>
    Private Function mReOrgEntries() As Boolean
        Dim oEntry As wfOrderEntryDetail
        Dim oEntryTemp As wfOrderEntryDetail = Nothing
        Dim oCollNew As Collection
        Dim lCount As Integer

        oCollNew = New Collection


        Select Case moInfo.sDialogType
            Case "PPSGraphicPPSOrder"
                'Den ersten Eintrag finden, der der älteste ist
                While moEntries.Count > 0
                    For Each oEntry In moEntries
                        If oEntryTemp Is Nothing Then
                            oEntryTemp = oEntry
                        Else
                            ' The comparison is strict, so of two equal starts the one met first
                            ' in the scan is taken first.
                            If oEntry.dtStart < oEntryTemp.dtStart Then
                                oEntryTemp = oEntry
                            End If
                        End If
                    Next

                    moEntries.Remove("ID" & oEntryTemp.lEntryID)

                    lCount += 1
                    oEntryTemp.lEntryID = lCount
                    ' For example starts 10:00, 08:00, 09:00 numbered 1, 2, 3 become 08:00 as 1,
                    ' 09:00 as 2 and 10:00 as 3.
                    oCollNew.Add(oEntryTemp, "ID" & oEntryTemp.lEntryID, -1, -1)

                    oEntryTemp = Nothing
                End While

                moEntries = oCollNew
                ' One row per entry, so the row count equals the number of entries.
                mlGroupIDs = lCount
        End Select
    End Function

    ''' <summary>
    ''' Appends the entry count and the main heights to InfoText for diagnosis.
    ''' </summary>
    Private Sub mSetLog(ByVal sTag As String)
        InfoText.Text &= vbNewLine & sTag & " " & moEntries.Count & " " & canMain.Height & " " & canScroll.Height & " " & canEntries.Height & " " & myScrollViewerEntries.Height & " " & canList.Height
    End Sub

End Class
