' Stands in for Excel's Range (Microsoft.Office.Interop.Excel.Range): one or more rectangles of a worksheet's cells,
' read and written as Excel does (one cell as a scalar, several as a 1-based 2-D array), with its addresses in A1 and
' R1C1 style, merges, formats, search, insertion and deletion.
Imports System.Text.RegularExpressions

Namespace Microsoft.Office.Interop.Excel
    ''' <summary>Cell references: A1 and R1C1 text, formula references, number formats and error values.</summary>
    Friend Module XlRef
        Public Function ColName(c As Integer) As String
            Dim s = ""
            While c > 0
                s = ChrW(65 + (c - 1) Mod 26) & s : c = (c - 1) \ 26
            End While
            Return s
        End Function
        Public Function ColNum(s As String) As Integer
            Dim n = 0
            For Each ch In s.ToUpperInvariant() : n = n * 26 + AscW(ch) - 64 : Next
            Return n
        End Function

        Private ReadOnly AreaRe As New Regex("^\$?([A-Za-z]{1,3})?\$?(\d+)?(?::\$?([A-Za-z]{1,3})?\$?(\d+)?)?$")
        ''' <summary>Reads "A1", "$A$1:B2", "A:C", "3:5", "Sheet1!A1", "A1,C3" or a defined name into a range of the sheet (or of the sheet it names).</summary>
        Public Function Parse(text As String, sh As Worksheet) As Range
            Dim res As New List(Of Rect), target = sh
            For Each part In text.Split(","c)
                Dim p = part.Trim(), i = p.LastIndexOf("!"c)
                If i >= 0 Then
                    target = DirectCast(sh.Book.Worksheets(p.Substring(0, i).Trim("'"c).Replace("''", "'")), Worksheet)
                    p = p.Substring(i + 1)
                End If
                Dim m = AreaRe.Match(p), g = Function(k As Integer) m.Groups(k).Success, hasEnd = p.Contains(":")
                If m.Success AndAlso If(hasEnd, g(1) = g(3) AndAlso g(2) = g(4) AndAlso (g(1) OrElse g(2)), g(1) AndAlso g(2)) Then
                    Dim c1 = If(m.Groups(1).Success, ColNum(m.Groups(1).Value), 1), r1 = If(m.Groups(2).Success, CInt(m.Groups(2).Value), 1)
                    Dim c2 = If(m.Groups(3).Success, ColNum(m.Groups(3).Value), c1), r2 = If(m.Groups(4).Success, CInt(m.Groups(4).Value), r1)
                    If Not m.Groups(1).Success Then c1 = 1 : c2 = target.MaxCols
                    If Not m.Groups(2).Success Then r1 = 1 : r2 = target.MaxRows
                    res.Add(New Rect(r1, c1, r2, c2))
                Else
                    Dim n = sh.Book.FindName(p, sh)
                    If n Is Nothing Then Throw Application.Err1004("Method 'Range' of object '_Worksheet' failed")
                    Dim rr = n.RefersToRange
                    target = rr.Sheet
                    res.AddRange(rr.Rects)
                End If
            Next
            Return New Range(target, res)
        End Function

        Public Function A1(rc As Rect, sh As Worksheet, rowAbs As Boolean, colAbs As Boolean) As String
            Dim cr = If(colAbs, "$", ""), rr = If(rowAbs, "$", "")
            If rc.C1 = 1 AndAlso rc.C2 >= sh.MaxCols Then Return rr & rc.R1 & ":" & rr & rc.R2
            If rc.R1 = 1 AndAlso rc.R2 >= sh.MaxRows Then Return cr & ColName(rc.C1) & ":" & cr & ColName(rc.C2)
            Dim s = cr & ColName(rc.C1) & rr & rc.R1
            Return If(rc.R1 = rc.R2 AndAlso rc.C1 = rc.C2, s, s & ":" & cr & ColName(rc.C2) & rr & rc.R2)
        End Function
        Public Function R1C1(rc As Rect, sh As Worksheet, rowAbs As Boolean, colAbs As Boolean, baseR As Integer, baseC As Integer) As String
            Dim rp = Function(r As Integer) "R" & If(rowAbs, CStr(r), If(r = baseR, "", "[" & (r - baseR) & "]"))
            Dim cp = Function(c As Integer) "C" & If(colAbs, CStr(c), If(c = baseC, "", "[" & (c - baseC) & "]"))
            If rc.C1 = 1 AndAlso rc.C2 >= sh.MaxCols Then Return rp(rc.R1) & If(rc.R1 = rc.R2, "", ":" & rp(rc.R2))
            If rc.R1 = 1 AndAlso rc.R2 >= sh.MaxRows Then Return cp(rc.C1) & If(rc.C1 = rc.C2, "", ":" & cp(rc.C2))
            Dim s = rp(rc.R1) & cp(rc.C1)
            Return If(rc.R1 = rc.R2 AndAlso rc.C1 = rc.C2, s, s & ":" & rp(rc.R2) & cp(rc.C2))
        End Function

        ''' <summary>Applies f to each cell reference of a formula outside its string literals; f gets the sheet prefix
        ''' (with "!", or ""), row, whether the row is absolute, column, whether the column is absolute.</summary>
        Public Function MapA1(formula As String, f As Func(Of String, Integer, Boolean, Integer, Boolean, String)) As String
            Dim re As New Regex("(?<![\w.$!])((?:'[^']+'|[A-Za-z_][\w.]*)!)?(\$?)([A-Za-z]{1,3})(\$?)(\d+)(?![\w(!])")
            Dim parts = formula.Split(""""c)
            For i = 0 To parts.Length - 1 Step 2
                parts(i) = re.Replace(parts(i), Function(m) f(m.Groups(1).Value, CInt(m.Groups(5).Value), m.Groups(4).Value = "$", ColNum(m.Groups(3).Value), m.Groups(2).Value = "$"))
            Next
            Return String.Join("""", parts)
        End Function
        Public Function ToR1C1(formula As String, r As Integer, c As Integer) As String
            Return MapA1(formula, Function(sp, rr, ra, cc, ca) sp & "R" & If(ra, CStr(rr), If(rr = r, "", "[" & (rr - r) & "]")) & "C" & If(ca, CStr(cc), If(cc = c, "", "[" & (cc - c) & "]")))
        End Function
        Public Function FromR1C1(formula As String, r As Integer, c As Integer) As String
            Dim re As New Regex("(?<![\w.$])R(\[-?\d+\]|\d+)?C(\[-?\d+\]|\d+)?(?![\w(])", RegexOptions.IgnoreCase)
            Dim part = Function(g As Group, b As Integer, abs As String) As String
                           If Not g.Success Then Return CStr(b)
                           If g.Value.StartsWith("[") Then Return CStr(b + CInt(g.Value.Trim("["c, "]"c)))
                           Return abs & g.Value
                       End Function
            Dim parts = formula.Split(""""c)
            For i = 0 To parts.Length - 1 Step 2
                parts(i) = re.Replace(parts(i), Function(m)
                                                    Dim rs = part(m.Groups(1), r, "$"), cs = part(m.Groups(2), c, "$")
                                                    Dim cn = CInt(cs.TrimStart("$"c))
                                                    Return If(cs.StartsWith("$"), "$", "") & ColName(cn) & rs
                                                End Function)
            Next
            Return String.Join("""", parts)
        End Function

        Public Function IsDateFormat(f As String) As Boolean
            Return f <> "General" AndAlso f <> "@" AndAlso NPOI.SS.UserModel.DateUtil.IsADateFormat(-1, f)
        End Function

        ''' <summary>Excel's error values (as CVErr gives them to code) and their texts.</summary>
        Public ReadOnly Errors As New Dictionary(Of Integer, String) From {
            {-2146826288, "#NULL!"}, {-2146826281, "#DIV/0!"}, {-2146826273, "#VALUE!"}, {-2146826265, "#REF!"},
            {-2146826259, "#NAME?"}, {-2146826252, "#NUM!"}, {-2146826246, "#N/A"}}
        Public Function ErrorText(v As Integer) As String
            Return If(Errors.ContainsKey(v), Errors(v), v.ToString())
        End Function

        ''' <summary>Excel's 56-colour palette (ColorIndex 1 to 56) as RGB values.</summary>
        Public ReadOnly Palette As Integer() = {&H0, &HFFFFFF, &HFF0000, &HFF00, &HFF, &HFFFF00, &HFF00FF, &HFFFF, &H800000, &H8000, &H80,
            &H808000, &H800080, &H8080, &HC0C0C0, &H808080, &H9999FF, &H993366, &HFFFFCC, &HCCFFFF, &H660066, &HFF8080, &H66CC,
            &HCCCCFF, &H80, &HFF00FF, &HFFFF00, &HFFFF, &H800080, &H800000, &H8080, &HFF, &HCCFF, &HCCFFFF, &HCCFFCC, &HFFFF99,
            &H99CCFF, &HFF99CC, &HCC99FF, &HFFCC99, &H3366FF, &H33CCCC, &H99CC00, &HFFCC00, &HFF9900, &HFF6600, &H666699, &H969696,
            &H3366, &H339966, &H3300, &H333300, &H993300, &H993366, &H333399, &H333333}
        ''' <summary>Excel colour (red in the low byte) of a palette index.</summary>
        Public Function IndexColor(i As Integer) As Double
            Dim rgb = Palette(i - 1)
            Return (rgb >> 16) + (rgb And &HFF00) + ((rgb And &HFF) << 16)
        End Function
        Public Function ColorIndexOf(color As Double) As Integer
            Dim best = 1, dist = Double.MaxValue, v = CLng(color)
            For i = 1 To 56
                Dim p = CLng(IndexColor(i))
                Dim d = Math.Abs((p And &HFF) - (v And &HFF)) + Math.Abs((p >> 8 And &HFF) - (v >> 8 And &HFF)) + Math.Abs((p >> 16) - (v >> 16))
                If d < dist Then dist = d : best = i
            Next
            Return best
        End Function
    End Module

    Public Class Range
        Implements IEnumerable

        Friend ReadOnly Sheet As Worksheet
        Friend ReadOnly Rects As List(Of Rect)
        ''' <summary>0: the cells; 1: the rows (Rows); 2: the columns (Columns).</summary>
        Friend ReadOnly Mode As Integer

        Friend Sub New(sh As Worksheet, rects As IEnumerable(Of Rect), Optional mode As Integer = 0)
            Sheet = sh : Me.Rects = rects.ToList() : Me.Mode = mode
        End Sub
        Friend ReadOnly Property R As Rect
            Get
                Return Rects(0)
            End Get
        End Property
        Private Function Sub1(r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer, Optional mode As Integer = 0) As Range
            If r1 < 1 OrElse c1 < 1 OrElse r2 > Sheet.MaxRows OrElse c2 > Sheet.MaxCols Then Throw Application.Err1004("Application-defined or object-defined error")
            Return New Range(Sheet, {New Rect(r1, c1, r2, c2)}, mode)
        End Function
        ''' <summary>The cells of every area, row by row; stored cells only when the range is too large to walk.</summary>
        Friend Iterator Function CellsOf(Optional storedOnlyWhenLarge As Boolean = False) As IEnumerable(Of (Integer, Integer))
            For Each rc In Rects
                If storedOnlyWhenLarge AndAlso CLng(rc.Rows) * rc.Cols > 100000 Then
                    For Each k In Sheet.CellsIn(rc) : Yield (Worksheet.RowOf(k), Worksheet.ColOf(k)) : Next
                    Yield (rc.R1, rc.C1)
                Else
                    For i = rc.R1 To rc.R2
                        For j = rc.C1 To rc.C2 : Yield (i, j) : Next
                    Next
                End If
            Next
        End Function

        Default Public ReadOnly Property Item(RowIndex As Object, Optional ColumnIndex As Object = Nothing) As Object
            Get
                ColumnIndex = Worksheet.Opt(ColumnIndex, Nothing)
                If TypeOf RowIndex Is String AndAlso ColumnIndex Is Nothing Then
                    Dim t = XlRef.Parse(CStr(RowIndex), Sheet).R
                    Dim rr = If(Mode = 2, New Rect(1, t.C1, Sheet.MaxRows, t.C2), If(Mode = 1, New Rect(t.R1, 1, t.R2, Sheet.MaxCols), t))
                    Return New Range(Sheet, {New Rect(rr.R1 + R.R1 - 1, rr.C1 + R.C1 - 1, rr.R2 + R.R1 - 1, rr.C2 + R.C1 - 1)}, Mode)
                End If
                Dim i = CInt(RowIndex)
                If ColumnIndex Is Nothing Then
                    If Mode = 1 Then Return Sub1(R.R1 + i - 1, R.C1, R.R1 + i - 1, R.C2)
                    If Mode = 2 Then Return Sub1(R.R1, R.C1 + i - 1, R.R2, R.C1 + i - 1)
                    Return Sub1(R.R1 + (i - 1) \ R.Cols, R.C1 + (i - 1) Mod R.Cols, R.R1 + (i - 1) \ R.Cols, R.C1 + (i - 1) Mod R.Cols)
                End If
                Dim j = If(TypeOf ColumnIndex Is String, XlRef.ColNum(CStr(ColumnIndex)), CInt(ColumnIndex))
                Return Sub1(R.R1 + i - 1, R.C1 + j - 1, R.R1 + i - 1, R.C1 + j - 1)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Parts().GetEnumerator()
        End Function
        Private Iterator Function Parts() As IEnumerable(Of Range)
            For Each rc In Rects
                If Mode = 1 Then
                    For i = rc.R1 To rc.R2 : Yield Sub1(i, rc.C1, i, rc.C2) : Next
                ElseIf Mode = 2 Then
                    For j = rc.C1 To rc.C2 : Yield Sub1(rc.R1, j, rc.R2, j) : Next
                Else
                    For i = rc.R1 To rc.R2
                        For j = rc.C1 To rc.C2 : Yield Sub1(i, j, i, j) : Next
                    Next
                End If
            Next
        End Function

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Sheet, Rects)
            End Get
        End Property
        Public ReadOnly Property Rows As Range
            Get
                Return New Range(Sheet, Rects, 1)
            End Get
        End Property
        Public ReadOnly Property Columns As Range
            Get
                Return New Range(Sheet, Rects, 2)
            End Get
        End Property
        Public ReadOnly Property Count As Integer
            Get
                If Mode = 1 Then Return R.Rows
                If Mode = 2 Then Return R.Cols
                Return CInt(Math.Min(Rects.Sum(Function(x) CLng(x.Rows) * x.Cols), Integer.MaxValue))
            End Get
        End Property
        Public ReadOnly Property Row As Integer
            Get
                Return R.R1
            End Get
        End Property
        Public ReadOnly Property Column As Integer
            Get
                Return R.C1
            End Get
        End Property
        Public ReadOnly Property Worksheet As Worksheet
            Get
                Return Sheet
            End Get
        End Property
        Public ReadOnly Property Parent As Worksheet
            Get
                Return Sheet
            End Get
        End Property
        Public ReadOnly Property Application As Application
            Get
                Return Sheet.Book.App
            End Get
        End Property
        Public ReadOnly Property Areas As Areas
            Get
                Return New Areas(Rects.Select(Function(x) New Range(Sheet, {x})))
            End Get
        End Property
        Public ReadOnly Property EntireRow As Range
            Get
                Return New Range(Sheet, Rects.Select(Function(x) New Rect(x.R1, 1, x.R2, Sheet.MaxCols)))
            End Get
        End Property
        Public ReadOnly Property EntireColumn As Range
            Get
                Return New Range(Sheet, Rects.Select(Function(x) New Rect(1, x.C1, Sheet.MaxRows, x.C2)))
            End Get
        End Property
        Public Function Offset(Optional RowOffset As Object = Nothing, Optional ColumnOffset As Object = Nothing) As Range
            Dim dr = CInt(Worksheet.Opt(RowOffset, 0)), dc = CInt(Worksheet.Opt(ColumnOffset, 0))
            Return Sub1(R.R1 + dr, R.C1 + dc, R.R2 + dr, R.C2 + dc)
        End Function
        Public Function Resize(Optional RowSize As Object = Nothing, Optional ColumnSize As Object = Nothing) As Range
            Return Sub1(R.R1, R.C1, R.R1 + CInt(Worksheet.Opt(RowSize, R.Rows)) - 1, R.C1 + CInt(Worksheet.Opt(ColumnSize, R.Cols)) - 1)
        End Function
        ''' <summary>A range given relative to this one's top-left cell, as Range.Range does.</summary>
        Public ReadOnly Property Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            Get
                Dim a = Sheet.Range(Cell1, Cell2).R
                Return Sub1(a.R1 + R.R1 - 1, a.C1 + R.C1 - 1, a.R2 + R.R1 - 1, a.C2 + R.C1 - 1)
            End Get
        End Property

        Public Function Address(Optional RowAbsolute As Object = Nothing, Optional ColumnAbsolute As Object = Nothing, Optional ReferenceStyle As XlReferenceStyle = XlReferenceStyle.xlA1,
                                Optional External As Object = Nothing, Optional RelativeTo As Object = Nothing) As String
            Dim ra = CBool(Worksheet.Opt(RowAbsolute, True)), ca = CBool(Worksheet.Opt(ColumnAbsolute, True))
            Dim b = TryCast(Worksheet.Opt(RelativeTo, Nothing), Range)
            Dim s = String.Join(",", Rects.Select(Function(x) If(ReferenceStyle = XlReferenceStyle.xlR1C1,
                XlRef.R1C1(x, Sheet, ra, ca, If(b Is Nothing, 1, b.Row), If(b Is Nothing, 1, b.Column)), XlRef.A1(x, Sheet, ra, ca))))
            ' This stub never quotes the prefix, so a sheet or book name with spaces gives "[Book
            ' 1]My Sheet!$A$1". Excel gives "'[Book 1]My Sheet'!$A$1" in that case.
            If CBool(Worksheet.Opt(External, False)) Then s = "[" & Sheet.Book.Name & "]" & Sheet.Name & "!" & s
            Return s
        End Function

        ' ---- values and formulas ----
        Private Function Gather(f As Func(Of Integer, Integer, Object)) As Object
            If R.Rows = 1 AndAlso R.Cols = 1 Then Return f(R.R1, R.C1)
            Dim a = Array.CreateInstance(GetType(Object), {R.Rows, R.Cols}, {1, 1})
            For i = 1 To R.Rows
                For j = 1 To R.Cols : a.SetValue(f(R.R1 + i - 1, R.C1 + j - 1), i, j) : Next
            Next
            Return a
        End Function
        ''' <summary>Writes one value to every cell (an array cell by cell), then raises SheetChange for the range.</summary>
        Private Sub Scatter(v As Object, f As Action(Of Integer, Integer, Object))
            Sheet.CheckEdit(Me)
            Dim a = TryCast(v, Array)
            If a Is Nothing Then
                For Each p In CellsOf(v Is Nothing OrElse TypeOf v Is String AndAlso CStr(v) = "")
                    Dim m = Sheet.MergeAt(p.Item1, p.Item2)
                    If m Is Nothing OrElse m.Value.R1 = p.Item1 AndAlso m.Value.C1 = p.Item2 Then f(p.Item1, p.Item2, v)
                Next
            Else
                Dim rows = If(a.Rank = 2, a.GetLength(0), 1), cols = a.GetLength(a.Rank - 1)
                For Each rc In Rects
                    For i = 0 To Math.Min(rows, rc.Rows) - 1
                        For j = 0 To Math.Min(cols, rc.Cols) - 1
                            f(rc.R1 + i, rc.C1 + j, If(a.Rank = 2, a.GetValue(a.GetLowerBound(0) + i, a.GetLowerBound(1) + j), a.GetValue(a.GetLowerBound(0) + j)))
                        Next
                    Next
                Next
            End If
            Sheet.Book.Saved = False
            Sheet.Book.App.OnChange(Sheet, Me)
        End Sub
        ''' <summary>
        ''' RangeValueDataType is ignored here, while Excel uses it to return or take the range in
        ''' other forms, such as XML spreadsheet data.
        ''' </summary>
        Public Property Value(Optional RangeValueDataType As Object = Nothing) As Object
            Get
                Return Gather(Function(i, j) Sheet.GetValue(i, j, False))
            End Get
            Set(v As Object)
                Scatter(v, AddressOf Sheet.WriteInput)
            End Set
        End Property
        Public Property Value2 As Object
            Get
                Return Gather(Function(i, j) Sheet.GetValue(i, j, True))
            End Get
            Set(v As Object)
                Scatter(v, AddressOf Sheet.WriteInput)
            End Set
        End Property
        Public Property Formula As Object
            Get
                Return Gather(AddressOf Sheet.GetFormula)
            End Get
            Set(v As Object)
                Scatter(v, AddressOf Sheet.WriteInput)
            End Set
        End Property
        Public Property FormulaArray As Object
            Get
                Return Sheet.GetFormula(R.R1, R.C1)
            End Get
            Set(v As Object)
                ' This stub writes a plain formula, adjusted by position like any other, into each
                ' cell. Excel enters one array formula that spans the whole range.
                Formula = v
            End Set
        End Property
        Public Property FormulaR1C1 As Object
            Get
                Return Gather(Function(i, j) XlRef.ToR1C1(CStr(Sheet.GetFormula(i, j)), i, j))
            End Get
            Set(v As Object)
                Scatter(v, Sub(i, j, x) Sheet.WriteInput(i, j, If(TypeOf x Is String, XlRef.FromR1C1(CStr(x), i, j), x)))
            End Set
        End Property
        Public ReadOnly Property Text As Object
            Get
                Return Common(Function(i, j) Sheet.GetText(i, j))
            End Get
        End Property
        Public ReadOnly Property HasFormula As Object
            Get
                Return Common(Function(i, j) Sheet.Cell(i, j)?.Formula IsNot Nothing, True)
            End Get
        End Property
        ''' <summary>
        ''' This is always False in this stub. Excel gives True for a cell that is part of an array
        ''' formula.
        ''' </summary>
        Public ReadOnly Property HasArray As Object = False
        Public ReadOnly Property PrefixCharacter As String
            Get
                Return If(Sheet.Cell(R.R1, R.C1)?.Prefix, "")
            End Get
        End Property
        Public Sub ClearContents()
            Scatter(Nothing, AddressOf Sheet.WriteInput)
        End Sub
        Public Sub Clear()
            ClearContents()
            For Each rc In Rects
                For Each k In Sheet.CellsIn(rc) : Sheet.Store(k).Fmt = Nothing : Next
            Next
        End Sub

        ''' <summary>The common value of f over the cells, or DBNull when they differ (Excel's Null for a mixed range).</summary>
        Private Function Common(f As Func(Of Integer, Integer, Object), Optional large As Boolean = False) As Object
            Dim first As Object = Nothing, seen = False
            For Each p In CellsOf(True)
                Dim v = f(p.Item1, p.Item2)
                If Not seen Then
                    first = v : seen = True
                ElseIf Not Equals(v, first) Then
                    Return DBNull.Value
                End If
            Next
            Return first
        End Function
        Friend Function GetFmt(k As String) As Object
            Return Common(Function(i, j) Sheet.Fmt(i, j, k))
        End Function
        Friend Sub SetFmt(k As String, v As Object)
            Sheet.CheckFormat()
            For Each rc In Rects : Sheet.SetFmt(rc, k, v) : Next
            Sheet.Book.Saved = False
        End Sub

        ' ---- merged cells ----
        Public ReadOnly Property MergeArea As Range
            Get
                Dim m = Sheet.MergeAt(R.R1, R.C1)
                Return If(m Is Nothing, Sub1(R.R1, R.C1, R.R1, R.C1), New Range(Sheet, {m.Value}))
            End Get
        End Property
        ''' <summary>True when the range lies in merged areas, False when it touches none, else DBNull.</summary>
        Public Property MergeCells As Object
            Get
                Dim hits = Sheet.Merges.Where(Function(m) Rects.Any(Function(x) x.Intersects(m))).ToList()
                If hits.Count = 0 Then Return False
                Return If(Rects.All(Function(x) hits.Any(Function(m) m.R1 <= x.R1 AndAlso m.C1 <= x.C1 AndAlso m.R2 >= x.R2 AndAlso m.C2 >= x.C2)), CObj(True), DBNull.Value)
            End Get
            Set(v As Object)
                If CBool(v) Then Merge() Else UnMerge()
            End Set
        End Property
        ''' <summary>Merges each area into one cell, keeping the top-left value (Across: each row apart).</summary>
        Public Sub Merge(Optional Across As Object = Nothing)
            Sheet.CheckFormat()
            For Each rc In Rects.ToList()
                Dim parts = If(CBool(Worksheet.Opt(Across, False)), Enumerable.Range(rc.R1, rc.Rows).Select(Function(i) New Rect(i, rc.C1, i, rc.C2)), {rc})
                For Each p In parts
                    Sheet.Merges.RemoveAll(Function(m) m.Intersects(p))
                    For Each k In Sheet.CellsIn(p)
                        If k <> Worksheet.Key(p.R1, p.C1) Then Sheet.Store(k).Value = Nothing : Sheet.Store(k).Formula = Nothing
                    Next
                    If p.Rows * p.Cols > 1 Then Sheet.Merges.Add(p)
                Next
            Next
            Sheet.Book.Saved = False
        End Sub
        Public Sub UnMerge()
            Sheet.CheckFormat()
            Sheet.Merges.RemoveAll(Function(m) Rects.Any(Function(x) x.Intersects(m)))
        End Sub

        ' ---- formats ----
        Public ReadOnly Property Font As Font
            Get
                Return New Font(Me, "Font.")
            End Get
        End Property
        Public ReadOnly Property Interior As Interior
            Get
                Return New Interior(Me, "Interior.")
            End Get
        End Property
        Public ReadOnly Property Borders As Borders
            Get
                Return New Borders(Me)
            End Get
        End Property
        Public ReadOnly Property Characters(Optional Start As Object = Nothing, Optional Length As Object = Nothing) As Characters
            Get
                Return New Characters(Me, Nothing, CInt(Worksheet.Opt(Start, 1)), CInt(Worksheet.Opt(Length, -1)))
            End Get
        End Property
        Public ReadOnly Property Validation As Validation
            Get
                Return New Validation(Me)
            End Get
        End Property
        ''' <summary>
        ''' Each Range object gets its own new list here, so conditions added through one Range
        ''' object are not seen through another for the same cells. In Excel they belong to the
        ''' cells.
        ''' </summary>
        Public ReadOnly Property FormatConditions As New FormatConditions
        Public ReadOnly Property Hyperlinks As Hyperlinks
            Get
                Return New Hyperlinks(Sheet, Me)
            End Get
        End Property
        Public Property NumberFormat As Object
            Get
                Return GetFmt("NumberFormat")
            End Get
            Set(v As Object)
                SetFmt("NumberFormat", v)
            End Set
        End Property
        ''' <summary>
        ''' This stub gives and stores exactly the same text as NumberFormat. Excel translates
        ''' NumberFormatLocal into the user's language, for example its decimal sign and date codes.
        ''' </summary>
        Public Property NumberFormatLocal As Object
            Get
                Return GetFmt("NumberFormat")
            End Get
            Set(v As Object)
                SetFmt("NumberFormat", v)
            End Set
        End Property
        Public Property Locked As Object
            Get
                Return GetFmt("Locked")
            End Get
            Set(v As Object)
                If Sheet.ProtectContents Then Throw Application.Err1004("Unable to set the Locked property of the Range class")
                SetFmt("Locked", v)
            End Set
        End Property
        Public Property FormulaHidden As Object
            Get
                Return GetFmt("FormulaHidden")
            End Get
            Set(v As Object)
                SetFmt("FormulaHidden", v)
            End Set
        End Property
        Public Property HorizontalAlignment As Object
            Get
                Return GetFmt("HorizontalAlignment")
            End Get
            Set(v As Object)
                SetFmt("HorizontalAlignment", v)
            End Set
        End Property
        Public Property VerticalAlignment As Object
            Get
                Return GetFmt("VerticalAlignment")
            End Get
            Set(v As Object)
                SetFmt("VerticalAlignment", v)
            End Set
        End Property
        Public Property WrapText As Object
            Get
                Return GetFmt("WrapText")
            End Get
            Set(v As Object)
                SetFmt("WrapText", v)
            End Set
        End Property
        Public Property Orientation As Object
            Get
                Return GetFmt("Orientation")
            End Get
            Set(v As Object)
                SetFmt("Orientation", v)
            End Set
        End Property
        Public Property AddIndent As Object
            Get
                Return GetFmt("AddIndent")
            End Get
            Set(v As Object)
                SetFmt("AddIndent", v)
            End Set
        End Property
        Public Property IndentLevel As Object
            Get
                Return GetFmt("IndentLevel")
            End Get
            Set(v As Object)
                SetFmt("IndentLevel", v)
            End Set
        End Property
        Public Property ShrinkToFit As Object
            Get
                Return GetFmt("ShrinkToFit")
            End Get
            Set(v As Object)
                SetFmt("ShrinkToFit", v)
            End Set
        End Property
        Public Property ReadingOrder As Object
            Get
                Return GetFmt("ReadingOrder")
            End Get
            Set(v As Object)
                SetFmt("ReadingOrder", v)
            End Set
        End Property
        ''' <summary>Whether the cells may be changed: not locked, or the sheet not protected.</summary>
        Public ReadOnly Property AllowEdit As Object
            Get
                Return Not Sheet.ProtectContents OrElse Not CellsOf(True).Any(Function(p) CBool(Sheet.Fmt(p.Item1, p.Item2, "Locked")))
            End Get
        End Property

        ' ---- comments ----
        Public Function AddComment(Optional Text As Object = Nothing) As Comment
            If Comment IsNot Nothing Then Throw Application.Err1004("AddComment method of Range class failed")
            Sheet.Cell(R.R1, R.C1, True).Note = CStr(If(Worksheet.Opt(Text, ""), ""))
            Return Comment
        End Function
        Public ReadOnly Property Comment As Comment
            Get
                Return If(Sheet.Cell(R.R1, R.C1)?.Note Is Nothing, Nothing, New Comment With {.Cell = Sub1(R.R1, R.C1, R.R1, R.C1)})
            End Get
        End Property

        ' ---- rows, columns and sizes ----
        Private ReadOnly Property WholeRows As Boolean
            Get
                Return R.C1 = 1 AndAlso R.C2 >= Sheet.MaxCols
            End Get
        End Property
        Private ReadOnly Property WholeCols As Boolean
            Get
                Return R.R1 = 1 AndAlso R.R2 >= Sheet.MaxRows
            End Get
        End Property
        ''' <summary>Hidden rows (for whole rows) or columns (for whole columns): True, False, or DBNull when mixed.</summary>
        Public Property Hidden As Object
            Get
                If Not WholeRows AndAlso Not WholeCols Then Throw Application.Err1004("Unable to get the Hidden property of the Range class")
                Dim hs = If(WholeRows, Enumerable.Range(R.R1, R.Rows).Select(Function(i) Sheet.HiddenRows.Contains(i)), Enumerable.Range(R.C1, R.Cols).Select(Function(i) Sheet.HiddenCols.Contains(i))).Distinct().ToList()
                Return If(hs.Count = 1, CObj(hs(0)), DBNull.Value)
            End Get
            Set(v As Object)
                If Not WholeRows AndAlso Not WholeCols Then Throw Application.Err1004("Unable to set the Hidden property of the Range class")
                For Each rc In Rects
                    Dim s = If(WholeRows, Sheet.HiddenRows, Sheet.HiddenCols), a = If(WholeRows, rc.R1, rc.C1), b = If(WholeRows, rc.R2, rc.C2)
                    For i = a To b
                        If CBool(v) Then s.Add(i) Else s.Remove(i)
                    Next
                Next
            End Set
        End Property
        Public Property RowHeight As Object
            Get
                Dim hs = Enumerable.Range(R.R1, Math.Min(R.Rows, 65536)).Select(AddressOf Sheet.RowHeight).Distinct().ToList()
                Return If(hs.Count = 1, CObj(hs(0)), DBNull.Value)
            End Get
            Set(v As Object)
                For i = R.R1 To R.R2 : Sheet.RowHeights(i) = CDbl(v) : Next
            End Set
        End Property
        Public Property ColumnWidth As Object
            Get
                Dim ws = Enumerable.Range(R.C1, R.Cols).Select(AddressOf Sheet.ColWidth).Distinct().ToList()
                Return If(ws.Count = 1, CObj(ws(0)), DBNull.Value)
            End Get
            Set(v As Object)
                For i = R.C1 To R.C2 : Sheet.ColWidths(i) = CDbl(v) : Next
            End Set
        End Property
        Public ReadOnly Property UseStandardHeight As Object
            Get
                Return Not Enumerable.Range(R.R1, Math.Min(R.Rows, 65536)).Any(AddressOf Sheet.RowHeights.ContainsKey)
            End Get
        End Property
        Public ReadOnly Property Height As Object
            Get
                Return Enumerable.Range(R.R1, R.Rows).Sum(Function(i) Sheet.RowHeight(i))
            End Get
        End Property
        Public ReadOnly Property Width As Object
            Get
                Return Enumerable.Range(R.C1, R.Cols).Sum(Function(i) Sheet.ColPoints(i))
            End Get
        End Property
        Public ReadOnly Property Top As Object
            Get
                Return Sheet.TopOf(R.R1)
            End Get
        End Property
        Public ReadOnly Property Left As Object
            Get
                Return Sheet.LeftOf(R.C1)
            End Get
        End Property
        ''' <summary>Fits rows to one line of the standard font and columns to their longest text.</summary>
        Public Sub AutoFit()
            If Mode = 2 OrElse WholeCols Then
                For j = R.C1 To R.C2
                    Dim n = Sheet.Store.Keys.Where(Function(k) Worksheet.ColOf(k) = j AndAlso R.Contains(Worksheet.RowOf(k), j)).Select(Function(k) Sheet.GetText(Worksheet.RowOf(k), j).Length).DefaultIfEmpty(0).Max()
                    If n = 0 Then Sheet.ColWidths.Remove(j) Else Sheet.ColWidths(j) = n + 0.71
                Next
            Else
                For i = R.R1 To R.R2 : Sheet.RowHeights.Remove(i) : Next
            End If
        End Sub

        ' ---- selection ----
        Public Sub [Select]()
            Dim book = Sheet.Book
            If book.App.Active IsNot book OrElse book.ActiveSheet IsNot Sheet Then Throw Application.Err1004("Select method of Range class failed")
            Sheet.SelectionAddress = Address()
            Sheet.ActiveCellAddress = Sub1(R.R1, R.C1, R.R1, R.C1).Address()
            book.App.OnSelectionChange(Sheet, Me)
        End Sub
        Public Sub Activate()
            ' This stub always selects the range. In Excel, activating a cell inside the current
            ' selection only moves the active cell and keeps the selection.
            [Select]()
        End Sub
        Public ReadOnly Property Name As Object
            Get
                Dim a = "=" & Sheet.Name & "!" & Address()
                Dim n = Sheet.Book.AllNames.FirstOrDefault(Function(x) CStr(x.RefersTo).Replace("'", "") = a)
                If n Is Nothing Then Throw Application.Err1004("Unable to get the Name property of the Range class")
                Return n
            End Get
        End Property

        ' ---- copy, insert, delete ----
        ''' <summary>Copies values, formulas (their relative references moved) and formats to Destination, or keeps them for Paste
        ''' and puts their text on the clipboard as Excel does: the cells' texts tab-separated, each row ending in CRLF.</summary>
        Public Function Copy(Optional Destination As Object = Nothing) As Object
            Dim d = TryCast(Worksheet.Opt(Destination, Nothing), Range)
            If d Is Nothing Then
                Sheet.Book.App.CopySource = Me
                Dim used = Sheet.UsedRange.R
                Dim rows = Enumerable.Range(R.R1, Math.Max(1, Math.Min(R.R2, used.R2) - R.R1 + 1)), cols = Enumerable.Range(R.C1, Math.Max(1, Math.Min(R.C2, used.C2) - R.C1 + 1))
                Sheet.Book.App.CopyText = String.Concat(rows.Select(Function(i) String.Join(vbTab, cols.Select(Function(j) Sheet.GetText(i, j))) & vbCrLf))
                System.Windows.Forms.Clipboard.SetText(Sheet.Book.App.CopyText)
            Else
                CopyTo(d, XlPasteType.xlPasteAll)
            End If
            Return True
        End Function
        Private Sub CopyTo(d As Range, what As XlPasteType)
            Dim tgt = d.Sheet
            Dim snap = CellsOf().Select(Function(p) (p.Item1 - R.R1, p.Item2 - R.C1, Sheet.Cell(p.Item1, p.Item2), Sheet.GetValue(p.Item1, p.Item2, True))).ToList()
            Dim fmts = snap.Select(Function(s) (s.Item1, s.Item2, s.Item3?.Fmt)).ToList()
            Dim fill = If(what = XlPasteType.xlPasteFormats, Nothing, Array.CreateInstance(GetType(Object), R.Rows, R.Cols))
            For Each s In snap
                Dim x = s.Item3
                Dim v = If(x Is Nothing, Nothing, If(x.Formula IsNot Nothing AndAlso what <> XlPasteType.xlPasteValues,
                    XlRef.FromR1C1(XlRef.ToR1C1(x.Formula, s.Item1 + R.R1, s.Item2 + R.C1), d.Row + s.Item1, d.Column + s.Item2), s.Item4))
                If fill IsNot Nothing AndAlso s.Item1 < R.Rows AndAlso s.Item2 < R.Cols Then fill.SetValue(v, s.Item1, s.Item2)
            Next
            Dim target = d.Resize(R.Rows, R.Cols)
            If what = XlPasteType.xlPasteAll OrElse what = XlPasteType.xlPasteFormats Then
                target.Sheet.CheckFormat()
                For Each f In fmts
                    Dim c = tgt.Cell(d.Row + f.Item1, d.Column + f.Item2, f.Item3 IsNot Nothing)
                    If c IsNot Nothing Then c.Fmt = If(f.Item3 Is Nothing, Nothing, New Dictionary(Of String, Object)(f.Item3))
                Next
                For Each m In Sheet.Merges.Where(Function(x) R.Contains(x.R1, x.C1) AndAlso R.Contains(x.R2, x.C2)).ToList()
                    tgt.Merges.RemoveAll(Function(x) x.Intersects(New Rect(m.R1 - R.R1 + d.Row, m.C1 - R.C1 + d.Column, m.R2 - R.R1 + d.Row, m.C2 - R.C1 + d.Column)))
                    tgt.Merges.Add(New Rect(m.R1 - R.R1 + d.Row, m.C1 - R.C1 + d.Column, m.R2 - R.R1 + d.Row, m.C2 - R.C1 + d.Column))
                Next
            End If
            If fill IsNot Nothing Then target.Value2 = fill
        End Sub
        ''' <summary>Pastes what Copy kept onto this range, while Excel's copy is on the clipboard.</summary>
        Public Function PasteSpecial(Optional Paste As XlPasteType = XlPasteType.xlPasteAll, Optional Operation As Object = Nothing, Optional SkipBlanks As Object = Nothing, Optional Transpose As Object = Nothing) As Object
            Dim src = Sheet.Book.App.CopySource
            If Sheet.Book.App.CutCopyMode = 0 Then Throw Application.Err1004("PasteSpecial method of Range class failed")
            ' Operation, SkipBlanks and Transpose are ignored here, while Excel adds or multiplies
            ' into the target, skips blank source cells or swaps rows and columns as asked.
            src.CopyTo(Me, Paste)
            Return True
        End Function

        ''' <summary>Inserts cells, shifting the others down (xlShiftDown, -4121) or right (xlShiftToRight, -4161).</summary>
        Public Function Insert(Optional Shift As Object = Nothing, Optional CopyOrigin As Object = Nothing) As Object
            Sheet.CheckEdit(Me)
            Dim down = If(WholeRows, True, If(WholeCols, False, CInt(Worksheet.Opt(Shift, XlDirection.xlDown)) = XlDirection.xlDown))
            ' CopyOrigin is ignored here. In Excel it chooses whether the inserted cells take
            ' their format from the cells above or left, or from those below or right.
            If down Then Sheet.Shift(True, R.R1, R.Rows, R.C1, R.C2) Else Sheet.Shift(False, R.C1, R.Cols, R.R1, R.R2)
            Return True
        End Function
        ''' <summary>Deletes the cells, shifting the others up (xlShiftUp, -4162) or left (xlShiftToLeft, -4159).</summary>
        Public Function Delete(Optional Shift As Object = Nothing) As Object
            Sheet.CheckEdit(Me)
            For Each rc In Rects.OrderByDescending(Function(x) x.R1).ThenByDescending(Function(x) x.C1)
                Dim up = If(rc.C1 = 1 AndAlso rc.C2 >= Sheet.MaxCols, True, If(rc.R1 = 1 AndAlso rc.R2 >= Sheet.MaxRows, False, CInt(Worksheet.Opt(Shift, XlDirection.xlUp)) = XlDirection.xlUp))
                If up Then Sheet.Shift(True, rc.R1, -rc.Rows, rc.C1, rc.C2) Else Sheet.Shift(False, rc.C1, -rc.Cols, rc.R1, rc.R2)
            Next
            Return True
        End Function

        ' ---- search ----
        ''' <summary>The next cell after After (in the given order, wrapping round) whose value or formula holds What;
        ''' Nothing when none does. With SearchFormat the cell must also match Application.FindFormat.</summary>
        Public Function Find(What As Object, Optional After As Object = Nothing, Optional LookIn As Object = Nothing, Optional LookAt As Object = Nothing,
                             Optional SearchOrder As Object = Nothing, Optional SearchDirection As XlSearchDirection = XlSearchDirection.xlNext,
                             Optional MatchCase As Object = Nothing, Optional MatchByte As Object = Nothing, Optional SearchFormat As Object = Nothing) As Range
            ' MatchByte is ignored here, while Excel uses it to match double-byte characters only
            ' to double-byte characters.
            Dim args = New Object() {What, LookIn, LookAt, SearchOrder, SearchDirection, MatchCase, SearchFormat}
            Sheet.Book.App.LastFind = args
            Return FindFrom(TryCast(Worksheet.Opt(After, Nothing), Range), args)
        End Function
        Public Function FindNext(Optional After As Object = Nothing) As Range
            Return FindFrom(TryCast(Worksheet.Opt(After, Nothing), Range), Sheet.Book.App.LastFind)
        End Function
        Private Function FindFrom(after As Range, a As Object()) As Range
            Dim what = CStr(If(Worksheet.Opt(a(0), ""), "")), formulas = CInt(Worksheet.Opt(a(1), XlFindLookIn.xlFormulas)) = XlFindLookIn.xlFormulas
            Dim whole = CInt(Worksheet.Opt(a(2), XlLookAt.xlPart)) = XlLookAt.xlWhole, byCols = CInt(Worksheet.Opt(a(3), XlSearchOrder.xlByRows)) = XlSearchOrder.xlByColumns
            Dim cmp = If(CBool(Worksheet.Opt(a(5), False)), StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
            ' With SearchFormat, only the merged state of Application.FindFormat is compared here.
            ' Excel compares every format property set on FindFormat, such as font, fill and
            ' number format.
            Dim fmt = If(CBool(Worksheet.Opt(a(6), False)), Sheet.Book.App.FindFormat.MergeCells, Nothing)
            Dim keys As IEnumerable(Of Long) = Rects.SelectMany(Function(x) If(what = "" AndAlso fmt IsNot Nothing,
                Sheet.Merges.Where(Function(m) x.Contains(m.R1, m.C1)).Select(Function(m) Worksheet.Key(m.R1, m.C1)), Sheet.CellsIn(x))).Distinct()
            If fmt IsNot Nothing AndAlso what <> "" Then keys = keys.Where(Function(k) CBool(fmt) = Sheet.MergeAt(Worksheet.RowOf(k), Worksheet.ColOf(k)).HasValue)
            Dim order = Function(k As Long) If(byCols, CLng(Worksheet.ColOf(k)) << 24 Or Worksheet.RowOf(k), k)
            Dim hits = keys.Where(Function(k)
                                      If what = "" Then Return fmt IsNot Nothing
                                      Dim t = If(formulas, CStr(Sheet.GetFormula(Worksheet.RowOf(k), Worksheet.ColOf(k))), Sheet.GetText(Worksheet.RowOf(k), Worksheet.ColOf(k)))
                                      Return If(whole, String.Equals(t, what, cmp), t.IndexOf(what, cmp) >= 0)
                                  End Function).OrderBy(order).ToList()
            If hits.Count = 0 Then Return Nothing
            If CInt(a(4)) = XlSearchDirection.xlPrevious Then hits.Reverse()
            ' Without After, the search here starts before the first hit, so the range's top-left
            ' cell can be returned first. Excel starts after the top-left cell and reaches it only
            ' after wrapping round.
            Dim start = If(after Is Nothing, hits(0) - 1, order(Worksheet.Key(after.Row, after.Column)))
            Dim nxt = hits.FirstOrDefault(Function(k) If(CInt(a(4)) = XlSearchDirection.xlPrevious, order(k) < start, order(k) > start))
            If nxt = 0 Then nxt = hits(0)
            Return Sub1(Worksheet.RowOf(nxt), Worksheet.ColOf(nxt), Worksheet.RowOf(nxt), Worksheet.ColOf(nxt))
        End Function

        ''' <summary>The cells of a kind (formulas, constants, blanks, validation, visible, last cell); a single cell searches
        ''' the used range, as in Excel. Raises an error when there are none.</summary>
        Public Function SpecialCells(Type As XlCellType, Optional Value As Object = Nothing) As Range
            ' Value is ignored here, while Excel uses it to keep only constants or formulas of
            ' given kinds: numbers, text, logical values or errors.
            Dim used = Sheet.UsedRange.R
            If Type = XlCellType.xlCellTypeLastCell Then Return Sub1(used.R2, used.C2, used.R2, used.C2)
            Dim scope = If(Count = 1, {used}.ToList(), Rects.Where(Function(x) x.Intersects(used)).Select(Function(x) New Rect(Math.Max(x.R1, used.R1), Math.Max(x.C1, used.C1), Math.Min(x.R2, used.R2), Math.Min(x.C2, used.C2))).ToList())
            Dim test As Func(Of Integer, Integer, Boolean)
            Select Case Type
                Case XlCellType.xlCellTypeFormulas : test = Function(i, j) Sheet.Cell(i, j)?.Formula IsNot Nothing
                Case XlCellType.xlCellTypeConstants : test = Function(i, j) Sheet.Cell(i, j)?.Formula Is Nothing AndAlso Sheet.Cell(i, j)?.Value IsNot Nothing
                Case XlCellType.xlCellTypeBlanks : test = Function(i, j) Sheet.Cell(i, j)?.Value Is Nothing AndAlso Sheet.Cell(i, j)?.Formula Is Nothing
                Case XlCellType.xlCellTypeAllValidation : test = Function(i, j) Sheet.Fmt(i, j, "Validation") IsNot Nothing
                ' Every type not named above, such as comments, same formats or conditional
                ' formats, is tested here as visibility. Excel finds the cells of that kind.
                Case Else : test = Function(i, j) Not Sheet.HiddenRows.Contains(i) AndAlso Not Sheet.HiddenCols.Contains(j)
            End Select
            If Type = XlCellType.xlCellTypeVisible AndAlso Count > 1 Then scope = Rects
            Dim found As New List(Of Rect)
            For Each rc In scope
                For i = rc.R1 To rc.R2
                    Dim j = rc.C1
                    While j <= rc.C2
                        If test(i, j) Then
                            Dim e = j
                            While e < rc.C2 AndAlso test(i, e + 1) : e += 1 : End While
                            found.Add(New Rect(i, j, i, e)) : j = e
                        End If
                        j += 1
                    End While
                Next
            Next
            If found.Count = 0 Then Throw Application.Err1004("No cells were found.")
            ' rows that run over the same columns join into one area
            For i = found.Count - 1 To 1 Step -1
                Dim a = found(i - 1), b = found(i)
                If a.C1 = b.C1 AndAlso a.C2 = b.C2 AndAlso a.R2 + 1 = b.R1 Then found(i - 1) = New Rect(a.R1, a.C1, b.R2, a.C2) : found.RemoveAt(i)
            Next
            Return New Range(Sheet, found)
        End Function

        ''' <summary>Filters the list in place: hides the rows below its header that match no row of the criteria
        ''' (one row of criteria: all its cells must match; a criterion is a value, or =, &lt;&gt;, &gt;, &lt;, &gt;=, &lt;= and a value).</summary>
        Public Function AdvancedFilter(Action As XlFilterAction, Optional CriteriaRange As Object = Nothing, Optional CopyToRange As Object = Nothing, Optional Unique As Object = Nothing) As Object
            ' Action, CopyToRange and Unique are ignored here, so the list is always filtered in
            ' place and duplicates stay. Excel can copy the matching rows to CopyToRange and drop
            ' duplicate records.
            Dim crit = TryCast(Worksheet.Opt(CriteriaRange, Nothing), Range)
            Dim heads = Enumerable.Range(R.C1, R.Cols).ToDictionary(Function(j) Sheet.GetText(R.R1, j).ToUpperInvariant(), Function(j) j)
            For i = R.R1 + 1 To R.R2
                Dim ok = crit Is Nothing
                For ci = crit?.Row + 1 To crit?.R.R2
                    Dim rowOk = True
                    For cj = crit.Column To crit.R.C2
                        Dim cond = crit.Sheet.GetText(ci, cj), h = crit.Sheet.GetText(crit.Row, cj).ToUpperInvariant()
                        If cond <> "" AndAlso heads.ContainsKey(h) AndAlso Not Matches(Sheet.GetValue(i, heads(h), True), cond) Then rowOk = False
                    Next
                    ok = ok OrElse rowOk
                Next
                If Not ok Then Sheet.HiddenRows.Add(i) : Sheet.FilterRows.Add(i)
            Next
            Return True
        End Function
        Private Shared Function Matches(v As Object, cond As String) As Boolean
            Dim m = Regex.Match(cond, "^(<>|>=|<=|=|>|<)?(.*)$")
            Dim op = m.Groups(1).Value, t = m.Groups(2).Value, d As Double
            Dim c = If(TypeOf v Is Double AndAlso Double.TryParse(t, d), CDbl(v).CompareTo(d), String.Compare(CStr(If(v, "")), t, StringComparison.OrdinalIgnoreCase))
            Select Case op
                Case "" : Return If(TypeOf v Is Double, c = 0, CStr(If(v, "")).StartsWith(t, StringComparison.OrdinalIgnoreCase))
                Case "=" : Return c = 0
                Case "<>" : Return c <> 0
                Case ">" : Return c > 0
                Case "<" : Return c < 0
                Case ">=" : Return c >= 0
                Case Else : Return c <= 0
            End Select
        End Function

        Public Sub PrintOut(Optional From As Object = Nothing, Optional [To] As Object = Nothing, Optional Copies As Object = Nothing, Optional Preview As Object = Nothing)
            If Sheet.Book.App.OnBeforePrint(Sheet.Book) Then Return
            ' This stub prints nothing and only records the book, sheet and address in the
            ' application's PrintLog. From, To, Copies and Preview are ignored, while Excel
            ' honours them.
            Sheet.Book.App.PrintLog.Add(Sheet.Book.Name & "!" & Sheet.Name & "!" & Address())
        End Sub
    End Class

    Public Class Areas
        Inherits Microsoft.Office.Core.OfficeList(Of Range)
        Friend Sub New(rs As IEnumerable(Of Range))
            MyBase.New(Function(x) x.Address())
            List.AddRange(rs)
        End Sub
    End Class
End Namespace
