' Holds the display state of one row of an AspListView. The row has a cell text for each column, a
' set of per-column formatting and behaviour settings kept in parallel arrays, and row-wide public
' fields. The constructor sizes every array from the owning list view's column count. Each indexed
' setter calls mRedim, which grows all arrays together when columns were added after the row was
' built, so the arrays always keep the same length. Getters never throw for a bad column index;
' they return an empty or default value. Cell text can come in formatted, through Value, which
' follows the column's data type and format, or raw, through sValue, SetValues or SetRecord.
' Option Strict Off allows the implicit conversions used below, such as a String becoming a Char.
Option Strict Off
Option Explicit On

Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Main
''' <summary>
''' Each row keeps a reference to its list view and reads the list view's column definitions every
''' time it formats a value or resizes, so the row always reflects the current column set.
''' </summary>
Public Class AspListViewRow


    ''' <summary>
    ''' Owning list view. It supplies the column count (oCols.lCount), each column's lDataType,
    ''' sFormat and bNoNull for Value, and moClientInfo for translating tooltips.
    ''' </summary>
    Private moListView As AspListView
    ''' <summary>
    ''' Cell text as it will be shown. Value writes it after formatting; sValue, SetValues and
    ''' SetRecord write it directly. Unset entries are Nothing, which VB string comparison treats as
    ''' equal to "".
    ''' </summary>
    Private masValues() As String
    Private masVerticalAlign() As String
    ''' <summary>
    ''' Unlike most arrays here, this one starts at wfAlignEmpty, set in New and in mRedim, rather
    ''' than at the enum's zero value.
    ''' </summary>
    Private malAlign() As wfEnumAligns
    Private masColors() As String
    Private masBGColors() As String
    ''' <summary>
    ''' Starts at wfColTypeDefault, set in New and in mRedim, for the same reason as malAlign.
    ''' </summary>
    Private malColTypes() As wfEnumAspListViewColTypes
    Private mabDisabled() As Boolean
    Private masComboSrc() As String
    Private masComboData() As String
    Private masContextMenuName() As String
    Private mabEntityContextMenu() As Boolean
    Private mabBold() As Boolean
    Private mabItalic() As Boolean
    Private mabUnderline() As Boolean
    Private masTooltips() As String
    ''' <summary>
    ''' Filled by the sTooltip setter from the untranslated text. It can also be overwritten on its
    ''' own through sTranslatedTooltip.
    ''' </summary>
    Private masTranslatedTooltips() As String
    Private masEntity() As String
    Private masAddClause() As String
    Private masLinkCol() As String
    Private masUserFilter() As String
    Private masFontSize() As String 'Hoehe der Zelle
    Private masPaddingTop() As String 'Innenrand
    Private masPaddingBottom() As String 'Innenrand
    Private masPaddingLeft() As String 'Innenrand
    Private masPaddingRight() As String 'Innenrand
    Private masFormat() As String
    ''' <summary>
    ''' Starts at True for every column, set in New and in mRedim, so cells are tab stops unless
    ''' turned off.
    ''' </summary>
    Private mabTabStop() As Boolean
    ''' <summary>
    ''' The step is stored as text and converted back to Decimal in the cStepValue getter.
    ''' </summary>
    Private masStepValue() As String
    Private masAddStyle() As String

    ''' <summary>
    ''' Row key. SetRecord and SetValues fill it from the first field or item when called with
    ''' bIDColumn True.
    ''' </summary>
    Public sID As String
    Public bSelected As Boolean
    Public sColor As String
    Public sBGColor As String
    Public sUserData As String
    Public sContextMenu As String
    ''' <summary>
    ''' bLineTop and bLineBottom are also set by bGroupStyle.
    ''' </summary>
    Public bLineTop As Boolean
    Public bLineBottom As Boolean
    Public bRowBold As Boolean
    Public bRowItalic As Boolean
    Public bRowDisabled As Boolean
    Public sRowFontSize As String


    ''' <summary>
    ''' Reads or writes the cell text exactly as given, with no type-based formatting. Because Value
    ''' is write-only, this getter is also how text stored through Value is read back.
    ''' </summary>
    Public Property sValue(ByVal lCol As Int32) As String
        Get
            If lCol < 0 Then Return ""
            If lCol >= masValues.Length Then Return ""
            Return masValues(lCol)
        End Get
        Set(ByVal Value As String)
            If lCol < 0 Then Exit Property
            ' A column index past the array end may belong to a column added after this row was
            ' created, so all arrays are first grown to the current column count.
            If lCol >= masValues.Length Then mRedim()
            ' If the list view has no such column, the arrays did not grow and the write is
            ' dropped silently instead of throwing.
            If lCol >= masValues.Length Then Exit Property
            masValues(lCol) = Value
        End Set
    End Property

    ''' <summary>
    ''' Formats an arbitrary value for column lCol according to that column's data type and stores
    ''' the resulting text in masValues. Any format must already be in place through sFormat or
    ''' lDecimals, because text stored earlier is not reformatted when the format changes later.
    ''' </summary>
    Public WriteOnly Property Value(ByVal lCol As Int32) As Object
        Set(ByVal Value As Object)
            Dim sFormat As String
            Dim sValue As String = ""
            Dim dtTime As Date

            If lCol < 0 Then Exit Property
            If lCol >= masValues.Length Then mRedim()
            If lCol >= masValues.Length Then Exit Property
            ' The column definition must exist in oCols for lCol. A data type matching none of the
            ' cases leaves sValue as "", so the cell is cleared.
            Select Case moListView.oCols(lCol).lDataType
                Case wfEnumDataTypes.wfTypeString
                    sValue = CStr(Value)
                Case wfEnumDataTypes.wfTypeInteger
                    ' On a column with bNoNull, a value that converts to 0 shows as an empty cell
                    ' instead of "0"; for example 0 gives "" and 7 gives "7". Integers are
                    ' otherwise written with CStr and no format.
                    If glCInt(Value) = 0 And moListView.oCols(lCol).bNoNull Then
                        sValue = ""
                    Else
                        sValue = CStr(Value)
                    End If
                Case wfEnumDataTypes.wfDataTypeNumber
                    If gcCCur(Value) = 0 And moListView.oCols(lCol).bNoNull Then
                        sValue = ""
                    Else
                        ' The format is chosen in this order: the row's own format for the cell,
                        ' then the column's format, then a built-in default.
                        sFormat = Me.sFormat(lCol)
                        If sFormat = "" Then sFormat = moListView.oCols(lCol).sFormat
                        ' With the default format, a value of 1234.5 becomes "1,234.50" under a
                        ' culture that uses comma grouping and a dot decimal separator.
                        If sFormat = "" Then sFormat = "#,##0.00"
                        sValue = Format(gcCCur(Value), sFormat)
                    End If
                Case wfEnumDataTypes.wfTypeDate
                    ' A value that gbDate rejects leaves sValue empty, so an invalid date clears
                    ' the cell instead of keeping its old text.
                    If gbDate(Value) Then
                        sFormat = Me.sFormat(lCol)
                        If sFormat = "" Then sFormat = moListView.oCols(lCol).sFormat
                        If sFormat = "" Then
                            dtTime = gdtCDate(Value)
                            sValue = dtTime.ToShortDateString
                        Else
                            sValue = Format(gdtCDate(Value), sFormat)
                        End If
                    End If
                Case wfEnumDataTypes.wfTypeDateTime
                    If gbDate(Value) Then
                        sFormat = Me.sFormat(lCol)
                        If sFormat = "" Then sFormat = moListView.oCols(lCol).sFormat
                        If sFormat = "" Then
                            dtTime = gdtCDate(Value)
                            ' With no format, the date part comes from gdtCDate and the time part
                            ' from gdtTime applied to the value's text. The time uses the long
                            ' time pattern, so seconds are included.
                            sValue = dtTime.ToShortDateString & " " & gdtTime(CStr(Value)).ToLongTimeString
                        Else
                            ' "SHORT" is a keyword rather than a format pattern. It shows the date
                            ' with the short time, and drops the time when it is midnight.
                            If sFormat = "SHORT" Then
                                dtTime = gdtCDate(Value)
                                ' ToShortTimeString follows the current culture. The time is
                                ' omitted only when that pattern renders midnight exactly as
                                ' "00:00", so under a 12-hour pattern midnight is still printed.
                                If dtTime.ToShortTimeString() = "00:00" Then
                                    sValue = dtTime.ToShortDateString
                                Else
                                    sValue = dtTime.ToShortDateString & " " & dtTime.ToShortTimeString()
                                End If

                            Else
                                sValue = Format(gdtCDate(Value), sFormat)
                            End If
                        End If
                    End If

                ' Time-only columns are checked with gbTime and parsed from the value's text with
                ' gdtTime. Without a format, they show the short time.
                Case wfEnumDataTypes.wfDataTypeTime
                    If gbTime(Value) Then
                        sFormat = Me.sFormat(lCol)
                        If sFormat = "" Then sFormat = moListView.oCols(lCol).sFormat
                        If sFormat = "" Then
                            dtTime = gdtTime(CStr(Value))
                            sValue = dtTime.ToShortTimeString
                        Else
                            sValue = Format(gdtTime(CStr(Value)), sFormat)
                        End If
                    End If
            End Select
            ' Written in every branch, including the empty outcomes, so a failed check or an
            ' unknown type always replaces the previous text with "".
            masValues(lCol) = sValue
        End Set
    End Property

    ''' <summary>
    ''' This is the class's default property, so oRow(lCol) = n sets the decimals for that cell. It
    ''' stores a format pattern instead of formatting anything itself.
    ''' </summary>
    Default Public WriteOnly Property lDecimals(ByVal lCol As Int32) As Int32
        Set(ByVal Value As Int32)
            If Value < 0 Then Value = 0
            If Value > 4 Then Value = 4
            ' The decimal count is clamped to 0..4 and expands to that many zeros. For example, 3
            ' gives "#,##0.000" and 9 gives "#,##0.0000". The result becomes the row-level format,
            ' which Value checks first.
            sFormat(lCol) = "#,##0." & New String("0", Value)
        End Set
    End Property

    ''' <summary>
    ''' Stores the tooltip text for a cell. The setter also fills the translated tooltip, so both
    ''' arrays are updated in one call.
    ''' </summary>
    Public Property sTooltip(ByVal lCol As Int32) As String
        Get
            If lCol < 0 Then Return ""
            If lCol >= masTooltips.Length Then Return ""
            Return masTooltips(lCol)
        End Get
        Set(ByVal Value As String)
            If lCol < 0 Then Exit Property
            If lCol >= masTooltips.Length Then mRedim()
            If lCol >= masTooltips.Length Then Exit Property
            masTooltips(lCol) = Value
            ' The translation uses the list view's client info. It runs on every set, so any text
            ' placed earlier through sTranslatedTooltip is overwritten; an override must be set
            ' after sTooltip to remain.
            masTranslatedTooltips(lCol) = gsTranslate(moListView.moClientInfo, Value)
        End Set
    End Property

    ''' <summary>
    ''' Lets callers replace the translated tooltip directly without changing the untranslated text
    ''' held in masTooltips.
    ''' </summary>
    Public Property sTranslatedTooltip(ByVal lCol As Int32) As String
        Get
            If lCol < 0 Then Return ""
            If lCol >= masTranslatedTooltips.Length Then Return ""
            Return masTranslatedTooltips(lCol)
        End Get
        Set(ByVal Value As String)
            If lCol < 0 Then Exit Property
            If lCol >= masTranslatedTooltips.Length Then mRedim()
            If lCol >= masTranslatedTooltips.Length Then Exit Property
            masTranslatedTooltips(lCol) = Value
        End Set
    End Property

    ''' <summary>
    ''' sEntity, sAddClause, sUserFilter and sLinkCol store per-column strings unchanged. They
    ''' follow the same guard pattern: "" for a bad index on read, and grow or ignore on write.
    ''' </summary>
    Public Property sEntity(ByVal lCol As Int32) As String
        Get
            If lCol < 0 Then Return ""
            If lCol >= masEntity.Length Then Return ""
            Return masEntity(lCol)
        End Get
        Set(ByVal Value As String)
            If lCol < 0 Then Exit Property
            If lCol >= masEntity.Length Then mRedim()
            If lCol >= masEntity.Length Then Exit Property
            masEntity(lCol) = Value
        End Set
    End Property

    Public Property sAddClause(ByVal lCol As Int32) As String
        Get
            If lCol < 0 Then Return ""
            If lCol >= masAddClause.Length Then Return ""
            Return masAddClause(lCol)
        End Get
        Set(ByVal Value As String)
            If lCol < 0 Then Exit Property
            If lCol >= masAddClause.Length Then mRedim()
            If lCol >= masAddClause.Length Then Exit Property
            masAddClause(lCol) = Value
        End Set
    End Property

    Public Property sUserFilter(ByVal lCol As Int32) As String
        Get
            If lCol < 0 Then Return ""
            If lCol >= masUserFilter.Length Then Return ""
            Return masUserFilter(lCol)
        End Get
        Set(ByVal Value As String)
            If lCol < 0 Then Exit Property
            If lCol >= masUserFilter.Length Then mRedim()
            If lCol >= masUserFilter.Length Then Exit Property
            masUserFilter(lCol) = Value
        End Set
    End Property

    Public Property sLinkCol(ByVal lCol As Int32) As String
        Get
            If lCol < 0 Then Return ""
            If lCol >= masLinkCol.Length Then Return ""
            Return masLinkCol(lCol)
        End Get
        Set(ByVal Value As String)
            If lCol < 0 Then Exit Property
            If lCol >= masLinkCol.Length Then mRedim()
            If lCol >= masLinkCol.Length Then Exit Property
            masLinkCol(lCol) = Value
        End Set
    End Property

    ''' <summary>
    ''' A write-only switch. True makes every cell bold, draws a bottom line and sets a light grey
    ''' background; False clears those three settings. It does not touch italic, colours per cell or
    ''' any other setting.
    ''' </summary>
    Public WriteOnly Property bGroupStyle() As Boolean
        Set(ByVal Value As Boolean)
            Dim i As Int32
            If Value Then
                'Alle Spalten Fett
                For i = 0 To moListView.oCols.lCount
                    bBold(i) = True
                Next i
                bLineTop = False
                bLineBottom = True
                sBGColor = "#e8e8e8"
            Else
                'Alle Spalten normal
                For i = 0 To moListView.oCols.lCount
                    bBold(i) = False
                Next i
                bLineTop = False
                bLineBottom = False
                sBGColor = ""
            End If
        End Set
    End Property

    ''' <summary>
    ''' Copies one recordset row into the cells. Each field goes through Value, so the column data
    ''' types and formats apply. Example: with 4 fields and bIDColumn True, lLast is 3, sID comes
    ''' from field 0, columns 0 to 2 get fields 1 to 3, and later columns end up "".
    ''' </summary>
    Public Sub SetRecord(ByVal rs As Recordset, ByVal bIDColumn As Boolean)
        Dim i As Int32
        Dim lLast As Int32
        ' The ID is read outside the Try, so a failure reading field 0 ends the call instead of
        ' being skipped.
        If bIDColumn Then sID = rs(0).sValue
        ' Index of the last field. With an ID column, the i < lLast test keeps i + 1 within range.
        lLast = rs.Fields.Count - 1
        ' The loop runs over the current array length, without calling mRedim, so columns added
        ' since the last resize are not filled here.
        For i = 0 To masValues.Length - 1
            masValues(i) = ""
            ' The cell is cleared first and any conversion error is swallowed, so a failing field
            ' leaves its cell "" and processing continues with the next column.
            Try
                If bIDColumn Then
                    If i < lLast Then Value(i) = rs(i + 1).sValue
                Else
                    If i <= lLast Then Value(i) = rs(i).sValue
                End If
            Catch
            End Try
        Next i
    End Sub

    ''' <summary>
    ''' Uses ";" as the default delimiter.
    ''' </summary>
    Public Sub SetValues(ByVal sData As String, ByVal bIDColumn As Boolean)
        SetValues(sData, bIDColumn, ";")
    End Sub

    ''' <summary>
    ''' Fills the cells from one delimited string, storing the pieces as raw text with no type
    ''' formatting. Example: "17;A;B" with bIDColumn True and 4 columns gives sID "17", cells "A"
    ''' and "B", and "" for the last two.
    ''' </summary>
    Public Sub SetValues(ByVal sData As String, ByVal bIDColumn As Boolean, ByVal sDelimiter As String)
        Dim asValues() As String
        Dim i As Int32
        asValues = Split(sData, sDelimiter)
        ' The ID is taken outside the Try, as in SetRecord.
        If bIDColumn Then sID = asValues(0)
        For i = 0 To masValues.Length - 1
            masValues(i) = ""
            ' Items missing from the split raise an index error that is swallowed, so a short
            ' input leaves the remaining cells empty. Extra items beyond the column count are
            ' ignored.
            Try
                If bIDColumn Then
                    masValues(i) = asValues(i + 1)
                Else
                    masValues(i) = asValues(i)
                End If
            Catch
            End Try
        Next i
    End Sub

    ''' <summary>
    ''' sColorCell and sBGColorCell hold colour text for a single cell. The row-wide sColor and
    ''' sBGColor fields are stored separately.
    ''' </summary>
    Public Property sColorCell(ByVal lCol As Int32) As String
        Get
            If lCol < 0 Then Return ""
            If lCol >= masColors.Length Then Return ""
            Return masColors(lCol)
        End Get
        Set(ByVal Value As String)
            If lCol < 0 Then Exit Property
            If lCol >= masColors.Length Then mRedim()
            If lCol >= masColors.Length Then Exit Property
            masColors(lCol) = Value
        End Set
    End Property

    Public Property sBGColorCell(ByVal lCol As Int32) As String
        Get
            If lCol < 0 Then Return ""
            If lCol >= masBGColors.Length Then Return ""
            Return masBGColors(lCol)
        End Get
        Set(ByVal Value As String)
            If lCol < 0 Then Exit Property
            If lCol >= masBGColors.Length Then mRedim()
            If lCol >= masBGColors.Length Then Exit Property
            masBGColors(lCol) = Value
        End Set
    End Property

    ''' <summary>
    ''' A bad index reads as wfColTypeDefault, the same value New and mRedim give unset columns.
    ''' </summary>
    Public Property lColType(ByVal lCol As Int32) As wfEnumAspListViewColTypes
        Get
            If lCol < 0 Then Return wfEnumAspListViewColTypes.wfColTypeDefault
            If lCol >= malColTypes.Length Then Return wfEnumAspListViewColTypes.wfColTypeDefault 'Default
            Return malColTypes(lCol)
        End Get
        Set(ByVal Value As wfEnumAspListViewColTypes)
            If lCol < 0 Then Exit Property
            If lCol >= malColTypes.Length Then mRedim()
            If lCol >= malColTypes.Length Then Exit Property
            malColTypes(lCol) = Value
        End Set
    End Property

    ''' <summary>
    ''' A bad index reads as wfAlignEmpty, matching the initial value of every column.
    ''' </summary>
    Public Property lAlign(ByVal lCol As Int32) As wfEnumAligns
        Get
            If lCol < 0 Then Return wfEnumAligns.wfAlignEmpty
            If lCol >= malAlign.Length Then Return wfEnumAligns.wfAlignEmpty
            Return malAlign(lCol)
        End Get
        Set(ByVal Value As wfEnumAligns)
            If lCol < 0 Then Exit Property
            If lCol >= malAlign.Length Then mRedim()
            If lCol >= malAlign.Length Then Exit Property
            malAlign(lCol) = Value
        End Set
    End Property

    ''' <summary>
    ''' Per-cell disabled flag. A bad index reads as False. It is independent of the row-wide
    ''' bRowDisabled field.
    ''' </summary>
    Public Property bDisabled(ByVal lCol As Int32) As Boolean
        Get
            If lCol < 0 Then Return False
            If lCol >= mabDisabled.Length Then Return False
            Return mabDisabled(lCol)
        End Get
        Set(ByVal Value As Boolean)
            If lCol < 0 Then Exit Property
            If lCol >= mabDisabled.Length Then mRedim()
            If lCol >= mabDisabled.Length Then Exit Property
            mabDisabled(lCol) = Value
        End Set
    End Property

    ''' <summary>
    ''' sComboSrc and sComboData are plain per-column strings; nothing in this class interprets
    ''' them.
    ''' </summary>
    Public Property sComboSrc(ByVal lCol As Int32) As String
        Get
            If lCol < 0 Then Return ""
            If lCol >= masComboSrc.Length Then Return ""
            Return masComboSrc(lCol)
        End Get
        Set(ByVal Value As String)
            If lCol < 0 Then Exit Property
            If lCol >= masComboSrc.Length Then mRedim()
            If lCol >= masComboSrc.Length Then Exit Property
            masComboSrc(lCol) = Value
        End Set
    End Property

    Public Property sComboData(ByVal lCol As Int32) As String
        Get
            If lCol < 0 Then Return ""
            If lCol >= masComboData.Length Then Return ""
            Return masComboData(lCol)
        End Get
        Set(ByVal Value As String)
            If lCol < 0 Then Exit Property
            If lCol >= masComboData.Length Then mRedim()
            If lCol >= masComboData.Length Then Exit Property
            masComboData(lCol) = Value
        End Set
    End Property

    'provides the context menu name for each row separatly
    Public Property sContextMenuName(ByVal lCol As Int32) As String
        Get
            ' Same guard pattern as the other string settings.
            If lCol < 0 Then Return ""
            If lCol >= masContextMenuName.Length Then Return ""
            Return masContextMenuName(lCol)
        End Get
        Set(ByVal Value As String)
            If lCol < 0 Then Exit Property
            If lCol >= masContextMenuName.Length Then mRedim()
            If lCol >= masContextMenuName.Length Then Exit Property
            masContextMenuName(lCol) = Value
        End Set
    End Property

    'provides in row entity contextmenu
    Public Property bEntityContextMenu(ByVal lCol As Int32) As Boolean
        Get
            If lCol < 0 Then Return False
            If lCol >= mabEntityContextMenu.Length Then Return False
            Return mabEntityContextMenu(lCol)
        End Get
        Set(ByVal Value As Boolean)
            If lCol < 0 Then Exit Property
            If lCol >= mabEntityContextMenu.Length Then mRedim()
            If lCol >= mabEntityContextMenu.Length Then Exit Property
            mabEntityContextMenu(lCol) = Value
        End Set
    End Property

    ''' <summary>
    ''' Per-cell bold flag, also set for every column by bGroupStyle. It is independent of bRowBold.
    ''' </summary>
    Public Property bBold(ByVal lCol As Int32) As Boolean
        Get
            If lCol < 0 Then Return False
            If lCol >= mabBold.Length Then Return False
            Return mabBold(lCol)
        End Get
        Set(ByVal Value As Boolean)
            If lCol < 0 Then Exit Property
            If lCol >= mabBold.Length Then mRedim()
            If lCol >= mabBold.Length Then Exit Property
            mabBold(lCol) = Value
        End Set
    End Property

    Public Property bItalic(ByVal lCol As Int32) As Boolean
        Get
            If lCol < 0 Then Return False
            If lCol >= mabItalic.Length Then Return False
            Return mabItalic(lCol)
        End Get
        Set(ByVal Value As Boolean)
            If lCol < 0 Then Exit Property
            If lCol >= mabItalic.Length Then mRedim()
            If lCol >= mabItalic.Length Then Exit Property
            mabItalic(lCol) = Value
        End Set
    End Property

    Public Property bUnderline(ByVal lCol As Int32) As Boolean
        Get
            If lCol < 0 Then Return False
            If lCol >= mabUnderline.Length Then Return False
            Return mabUnderline(lCol)
        End Get
        Set(ByVal Value As Boolean)
            If lCol < 0 Then Exit Property
            If lCol >= mabUnderline.Length Then mRedim()
            If lCol >= mabUnderline.Length Then Exit Property
            mabUnderline(lCol) = Value
        End Set
    End Property

    ''' <summary>
    ''' The vertical alignment and padding properties store style text as given. No unit or value
    ''' check is made here.
    ''' </summary>
    Public Property sVerticalAlign(ByVal lCol As Int32) As String
        Get
            If lCol < 0 Then Return ""
            If lCol >= masVerticalAlign.Length Then Return ""
            Return masVerticalAlign(lCol)
        End Get
        Set(ByVal Style As String)
            If lCol < 0 Then Exit Property
            If lCol >= masVerticalAlign.Length Then mRedim()
            If lCol >= masVerticalAlign.Length Then Exit Property
            masVerticalAlign(lCol) = Style
        End Set
    End Property

    Public Property sPaddingTop(ByVal lCol As Int32) As String
        Get
            If lCol < 0 Then Return ""
            If lCol >= masPaddingTop.Length Then Return ""
            Return masPaddingTop(lCol)
        End Get
        Set(ByVal Style As String)
            If lCol < 0 Then Exit Property
            If lCol >= masPaddingTop.Length Then mRedim()
            If lCol >= masPaddingTop.Length Then Exit Property
            masPaddingTop(lCol) = Style
        End Set
    End Property

    Public Property sPaddingBottom(ByVal lCol As Int32) As String
        Get
            If lCol < 0 Then Return ""
            If lCol >= masPaddingBottom.Length Then Return ""
            Return masPaddingBottom(lCol)
        End Get
        Set(ByVal Style As String)
            If lCol < 0 Then Exit Property
            If lCol >= masPaddingBottom.Length Then mRedim()
            If lCol >= masPaddingBottom.Length Then Exit Property
            masPaddingBottom(lCol) = Style
        End Set
    End Property

    Public Property sPaddingLeft(ByVal lCol As Int32) As String
        Get
            If lCol < 0 Then Return ""
            If lCol >= masPaddingLeft.Length Then Return ""
            Return masPaddingLeft(lCol)
        End Get
        Set(ByVal Style As String)
            If lCol < 0 Then Exit Property
            If lCol >= masPaddingLeft.Length Then mRedim()
            If lCol >= masPaddingLeft.Length Then Exit Property
            masPaddingLeft(lCol) = Style
        End Set
    End Property

    Public Property sPaddingRight(ByVal lCol As Int32) As String
        Get
            If lCol < 0 Then Return ""
            If lCol >= masPaddingRight.Length Then Return ""
            Return masPaddingRight(lCol)
        End Get
        Set(ByVal Style As String)
            If lCol < 0 Then Exit Property
            If lCol >= masPaddingRight.Length Then mRedim()
            If lCol >= masPaddingRight.Length Then Exit Property
            masPaddingRight(lCol) = Style
        End Set
    End Property


    ''' <summary>
    ''' Row-level format for a cell. Value consults it before the column's format, and lDecimals
    ''' writes it. Setting it after Value does not change text that was already stored.
    ''' </summary>
    Public Property sFormat(ByVal lCol As Int32) As String
        Get
            If lCol < 0 Then Return ""
            If lCol >= masFormat.Length Then Return ""
            Return masFormat(lCol)
        End Get
        Set(ByVal Style As String)
            If lCol < 0 Then Exit Property
            If lCol >= masFormat.Length Then mRedim()
            If lCol >= masFormat.Length Then Exit Property
            masFormat(lCol) = Style
        End Set
    End Property


    ''' <summary>
    ''' Per-cell font size text; the row-wide sRowFontSize is separate.
    ''' </summary>
    Public Property sFontSize(ByVal lCol As Int32) As String
        Get
            If lCol < 0 Then Return ""
            If lCol >= masFontSize.Length Then Return ""
            Return masFontSize(lCol)
        End Get
        Set(ByVal Value As String)
            If lCol < 0 Then Exit Property
            If lCol >= masFontSize.Length Then mRedim()
            If lCol >= masFontSize.Length Then Exit Property
            masFontSize(lCol) = Value
        End Set
    End Property

    ''' <summary>
    ''' A bad index reads as False, even though columns that exist default to True.
    ''' </summary>
    Public Property bTabStop(ByVal lCol As Int32) As Boolean
        Get
            If lCol < 0 Then Return False
            If lCol >= mabTabStop.Length Then Return False
            Return mabTabStop(lCol)
        End Get
        Set(ByVal Value As Boolean)
            If lCol < 0 Then Exit Property
            If lCol >= mabTabStop.Length Then mRedim()
            If lCol >= mabTabStop.Length Then Exit Property
            mabTabStop(lCol) = Value
        End Set
    End Property

    ''' <summary>
    ''' Step value for a cell. A bad index, an unset entry or anything gcCCur turns into 0 reads as
    ''' 1, so callers never receive a zero step.
    ''' </summary>
    Public Property cStepValue(ByVal lCol As Int32) As Decimal
        Get
            Dim cValue As Decimal
            If lCol < 0 Then Return 1
            If lCol >= masStepValue.Length Then Return 1 'Default
            cValue = gcCCur(masStepValue(lCol))
            ' Zero is treated as unset, so a step of 0 cannot be stored; for example, setting 0
            ' reads back as 1.
            If cValue = 0 Then cValue = 1
            Return cValue
        End Get
        Set(ByVal cValue As Decimal)
            If lCol < 0 Then Exit Property
            If lCol >= masStepValue.Length Then mRedim()
            If lCol >= masStepValue.Length Then Exit Property
            ' Stored with Decimal.ToString in the current culture and read back through gcCCur.
            masStepValue(lCol) = cValue.ToString
        End Set
    End Property

    ''' <summary>
    ''' Extra style text for a cell, stored unchanged.
    ''' </summary>
    Public Property sAddStyle(ByVal lCol As Int32) As String
        Get
            If lCol < 0 Then Return ""
            If lCol >= masAddStyle.Length Then Return ""
            Return masAddStyle(lCol)
        End Get
        Set(ByVal sValue As String)
            If lCol < 0 Then Exit Property
            If lCol >= masAddStyle.Length Then mRedim()
            If lCol >= masAddStyle.Length Then Exit Property
            masAddStyle(lCol) = sValue
        End Set
    End Property

    ''' <summary>
    ''' Marks a cell as intentionally empty. It switches the column type to text, clears the text,
    ''' and puts the "$EMPTY$" marker in the tooltip, which the sTooltip setter also passes through
    ''' translation.
    ''' </summary>
    Public Function bSetEmpty(ByVal lCol As Int32) As Boolean
        lColType(lCol) = wfEnumAspListViewColTypes.wfColTypeText
        sValue(lCol) = ""
        sTooltip(lCol) = "$EMPTY$"
    End Function

    ''' <summary>
    ''' Sizes every array to the list view's column count at construction time. Columns added later
    ''' are handled lazily by mRedim the first time a setter touches an index beyond the old size.
    ''' </summary>
    Public Sub New(ByVal oListView As AspListView)
        Dim i As Int32
        moListView = oListView


        ' ReDim takes an upper bound, so lCount 4 gives five elements, indices 0 to 4.
        ReDim masValues(oListView.oCols.lCount)
        ReDim masVerticalAlign(oListView.oCols.lCount)
        ReDim malAlign(oListView.oCols.lCount)
        ReDim masBGColors(oListView.oCols.lCount)
        ReDim masColors(oListView.oCols.lCount)
        ReDim malColTypes(oListView.oCols.lCount)
        ReDim mabDisabled(oListView.oCols.lCount)
        ReDim masComboSrc(oListView.oCols.lCount)
        ReDim masComboData(oListView.oCols.lCount)
        ReDim masContextMenuName(oListView.oCols.lCount)
        ReDim mabEntityContextMenu(oListView.oCols.lCount)
        ReDim mabBold(oListView.oCols.lCount)
        ReDim mabItalic(oListView.oCols.lCount)
        ReDim mabUnderline(oListView.oCols.lCount)
        ReDim masTooltips(oListView.oCols.lCount)
        ReDim masTranslatedTooltips(oListView.oCols.lCount)
        ReDim masEntity(oListView.oCols.lCount)
        ReDim masAddClause(oListView.oCols.lCount)
        ReDim masLinkCol(oListView.oCols.lCount)
        ReDim masUserFilter(oListView.oCols.lCount)
        ReDim masFontSize(oListView.oCols.lCount)
        ReDim masPaddingTop(oListView.oCols.lCount)
        ReDim masPaddingBottom(oListView.oCols.lCount)
        ReDim masPaddingLeft(oListView.oCols.lCount)
        ReDim masPaddingRight(oListView.oCols.lCount)
        ReDim masFormat(oListView.oCols.lCount)
        ReDim mabTabStop(oListView.oCols.lCount)
        ReDim masStepValue(oListView.oCols.lCount)
        ReDim masAddStyle(oListView.oCols.lCount)

        ' Only alignment, column type and tab stop need non-default starting values; the other
        ' arrays start as Nothing or False.
        For i = 0 To oListView.oCols.lCount
            malAlign(i) = wfEnumAligns.wfAlignEmpty
            malColTypes(i) = wfEnumAspListViewColTypes.wfColTypeDefault
            mabTabStop(i) = True
        Next i
    End Sub


    ''' <summary>
    ''' Resizes every array to the list view's current column count, keeping existing entries, then
    ''' gives the three special arrays their defaults in any new slots. Example: a row built with
    ''' lCount 2 has length 3; after lCount becomes 4, indices 3 and 4 get wfAlignEmpty,
    ''' wfColTypeDefault and True.
    ''' </summary>
    Private Sub mRedim()
        Dim i As Int32
        Dim lLBAlign As Int32
        Dim lLBColType As Int32
        Dim lLBTaborStop As Int32
        ' The old lengths are captured before resizing, so the fill loops start at the first new
        ' index and do not reset existing settings.
        lLBAlign = malAlign.Length
        lLBColType = malColTypes.Length
        lLBTaborStop = mabTabStop.Length

        ' ReDim Preserve also shrinks arrays if the column count dropped, discarding the trailing
        ' cells. In that case the fill loops start past the new end and do nothing.
        ReDim Preserve masValues(moListView.oCols.lCount)
        ReDim Preserve masVerticalAlign(moListView.oCols.lCount)
        ReDim Preserve malAlign(moListView.oCols.lCount)
        ReDim Preserve masColors(moListView.oCols.lCount)
        ReDim Preserve masBGColors(moListView.oCols.lCount)
        ReDim Preserve malColTypes(moListView.oCols.lCount)
        ReDim Preserve mabDisabled(moListView.oCols.lCount)
        ReDim Preserve masComboSrc(moListView.oCols.lCount)
        ReDim Preserve masComboData(moListView.oCols.lCount)
        ReDim Preserve masContextMenuName(moListView.oCols.lCount)
        ReDim Preserve mabEntityContextMenu(moListView.oCols.lCount)
        ReDim Preserve mabBold(moListView.oCols.lCount)
        ReDim Preserve mabItalic(moListView.oCols.lCount)
        ReDim Preserve mabUnderline(moListView.oCols.lCount)
        ReDim Preserve masTooltips(moListView.oCols.lCount)
        ReDim Preserve masTranslatedTooltips(moListView.oCols.lCount)
        ReDim Preserve masEntity(moListView.oCols.lCount)
        ReDim Preserve masAddClause(moListView.oCols.lCount)
        ReDim Preserve masLinkCol(moListView.oCols.lCount)
        ReDim Preserve masUserFilter(moListView.oCols.lCount)
        ReDim Preserve masFontSize(moListView.oCols.lCount)
        ReDim Preserve masPaddingTop(moListView.oCols.lCount)
        ReDim Preserve masPaddingBottom(moListView.oCols.lCount)
        ReDim Preserve masPaddingLeft(moListView.oCols.lCount)
        ReDim Preserve masPaddingRight(moListView.oCols.lCount)
        ReDim Preserve masFormat(moListView.oCols.lCount)
        ReDim Preserve mabTabStop(moListView.oCols.lCount)
        ReDim Preserve masStepValue(moListView.oCols.lCount)
        ReDim Preserve masAddStyle(moListView.oCols.lCount)
        For i = lLBAlign To moListView.oCols.lCount
            malAlign(i) = wfEnumAligns.wfAlignEmpty
        Next i
        For i = lLBColType To moListView.oCols.lCount
            malColTypes(i) = wfEnumAspListViewColTypes.wfColTypeDefault
        Next i
        For i = lLBTaborStop To moListView.oCols.lCount
            mabTabStop(i) = True
        Next i
    End Sub

End Class
