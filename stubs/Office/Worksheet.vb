' Stands in for Excel's worksheet (Microsoft.Office.Interop.Excel.Worksheet): its cells with their values,
' formulas and formats, merged areas, rows and columns, hyperlinks, shapes, page setup and protection, kept in memory.
Imports System.Runtime.CompilerServices

Namespace Microsoft.Office.Interop.Excel
    Public Interface _Worksheet
        Sub Activate()
        Sub [Select](Optional Replace As Object = Nothing)
        ReadOnly Property Index As Integer
        ReadOnly Property Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
    End Interface

    ''' <summary>One cell: its constant or its formula with the last computed result, and the formats set on it.</summary>
    Friend Class XCell
        Public Value As Object
        Public Formula As String
        Public Prefix As String = ""
        Public Note As String
        Public Fmt As Dictionary(Of String, Object)
    End Class

    ''' <summary>A rectangle of cells, 1-based and inclusive.</summary>
    Friend Structure Rect
        Public R1, C1, R2, C2 As Integer
        Public Sub New(r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer)
            Me.R1 = Math.Min(r1, r2) : Me.R2 = Math.Max(r1, r2) : Me.C1 = Math.Min(c1, c2) : Me.C2 = Math.Max(c1, c2)
        End Sub
        Public ReadOnly Property Rows As Integer
            Get
                Return R2 - R1 + 1
            End Get
        End Property
        Public ReadOnly Property Cols As Integer
            Get
                Return C2 - C1 + 1
            End Get
        End Property
        Public Function Contains(r As Integer, c As Integer) As Boolean
            Return r >= R1 AndAlso r <= R2 AndAlso c >= C1 AndAlso c <= C2
        End Function
        Public Function Intersects(o As Rect) As Boolean
            Return o.R1 <= R2 AndAlso o.R2 >= R1 AndAlso o.C1 <= C2 AndAlso o.C2 >= C1
        End Function
    End Structure

    Public Class Worksheet
        Implements _Worksheet

        Friend Book As Workbook
        Private _name As String
        Friend ReadOnly Store As New Dictionary(Of Long, XCell)
        Friend ReadOnly RowFmt As New Dictionary(Of Integer, Dictionary(Of String, Object))
        Friend ReadOnly ColFmt As New Dictionary(Of Integer, Dictionary(Of String, Object))
        Friend ReadOnly SheetFmt As New Dictionary(Of String, Object)
        Friend ReadOnly RowHeights As New Dictionary(Of Integer, Double)
        Friend ReadOnly ColWidths As New Dictionary(Of Integer, Double)
        Friend ReadOnly HiddenRows As New HashSet(Of Integer)
        Friend ReadOnly HiddenCols As New HashSet(Of Integer)
        Friend ReadOnly Merges As New List(Of Rect)
        Friend SelectionAddress As String = "$A$1"
        Friend ActiveCellAddress As String = "$A$1"
        Friend Password As String
        Friend UserInterfaceOnly As Boolean
        Friend AllowFormatting As Boolean
        Friend FilterRows As New HashSet(Of Integer)

        Public Property Visible As XlSheetVisibility = XlSheetVisibility.xlSheetVisible
        Public Property CodeName As String
        Public Property EnableSelection As XlEnableSelection = XlEnableSelection.xlNoRestrictions
        Public Property EnableOutlining As Object = False
        Public Property AutoFilterMode As Boolean
        Public Property StandardWidth As Double = 8.43
        Public Property ProtectContents As Boolean
        Public ReadOnly Property ProtectDrawingObjects As Boolean
        Public ReadOnly Property Shapes As Shapes
        Public ReadOnly Property Hyperlinks As Hyperlinks
        Public ReadOnly Property PageSetup As New PageSetup
        Public ReadOnly Property HPageBreaks As New HPageBreaks
        ''' <summary>Cells that CircleInvalid marked (their addresses), until ClearCircles.</summary>
        Public ReadOnly Property Circles As New List(Of String)
        ''' <summary>The picture file set as the sheet's background.</summary>
        Public Property BackgroundPicture As String
        Friend ReadOnly Charts As ChartObjects

        Friend Sub New(book As Workbook, name As String)
            Me.Book = book : _name = name : CodeName = name
            Shapes = New Shapes(Me) : Hyperlinks = New Hyperlinks(Me, Nothing) : Charts = New ChartObjects(Me)
        End Sub

        Public Property Name As String
            Get
                Return _name
            End Get
            Set(value As String)
                If Book.ProtectStructure Then Throw Application.Err1004("The workbook is protected.")
                ' Only duplicate names and the characters \ / ? * [ ] : are refused in this stub,
                ' whereas Excel also refuses an empty name and one longer than 31 characters.
                If Book.Sheets.List.Any(Function(s) s IsNot Me AndAlso String.Equals(s.Name, value, StringComparison.OrdinalIgnoreCase)) OrElse value.IndexOfAny("\/?*[]:".ToCharArray()) >= 0 Then
                    Throw Application.Err1004("That name is already taken or is not valid.")
                End If
                Book.RenameRefs(_name, value)
                _name = value
            End Set
        End Property
        Public ReadOnly Property Index As Integer Implements _Worksheet.Index
            Get
                Return Book.Sheets.List.IndexOf(Me) + 1
            End Get
        End Property
        Public ReadOnly Property Parent As Workbook
            Get
                Return Book
            End Get
        End Property
        Public ReadOnly Property Application As Application
            Get
                Return Book.App
            End Get
        End Property
        Friend ReadOnly Property MaxRows As Integer
            Get
                Return If(Book.IsXls, 65536, 1048576)
            End Get
        End Property
        Friend ReadOnly Property MaxCols As Integer
            Get
                Return If(Book.IsXls, 256, 16384)
            End Get
        End Property
        Public ReadOnly Property StandardHeight As Double
            Get
                Return Math.Round(CDbl(DefaultFmt("Font.Size")) * 15 / 11 * 4) / 4
            End Get
        End Property

        Public ReadOnly Property Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range Implements _Worksheet.Range
            Get
                Dim a = ToRange(Cell1)
                If Cell2 Is Nothing OrElse TypeOf Cell2 Is System.Reflection.Missing Then Return a
                Dim b = ToRange(Cell2)
                Return New Range(a.Sheet, {New Rect(Math.Min(a.R.R1, b.R.R1), Math.Min(a.R.C1, b.R.C1), Math.Max(a.R.R2, b.R.R2), Math.Max(a.R.C2, b.R.C2))})
            End Get
        End Property
        Private Function ToRange(x As Object) As Range
            If TypeOf x Is Range Then Return DirectCast(x, Range)
            Return XlRef.Parse(CStr(x), Me)
        End Function
        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Me, {New Rect(1, 1, MaxRows, MaxCols)})
            End Get
        End Property
        Public ReadOnly Property Rows As Range
            Get
                Return New Range(Me, {New Rect(1, 1, MaxRows, MaxCols)}, 1)
            End Get
        End Property
        Public ReadOnly Property Columns As Range
            Get
                Return New Range(Me, {New Rect(1, 1, MaxRows, MaxCols)}, 2)
            End Get
        End Property
        ''' <summary>The smallest rectangle from A1's side that holds every cell with a value or a format, and every merge.</summary>
        Public ReadOnly Property UsedRange As Range
            Get
                If Store.Count = 0 AndAlso Merges.Count = 0 Then Return New Range(Me, {New Rect(1, 1, 1, 1)})
                Dim r1 = Integer.MaxValue, c1 = Integer.MaxValue, r2 = 0, c2 = 0
                For Each k In Store.Keys.Select(Function(x) New Rect(RowOf(x), ColOf(x), RowOf(x), ColOf(x))).Concat(Merges)
                    r1 = Math.Min(r1, k.R1) : c1 = Math.Min(c1, k.C1) : r2 = Math.Max(r2, k.R2) : c2 = Math.Max(c2, k.C2)
                Next
                Return New Range(Me, {New Rect(r1, c1, r2, c2)})
            End Get
        End Property
        Public ReadOnly Property Names As Names
            Get
                Return New Names(Book, Me)
            End Get
        End Property
        Public Function ChartObjects(Optional Index As Object = Nothing) As Object
            If Index Is Nothing OrElse TypeOf Index Is System.Reflection.Missing Then Return Charts
            Return Charts(Index)
        End Function
        Public ReadOnly Property AutoFilter As AutoFilter
            Get
                ' In this stub the filter's range is always the whole used range, whereas Excel
                ' gives the range the filter was set on.
                Return If(AutoFilterMode, New AutoFilter With {.Range = UsedRange}, Nothing)
            End Get
        End Property
        Public ReadOnly Property FilterMode As Boolean
            Get
                Return FilterRows.Count > 0
            End Get
        End Property
        Public Sub ShowAllData()
            If FilterRows.Count = 0 Then Throw Application.Err1004("ShowAllData method of Worksheet class failed")
            HiddenRows.ExceptWith(FilterRows) : FilterRows.Clear()
        End Sub

        Public Sub Activate() Implements _Worksheet.Activate
            If Book.App.Active IsNot Book Then Book.Activate()
            If Book.ActiveSheet Is Me Then Return
            If Visible <> XlSheetVisibility.xlSheetVisible Then Throw Application.Err1004("Activate method of Worksheet class failed")
            Book.ActiveSheetIndex = Index
            Book.App.OnSheetActivate(Me)
        End Sub
        ''' <summary>
        ''' Replace is ignored: the sheet is always activated alone, unlike Excel, where
        ''' Replace:=False adds the sheet to the group of selected sheets.
        ''' </summary>
        Public Sub [Select](Optional Replace As Object = Nothing) Implements _Worksheet.Select
            Activate()
        End Sub
        Public Sub Delete()
            Book.DeleteSheet(Me)
        End Sub

        Public Sub Protect(Optional Password As Object = Nothing, Optional DrawingObjects As Object = Nothing, Optional Contents As Object = Nothing,
                           Optional Scenarios As Object = Nothing, Optional UserInterfaceOnly As Object = Nothing, Optional AllowFormattingCells As Object = Nothing,
                           Optional AllowFormattingColumns As Object = Nothing, Optional AllowFormattingRows As Object = Nothing, Optional AllowInsertingColumns As Object = Nothing,
                           Optional AllowInsertingRows As Object = Nothing, Optional AllowInsertingHyperlinks As Object = Nothing, Optional AllowDeletingColumns As Object = Nothing,
                           Optional AllowDeletingRows As Object = Nothing, Optional AllowSorting As Object = Nothing, Optional AllowFiltering As Object = Nothing,
                           Optional AllowUsingPivotTables As Object = Nothing)
            ' A second Protect on an already protected sheet changes nothing in this stub, while
            ' Excel applies the new options, such as UserInterfaceOnly.
            If ProtectContents Then Return
            Me.Password = If(Opt(Password, Nothing) Is Nothing, "", CStr(Password))
            _ProtectContents = CBool(Opt(Contents, True))
            _ProtectDrawingObjects = CBool(Opt(DrawingObjects, True))
            Me.UserInterfaceOnly = CBool(Opt(UserInterfaceOnly, False))
            ' Of the Allow arguments only AllowFormattingCells is kept; Scenarios and the other
            ' Allow options are ignored in this stub, which Excel honours.
            AllowFormatting = CBool(Opt(AllowFormattingCells, False))
        End Sub
        Public Sub Unprotect(Optional Password As Object = Nothing)
            If Not ProtectContents Then Return
            If Me.Password IsNot Nothing AndAlso Me.Password <> CStr(If(Opt(Password, Nothing), "")) Then Throw Application.Err1004("The password you supplied is not correct.")
            _ProtectContents = False : _ProtectDrawingObjects = False
        End Sub
        ''' <summary>Excel refuses to change a locked cell of a protected sheet (code may when protected with UserInterfaceOnly).</summary>
        Friend Sub CheckEdit(r As Range)
            If ProtectContents AndAlso Not UserInterfaceOnly AndAlso r.CellsOf(True).Any(Function(p) CBool(Fmt(p.Item1, p.Item2, "Locked"))) Then
                Throw Application.Err1004("The cell or chart you're trying to change is on a protected sheet. To make a change, unprotect the sheet. You might be requested to enter a password.")
            End If
        End Sub
        Friend Sub CheckFormat()
            If ProtectContents AndAlso Not UserInterfaceOnly AndAlso Not AllowFormatting Then Throw Application.Err1004("Unable to set the property: the sheet is protected.")
        End Sub

        ''' <summary>Marks the cells whose value breaks their validation.</summary>
        Public Sub CircleInvalid()
            Circles.Clear()
            For Each k In Store.Keys.ToList()
                Dim c = Cells(RowOf(k), ColOf(k))
                If Fmt(RowOf(k), ColOf(k), "Validation") IsNot Nothing AndAlso Not CBool(c.Validation.Value) Then Circles.Add(c.Address)
            Next
        End Sub
        Public Sub ClearCircles()
            Circles.Clear()
        End Sub
        Public Sub SetBackgroundPicture(Filename As String)
            BackgroundPicture = Filename
        End Sub

        ''' <summary>Pastes what was copied at the selection, or at Destination.</summary>
        Public Sub Paste(Optional Destination As Object = Nothing, Optional Link As Object = Nothing)
            ' Link is ignored in this stub, whereas Excel's Paste with Link:=True pastes a link to
            ' the copied cells.
            If Book.App.CopySource Is Nothing AndAlso Shapes.Clip IsNot Nothing Then Shapes.PasteClip() : Return
            Dim target = If(TryCast(Opt(Destination, Nothing), Range), Range(SelectionAddress))
            target.PasteSpecial()
        End Sub
        ''' <summary>Pastes at the selection: as text (Format "Text"/"Unicode Text", "Unicode 文本" in Chinese Excel) the clipboard's
        ''' text, whichever program put it there (tab-separated cells, a line a row), taken as typed; else what was copied, whole.</summary>
        Public Sub PasteSpecial(Optional Format As Object = Nothing, Optional Link As Object = Nothing, Optional DisplayAsIcon As Object = Nothing)
            ' Link and DisplayAsIcon are ignored in this stub, and any Format that does not name
            ' text pastes the copied cells whole, where Excel pastes in the format asked for.
            Dim t = CStr(Opt(Format, ""))
            If Not (t Like "*Text*" OrElse t Like "*文本*") Then Range(SelectionAddress).PasteSpecial() : Return
            Dim text = System.Windows.Forms.Clipboard.GetText()
            If text = "" Then Throw Application.Err1004("PasteSpecial method of Worksheet class failed")
            Dim lines = text.Replace(vbCrLf, vbLf).TrimEnd(ChrW(10)).Split(ChrW(10)).Select(Function(l) l.Split(ChrW(9))).ToArray()
            Dim fill(lines.Length - 1, lines.Max(Function(l) l.Length) - 1) As Object
            For i = 0 To lines.Length - 1
                For j = 0 To lines(i).Length - 1 : fill(i, j) = lines(i)(j) : Next
            Next
            Range(SelectionAddress).Resize(fill.GetLength(0), fill.GetLength(1)).Value = fill
        End Sub

        Public Sub PrintOut(Optional From As Object = Nothing, Optional [To] As Object = Nothing, Optional Copies As Object = Nothing, Optional Preview As Object = Nothing,
                            Optional ActivePrinter As Object = Nothing)
            ' Nothing is printed in this stub: unless the BeforePrint handler cancels, the sheet
            ' is only recorded in PrintLog, and From, To, Copies, Preview and ActivePrinter are
            ' ignored.
            If Book.App.OnBeforePrint(Book) Then Return
            Book.App.PrintLog.Add(Book.Name & "!" & Name)
        End Sub

        ' ---- the cell store ----
        Friend Shared Function Key(r As Integer, c As Integer) As Long
            Return (CLng(r) << 16) Or c
        End Function
        Friend Shared Function RowOf(k As Long) As Integer
            Return CInt(k >> 16)
        End Function
        Friend Shared Function ColOf(k As Long) As Integer
            Return CInt(k And &HFFFF)
        End Function
        Friend Function Cell(r As Integer, c As Integer, Optional create As Boolean = False) As XCell
            Dim x As XCell = Nothing
            If Not Store.TryGetValue(Key(r, c), x) AndAlso create Then
                x = New XCell : Store(Key(r, c)) = x
            End If
            Return x
        End Function
        ''' <summary>The stored cells inside a rectangle, in row order.</summary>
        Friend Function CellsIn(rc As Rect) As List(Of Long)
            Return Store.Keys.Where(Function(k) rc.Contains(RowOf(k), ColOf(k))).OrderBy(Function(k) k).ToList()
        End Function
        Friend Function MergeAt(r As Integer, c As Integer) As Rect?
            For Each m In Merges
                If m.Contains(r, c) Then Return m
            Next
            Return Nothing
        End Function

        ''' <summary>The value a cell shows to Value (dates as Date) or Value2 (dates as serial numbers).</summary>
        Friend Function GetValue(r As Integer, c As Integer, value2 As Boolean) As Object
            Dim x = Cell(r, c)
            If x Is Nothing Then Return Nothing
            If x.Formula IsNot Nothing Then Book.EnsureCalculated()
            If Not value2 AndAlso TypeOf x.Value Is Double AndAlso XlRef.IsDateFormat(CStr(Fmt(r, c, "NumberFormat"))) Then
                Return DateTime.FromOADate(CDbl(x.Value))
            End If
            Return x.Value
        End Function
        Friend Function GetFormula(r As Integer, c As Integer) As Object
            Dim x = Cell(r, c)
            If x Is Nothing OrElse x.Value Is Nothing AndAlso x.Formula Is Nothing Then Return ""
            If x.Formula IsNot Nothing Then Return x.Formula
            Dim v = GetValue(r, c, False)
            If TypeOf v Is Boolean Then Return If(CBool(v), "TRUE", "FALSE")
            If TypeOf v Is Double Then Return CDbl(v).ToString("R", Globalization.CultureInfo.InvariantCulture)
            If TypeOf v Is Date Then Return CDate(v).ToString(If(CDate(v).TimeOfDay.Ticks = 0, "yyyy/M/d", "yyyy/M/d H:mm:ss"))
            Return CStr(v)
        End Function
        Friend Function GetText(r As Integer, c As Integer) As String
            ' The text here ignores column width, so a number too wide for its column never shows
            ' as "#" marks as it does in Excel.
            Dim v = GetValue(r, c, True)
            If v Is Nothing Then Return ""
            If TypeOf v Is Boolean Then Return If(CBool(v), "TRUE", "FALSE")
            If TypeOf v Is Integer Then Return XlRef.ErrorText(CInt(v))
            ' "G/通用格式" is General as Chinese Excel names it.
            If TypeOf v Is Double Then Return New NPOI.SS.UserModel.DataFormatter().FormatRawCellContents(CDbl(v), -1, CStr(Fmt(r, c, "NumberFormat")).Replace("G/通用格式", "General"))
            Return CStr(v)
        End Function

        ''' <summary>Takes what is typed or assigned into a cell as Excel does: "=..." is a formula, text that reads as a
        ''' number, date or truth value becomes one (unless the cell is formatted as text), a leading apostrophe keeps text.</summary>
        Friend Sub WriteInput(r As Integer, c As Integer, v As Object)
            If TypeOf v Is System.Reflection.Missing OrElse TypeOf v Is DBNull Then v = Nothing
            If v Is Nothing OrElse TypeOf v Is String AndAlso CStr(v) = "" Then
                Dim x0 = Cell(r, c)
                If x0 IsNot Nothing Then
                    x0.Value = Nothing : x0.Formula = Nothing : x0.Prefix = ""
                    If x0.Fmt Is Nothing AndAlso x0.Note Is Nothing Then Store.Remove(Key(r, c))
                End If
                Return
            End If
            Dim x = Cell(r, c, True)
            x.Formula = Nothing : x.Prefix = ""
            Select Case True
                Case TypeOf v Is String
                    Dim s = CStr(v), d As Double, dt As Date
                    If s.Length > 1 AndAlso s(0) = "="c Then
                        x.Formula = s : x.Value = Nothing : Book.CalcDirty = True
                    ElseIf s(0) = "'"c Then
                        x.Value = s.Substring(1) : x.Prefix = "'"
                    ElseIf CStr(Fmt(r, c, "NumberFormat")) = "@" Then
                        x.Value = s
                    ElseIf Double.TryParse(s.TrimEnd("%"c), Globalization.NumberStyles.Float Or Globalization.NumberStyles.AllowThousands, Globalization.CultureInfo.CurrentCulture, d) Then
                        x.Value = If(s.EndsWith("%"), d / 100, d)
                    ElseIf String.Equals(s, "TRUE", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(s, "FALSE", StringComparison.OrdinalIgnoreCase) Then
                        x.Value = String.Equals(s, "TRUE", StringComparison.OrdinalIgnoreCase)
                    ElseIf s.IndexOfAny("-/:".ToCharArray()) > 0 AndAlso Date.TryParse(s, dt) Then
                        WriteInput(r, c, dt)
                        Return
                    Else
                        x.Value = s
                    End If
                Case TypeOf v Is Date
                    x.Value = CDate(v).ToOADate()
                    If CStr(Fmt(r, c, "NumberFormat")) = "General" Then SetCellFmt(r, c, "NumberFormat", If(CDate(v).TimeOfDay.Ticks = 0, "yyyy/m/d", "yyyy/m/d h:mm"))
                Case TypeOf v Is Boolean
                    x.Value = v
                Case TypeOf v Is Integer AndAlso CInt(v) <= -2146826246 AndAlso CInt(v) >= -2146826288
                    x.Value = v
                Case TypeOf v Is IConvertible AndAlso Not TypeOf v Is Char
                    x.Value = Convert.ToDouble(v)
                Case Else
                    x.Value = v.ToString()
            End Select
            Book.CalcDirty = True
        End Sub

        ' ---- formats: a cell's own, else its row's, its column's, the sheet's, else Excel's default ----
        Friend Shared ReadOnly DefaultFmt As New Dictionary(Of String, Object) From {
            {"Font.Name", "Calibri"}, {"Font.Size", 11.0}, {"Font.Bold", False}, {"Font.Italic", False}, {"Font.Underline", -4142},
            {"Font.Strikethrough", False}, {"Font.Subscript", False}, {"Font.Superscript", False}, {"Font.Color", 0.0}, {"Font.ColorIndex", -4105},
            {"Font.FontStyle", "Regular"}, {"Interior.Color", 16777215.0}, {"Interior.ColorIndex", -4142}, {"Interior.Pattern", -4142},
            {"Interior.PatternColor", 0.0}, {"Interior.PatternColorIndex", -4105}, {"Interior.Gradient", Nothing}, {"NumberFormat", "General"},
            {"Locked", True}, {"FormulaHidden", False}, {"HorizontalAlignment", 1}, {"VerticalAlignment", -4107}, {"WrapText", False},
            {"Orientation", -4128}, {"AddIndent", False}, {"IndentLevel", 0}, {"ShrinkToFit", False}, {"ReadingOrder", -5002},
            {"LineStyle", -4142}, {"Weight", 2}, {"Color", 0.0}, {"ColorIndex", -4105}, {"Validation", Nothing}}

        Friend Function Fmt(r As Integer, c As Integer, k As String) As Object
            Dim v As Object = Nothing, d As Dictionary(Of String, Object) = Nothing
            Dim x = Cell(r, c)
            If x IsNot Nothing AndAlso x.Fmt IsNot Nothing AndAlso x.Fmt.TryGetValue(k, v) Then Return v
            ' a border line is shared with the neighbouring cell's opposite edge
            If k.Length > 2 AndAlso k(0) = "B"c AndAlso "789".Contains(k(1)) OrElse k.StartsWith("B10") Then
                Dim e = CInt(k.Substring(1, k.IndexOf("."c) - 1)), rest = k.Substring(k.IndexOf("."c))
                Dim nr = r + If(e = 8, -1, If(e = 9, 1, 0)), nc = c + If(e = 7, -1, If(e = 10, 1, 0))
                Dim n = If(nr >= 1 AndAlso nc >= 1, Cell(nr, nc), Nothing)
                If n IsNot Nothing AndAlso n.Fmt IsNot Nothing AndAlso n.Fmt.TryGetValue("B" & (17 - e) & rest, v) Then Return v
            End If
            If RowFmt.TryGetValue(r, d) AndAlso d.TryGetValue(k, v) Then Return v
            If ColFmt.TryGetValue(c, d) AndAlso d.TryGetValue(k, v) Then Return v
            If SheetFmt.TryGetValue(k, v) Then Return v
            Return DefaultOf(k)
        End Function
        Friend Shared Function DefaultOf(k As String) As Object
            Dim v As Object = Nothing
            If DefaultFmt.TryGetValue(k, v) Then Return v
            Return DefaultFmt(k.Substring(k.LastIndexOf("."c) + 1))
        End Function
        Friend Sub SetCellFmt(r As Integer, c As Integer, k As String, v As Object)
            Dim x = Cell(r, c, True)
            If x.Fmt Is Nothing Then x.Fmt = New Dictionary(Of String, Object)
            x.Fmt(k) = v
        End Sub
        ''' <summary>Sets a format on a rectangle: whole rows, columns or the sheet keep it for their cells to come.</summary>
        Friend Sub SetFmt(rc As Rect, k As String, v As Object)
            Dim allCols = rc.C1 = 1 AndAlso rc.C2 >= MaxCols, allRows = rc.R1 = 1 AndAlso rc.R2 >= MaxRows
            If allCols OrElse allRows Then
                If allCols AndAlso allRows Then
                    SheetFmt(k) = v
                    For Each d In RowFmt.Values.Concat(ColFmt.Values) : d.Remove(k) : Next
                ElseIf allCols Then
                    For r = rc.R1 To rc.R2 : Fmts(RowFmt, r)(k) = v : Next
                Else
                    For c = rc.C1 To rc.C2 : Fmts(ColFmt, c)(k) = v : Next
                End If
                For Each kk In CellsIn(rc) : SetCellFmt(RowOf(kk), ColOf(kk), k, v) : Next
            Else
                For r = rc.R1 To rc.R2
                    For c = rc.C1 To rc.C2 : SetCellFmt(r, c, k, v) : Next
                Next
            End If
        End Sub
        Private Shared Function Fmts(d As Dictionary(Of Integer, Dictionary(Of String, Object)), i As Integer) As Dictionary(Of String, Object)
            If Not d.ContainsKey(i) Then d(i) = New Dictionary(Of String, Object)
            Return d(i)
        End Function

        ''' <summary>Row height in points (hidden rows count 0), column width in characters.</summary>
        Friend Function RowHeight(r As Integer) As Double
            Return If(HiddenRows.Contains(r), 0, If(RowHeights.ContainsKey(r), RowHeights(r), StandardHeight))
        End Function
        Friend Function ColWidth(c As Integer) As Double
            Return If(HiddenCols.Contains(c), 0, If(ColWidths.ContainsKey(c), ColWidths(c), StandardWidth))
        End Function
        ''' <summary>A column's width in points, as Excel draws it with its standard font (7 pixels a character and 5 of padding).</summary>
        Friend Function ColPoints(c As Integer) As Double
            Dim w = ColWidth(c)
            Return If(w = 0, 0, Math.Truncate(w * 7 + 5) * 0.75)
        End Function
        Friend Function TopOf(r As Integer) As Double
            Dim t = 0.0
            For i = 1 To r - 1 : t += RowHeight(i) : Next
            Return t
        End Function
        Friend Function LeftOf(c As Integer) As Double
            Dim t = 0.0
            For i = 1 To c - 1 : t += ColPoints(i) : Next
            Return t
        End Function
        ''' <summary>The cell under a point of the sheet.</summary>
        Friend Function CellAt(x As Double, y As Double) As Range
            Dim r = 1, c = 1, t = RowHeight(1), l = ColPoints(1)
            While t <= y AndAlso r < MaxRows : r += 1 : t += RowHeight(r) : End While
            While l <= x AndAlso c < MaxCols : c += 1 : l += ColPoints(c) : End While
            Return Cells(r, c)
        End Function

        ''' <summary>Inserts (n &gt; 0) or deletes (n &lt; 0) cells at row (or column) index at, over the other axis from lo to hi,
        ''' moving what lies below (or to the right) and the references to it, as Insert and Delete do.</summary>
        Friend Sub Shift(byRow As Boolean, at As Integer, n As Integer, lo As Integer, hi As Integer)
            Dim whole = lo = 1 AndAlso hi >= If(byRow, MaxCols, MaxRows)
            ' maps a cell to where it goes, Nothing when it is deleted
            Dim move = Function(r As Integer, c As Integer) As Integer()
                           Dim a = If(byRow, r, c), b = If(byRow, c, r)
                           If b < lo OrElse b > hi OrElse a < at Then Return {r, c}
                           If n < 0 AndAlso a < at - n Then Return Nothing
                           Return If(byRow, {r + n, c}, {r, c + n})
                       End Function
            Dim moved = Store.ToList()
            Store.Clear()
            For Each p In moved
                Dim t = move(RowOf(p.Key), ColOf(p.Key))
                If t IsNot Nothing Then Store(Key(t(0), t(1))) = p.Value
            Next
            For i = Merges.Count - 1 To 0 Step -1
                Dim m = Merges(i), a = move(m.R1, m.C1), b = move(m.R2, m.C2)
                If a Is Nothing OrElse b Is Nothing Then Merges.RemoveAt(i) Else Merges(i) = New Rect(a(0), a(1), b(0), b(1))
            Next
            If whole Then
                ShiftKeys(If(byRow, RowHeights, ColWidths), at, n)
                ShiftKeys(If(byRow, RowFmt, ColFmt), at, n)
                Dim hid = If(byRow, HiddenRows, HiddenCols), hs = hid.Where(Function(i) i < at OrElse i >= at - Math.Min(n, 0)).Select(Function(i) If(i >= at, i + n, i)).ToList()
                hid.Clear() : hid.UnionWith(hs)
                If n > 0 AndAlso at > 1 Then
                    ' inserted rows and columns take the format of the one before them
                    Dim src = Store.Where(Function(p) If(byRow, RowOf(p.Key), ColOf(p.Key)) = at - 1 AndAlso p.Value.Fmt IsNot Nothing).ToList()
                    For i = at To at + n - 1
                        For Each p In src
                            Store(If(byRow, Key(i, ColOf(p.Key)), Key(RowOf(p.Key), i))) = New XCell With {.Fmt = New Dictionary(Of String, Object)(p.Value.Fmt)}
                        Next
                    Next
                    If byRow AndAlso RowHeights.ContainsKey(at - 1) Then
                        For i = at To at + n - 1 : RowHeights(i) = RowHeights(at - 1) : Next
                    End If
                End If
                For Each s In Shapes.List
                    Dim tl = s.TopLeftCell, t = move(tl.Row, tl.Column)
                    If byRow Then s.Top += CSng(If(t Is Nothing, 0, TopOf(t(0)) - TopOf(tl.Row))) Else s.Left += CSng(If(t Is Nothing, 0, LeftOf(t(1)) - LeftOf(tl.Column)))
                Next
            End If
            For Each h In Hyperlinks.List.ToList()
                Dim t = move(h.Row, h.Col)
                If t Is Nothing Then Hyperlinks.List.Remove(h) Else h.Row = t(0) : h.Col = t(1)
            Next
            Book.MoveRefs(Me, move)
            Book.CalcDirty = True : Book.Saved = False
        End Sub
        Private Shared Sub ShiftKeys(Of T)(d As Dictionary(Of Integer, T), at As Integer, n As Integer)
            Dim l = d.ToList()
            d.Clear()
            For Each p In l
                If p.Key < at Then
                    d(p.Key) = p.Value
                ElseIf p.Key >= at - Math.Min(n, 0) Then
                    d(p.Key + n) = p.Value
                End If
            Next
        End Sub

        Friend Shared Function Opt(v As Object, def As Object) As Object
            Return If(v Is Nothing OrElse TypeOf v Is System.Reflection.Missing, def, v)
        End Function
    End Class

    Public Class PageSetup
        Public Property Orientation As Object = 1
        Public Property PaperSize As Object = XlPaperSize.xlPaperA4
        Public Property LeftMargin As Object = 51.0
        Public Property RightMargin As Object = 51.0
        Public Property TopMargin As Object = 54.0
        Public Property BottomMargin As Object = 54.0
        Public Property BlackAndWhite As Object = False
        Public Property PrintArea As Object = ""
        Public Property Zoom As Object = 100
        Public Property FitToPagesWide As Object = 1
        Public Property FitToPagesTall As Object = 1
    End Class

    Public Class HPageBreak
        Public Property Location As Range
    End Class

    Public Class HPageBreaks
        Inherits Microsoft.Office.Core.OfficeList(Of HPageBreak)
        Friend Sub New()
            MyBase.New(Function(b) b.Location.Address)
        End Sub
        Public Function Add(Before As Range) As HPageBreak
            Dim b As New HPageBreak With {.Location = Before}
            List.Add(b)
            Return b
        End Function
    End Class

    Public Class AutoFilter
        Public Property Range As Range
    End Class

    ''' <summary>A cell's comment (note).</summary>
    Public Class Comment
        Friend Cell As Range
        Public ReadOnly Property Parent As Range
            Get
                Return Cell
            End Get
        End Property
        Public Function Text(Optional NewText As Object = Nothing, Optional Start As Object = Nothing, Optional Overwrite As Object = Nothing) As String
            Dim x = Cell.Sheet.Cell(Cell.Row, Cell.Column, True)
            ' Start and Overwrite are ignored in this stub: a new text always replaces the whole
            ' note, whereas Excel inserts it at Start when Start is given.
            If NewText IsNot Nothing AndAlso Not TypeOf NewText Is System.Reflection.Missing Then x.Note = CStr(NewText)
            Return x.Note
        End Function
        Public Sub Delete()
            Cell.Sheet.Cell(Cell.Row, Cell.Column).Note = Nothing
        End Sub
    End Class
End Namespace
