' Stands in for Excel's cell format objects (Font, Interior, Borders, Characters, Validation, FormatConditions) and
' hyperlinks (Microsoft.Office.Interop.Excel). Each reads and writes the formats kept on the cells of its range:
' a common value, or DBNull when the cells differ, as Excel gives Null.
Imports System.Runtime.CompilerServices

Namespace Microsoft.Office.Interop.Excel
    ''' <summary>A group of format properties of a range, stored on its cells under a prefix ("Font.", "Interior.", "B9.").</summary>
    Public MustInherit Class RangePart
        Friend ReadOnly Rng As Range, Pre As String
        Friend Sub New(rng As Range, pre As String)
            Me.Rng = rng : Me.Pre = pre
        End Sub
        Protected Overridable Function G(<CallerMemberName> Optional k As String = "") As Object
            Return Rng.GetFmt(Pre & k)
        End Function
        Protected Overridable Sub S(v As Object, <CallerMemberName> Optional k As String = "")
            Rng.SetFmt(Pre & k, v)
        End Sub
        ''' <summary>Sets Color and ColorIndex together, as Excel keeps them in step.</summary>
        Protected Sub SetColor(v As Object, isIndex As Boolean)
            If isIndex Then
                S(v, "ColorIndex")
                If CInt(v) > 0 Then S(XlRef.IndexColor(CInt(v)), "Color")
            Else
                S(CDbl(v), "Color") : S(XlRef.ColorIndexOf(CDbl(v)), "ColorIndex")
            End If
        End Sub
        Public ReadOnly Property Parent As Object
            Get
                Return Rng
            End Get
        End Property
    End Class

    Public Class Font
        Inherits RangePart
        Friend Sub New(rng As Range, pre As String)
            MyBase.New(rng, pre)
        End Sub
        Public Property Name As Object
            Get
                Return G()
            End Get
            Set(v As Object)
                S(v)
            End Set
        End Property
        Public Property Size As Object
            Get
                Return G()
            End Get
            Set(v As Object)
                S(CDbl(v))
            End Set
        End Property
        Public Property Bold As Object
            Get
                Return G()
            End Get
            Set(v As Object)
                S(CBool(v)) : S(Style(CBool(v), Italic), "FontStyle")
            End Set
        End Property
        Public Property Italic As Object
            Get
                Return G()
            End Get
            Set(v As Object)
                S(CBool(v)) : S(Style(Bold, CBool(v)), "FontStyle")
            End Set
        End Property
        Private Shared Function Style(b As Object, i As Object) As String
            Return If(Equals(b, True), If(Equals(i, True), "Bold Italic", "Bold"), If(Equals(i, True), "Italic", "Regular"))
        End Function
        Public Property FontStyle As Object
            Get
                Return G()
            End Get
            Set(v As Object)
                S(v) : S(CStr(v).Contains("Bold"), "Bold") : S(CStr(v).Contains("Italic"), "Italic")
            End Set
        End Property
        Public Property Underline As Object
            Get
                Return G()
            End Get
            Set(v As Object)
                S(If(TypeOf v Is Boolean, If(CBool(v), 2, -4142), v))
            End Set
        End Property
        Public Property Strikethrough As Object
            Get
                Return G()
            End Get
            Set(v As Object)
                S(v)
            End Set
        End Property
        Public Property Subscript As Object
            Get
                Return G()
            End Get
            Set(v As Object)
                S(v)
            End Set
        End Property
        Public Property Superscript As Object
            Get
                Return G()
            End Get
            Set(v As Object)
                S(v)
            End Set
        End Property
        Public Property Color As Object
            Get
                Return G()
            End Get
            Set(v As Object)
                SetColor(v, False)
            End Set
        End Property
        Public Property ColorIndex As Object
            Get
                Return G()
            End Get
            Set(v As Object)
                SetColor(v, True)
            End Set
        End Property
    End Class

    Public Class Interior
        Inherits RangePart
        Friend Sub New(rng As Range, pre As String)
            MyBase.New(rng, pre)
        End Sub
        Public Property Color As Object
            Get
                Return G()
            End Get
            Set(v As Object)
                SetColor(v, False) : S(XlPattern.xlPatternSolid, "Pattern")
            End Set
        End Property
        Public Property ColorIndex As Object
            Get
                Return G()
            End Get
            Set(v As Object)
                SetColor(v, True) : S(If(CInt(v) > 0, XlPattern.xlPatternSolid, XlPattern.xlPatternNone), "Pattern")
                If CInt(v) < 0 Then S(16777215.0, "Color")
            End Set
        End Property
        Public Property Pattern As Object
            Get
                Return G()
            End Get
            Set(v As Object)
                S(v)
            End Set
        End Property
        Public Property PatternColor As Object
            Get
                Return G()
            End Get
            Set(v As Object)
                S(v)
            End Set
        End Property
        Public Property PatternColorIndex As Object
            Get
                Return G()
            End Get
            Set(v As Object)
                S(v)
            End Set
        End Property
        ''' <summary>The gradient of a gradient fill (LinearGradient or RectangularGradient); Nothing for a plain fill.</summary>
        Public ReadOnly Property Gradient As Object
            Get
                Return G()
            End Get
        End Property
    End Class

    ''' <summary>One edge of the cells of a range: its line kept on the cells that edge belongs to.</summary>
    Public Class Border
        Inherits RangePart
        Private ReadOnly _idx As Integer
        Friend Sub New(rng As Range, idx As Integer)
            MyBase.New(rng, "")
            _idx = idx
        End Sub
        ''' <summary>The (cells, stored edge) pairs this border stands for: an outer edge on the outer cells, an inner one on both sides.</summary>
        Private Iterator Function Targets() As IEnumerable(Of (Range, Integer))
            Dim r = Rng.R, sh = Rng.Sheet
            Dim part = Function(r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer) New Range(sh, {New Rect(r1, c1, r2, c2)})
            Select Case _idx
                Case 7 : Yield (part(r.R1, r.C1, r.R2, r.C1), 7)
                Case 8 : Yield (part(r.R1, r.C1, r.R1, r.C2), 8)
                Case 9 : Yield (part(r.R2, r.C1, r.R2, r.C2), 9)
                Case 10 : Yield (part(r.R1, r.C2, r.R2, r.C2), 10)
                Case 11
                    If r.Cols > 1 Then Yield (part(r.R1, r.C1, r.R2, r.C2 - 1), 10) : Yield (part(r.R1, r.C1 + 1, r.R2, r.C2), 7)
                Case 12
                    If r.Rows > 1 Then Yield (part(r.R1, r.C1, r.R2 - 1, r.C2), 9) : Yield (part(r.R1 + 1, r.C1, r.R2, r.C2), 8)
                Case Else : Yield (Rng, _idx)
            End Select
        End Function
        ''' <summary>A line that is no cell's edge (a chart's or a series'), kept on its own.</summary>
        Friend Sub New()
            MyBase.New(Nothing, "")
        End Sub
        Private ReadOnly _own As New Dictionary(Of String, Object)
        Protected Overrides Function G(<CallerMemberName> Optional k As String = "") As Object
            If Rng Is Nothing Then Return If(_own.ContainsKey(k), _own(k), Worksheet.DefaultOf(k))
            Dim t = Targets().FirstOrDefault()
            Return If(t.Item1 Is Nothing, Worksheet.DefaultOf(k), t.Item1.GetFmt("B" & t.Item2 & "." & k))
        End Function
        Protected Overrides Sub S(v As Object, <CallerMemberName> Optional k As String = "")
            If Rng Is Nothing Then _own(k) = v : Return
            For Each t In Targets()
                t.Item1.SetFmt("B" & t.Item2 & "." & k, v)
                ' the same line seen from the neighbouring cell is set too
                If k = "LineStyle" AndAlso t.Item2 >= 7 AndAlso t.Item2 <= 10 Then
                    Dim o = t.Item1.R, dr = If(t.Item2 = 8, -1, If(t.Item2 = 9, 1, 0)), dc = If(t.Item2 = 7, -1, If(t.Item2 = 10, 1, 0))
                    If o.R1 + dr >= 1 AndAlso o.C1 + dc >= 1 AndAlso o.R2 + dr <= Rng.Sheet.MaxRows AndAlso o.C2 + dc <= Rng.Sheet.MaxCols Then
                        For Each p In New Range(Rng.Sheet, {New Rect(o.R1 + dr, o.C1 + dc, o.R2 + dr, o.C2 + dc)}).CellsOf()
                            If Rng.Sheet.Cell(p.Item1, p.Item2)?.Fmt?.ContainsKey("B" & (17 - t.Item2) & "." & k) Then Rng.Sheet.SetCellFmt(p.Item1, p.Item2, "B" & (17 - t.Item2) & "." & k, v)
                        Next
                    End If
                End If
            Next
        End Sub
        Public Property LineStyle As Object
            Get
                Return G()
            End Get
            Set(v As Object)
                S(v)
            End Set
        End Property
        Public Property Weight As Object
            Get
                Return G()
            End Get
            Set(v As Object)
                S(v)
            End Set
        End Property
        Public Property Color As Object
            Get
                Return G()
            End Get
            Set(v As Object)
                SetColor(v, False)
            End Set
        End Property
        Public Property ColorIndex As Object
            Get
                Return G()
            End Get
            Set(v As Object)
                SetColor(v, True)
            End Set
        End Property
    End Class

    ''' <summary>The borders of a range; set as a whole they set every edge of every cell.</summary>
    Public Class Borders
        Implements IEnumerable
        Private ReadOnly _rng As Range
        Private Shared ReadOnly Alias_ As New Dictionary(Of Integer, Integer) From {{-4131, 7}, {-4160, 8}, {-4107, 9}, {-4152, 10}}
        Friend Sub New(rng As Range)
            _rng = rng
        End Sub
        Default Public ReadOnly Property Item(Index As Object) As Border
            Get
                Dim i = CInt(Index)
                Return New Border(_rng, If(Alias_.ContainsKey(i), Alias_(i), i))
            End Get
        End Property
        Public ReadOnly Property Count As Integer = 6
        Public ReadOnly Property Parent As Object
            Get
                Return _rng
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Enumerable.Range(7, 6).Select(Function(i) Item(i)).GetEnumerator()
        End Function
        Private ReadOnly Property Edges As IEnumerable(Of Border)
            Get
                Return Enumerable.Range(7, 6).Select(Function(i) Item(i))
            End Get
        End Property
        Private Function Common(f As Func(Of Border, Object)) As Object
            Dim vs = Enumerable.Range(7, 6).Where(Function(i) i < 11 OrElse i = 11 AndAlso _rng.R.Cols > 1 OrElse i = 12 AndAlso _rng.R.Rows > 1).Select(Function(i) f(Item(i))).Distinct().ToList()
            Return If(vs.Count = 1, vs(0), DBNull.Value)
        End Function
        Public Property LineStyle As Object
            Get
                Return Common(Function(b) b.LineStyle)
            End Get
            Set(v As Object)
                For Each b In Edges : b.LineStyle = v : Next
            End Set
        End Property
        Public Property Weight As Object
            Get
                Return Common(Function(b) b.Weight)
            End Get
            Set(v As Object)
                For Each b In Edges : b.Weight = v : Next
            End Set
        End Property
        Public Property Color As Object
            Get
                Return Common(Function(b) b.Color)
            End Get
            Set(v As Object)
                For Each b In Edges : b.Color = v : Next
            End Set
        End Property
        Public Property ColorIndex As Object
            Get
                Return Common(Function(b) b.ColorIndex)
            End Get
            Set(v As Object)
                For Each b In Edges : b.ColorIndex = v : Next
            End Set
        End Property
    End Class

    ''' <summary>Characters of a cell's text, or of a shape's text frame.</summary>
    Public Class Characters
        Private ReadOnly _rng As Range, _shape As Shape, _start As Integer, _len As Integer
        Friend Sub New(rng As Range, shape As Shape, start As Integer, len As Integer)
            _rng = rng : _shape = shape : _start = start : _len = len
        End Sub
        Private ReadOnly Property Whole As String
            Get
                Return If(_shape IsNot Nothing, _shape.Text, CStr(_rng.Sheet.GetText(_rng.Row, _rng.Column)))
            End Get
        End Property
        Public Property Text As String
            Get
                Dim w = Whole
                If _start > w.Length Then Return ""
                Return If(_len < 0, w.Substring(_start - 1), w.Substring(_start - 1, Math.Min(_len, w.Length - _start + 1)))
            End Get
            Set(v As String)
                Dim w = Whole, a = Math.Min(_start - 1, w.Length)
                Dim t = w.Substring(0, a) & v & If(_len < 0, "", w.Substring(Math.Min(a + _len, w.Length)))
                If _shape IsNot Nothing Then _shape.Text = t Else _rng.Cells(1, 1).Value = t
            End Set
        End Property
        Public ReadOnly Property Count As Object
            Get
                Return Text.Length
            End Get
        End Property
        ''' <summary>The font of the characters: the cell's font (a run of rich text is not kept apart).</summary>
        Public ReadOnly Property Font As Font
            Get
                ' Whatever Start and Length were given, this stub returns the font of the whole
                ' cell, and Nothing for a shape's text. Excel instead returns a font for just
                ' those characters, whether they are in a cell or in a shape's text frame.
                Return If(_rng Is Nothing, Nothing, _rng.Font)
            End Get
        End Property
    End Class

    ''' <summary>Data validation rule kept on cells.</summary>
    Friend Class ValidationRule
        Public Type As Integer, AlertStyle As Integer = 1, [Operator] As Integer = 1, Formula1 As String = "", Formula2 As String = ""
        Public IgnoreBlank As Object = True, InCellDropdown As Object = True, IMEMode As Object = 0, ShowInput As Boolean = True, ShowError As Boolean = True
        Public InputTitle As String = "", InputMessage As String = "", ErrorTitle As Object = "", ErrorMessage As Object = ""
    End Class

    ''' <summary>The validation of a range: reading it where there is none raises an error, as in Excel.</summary>
    Public Class Validation
        Private ReadOnly _rng As Range
        Friend Sub New(rng As Range)
            _rng = rng
        End Sub
        Private ReadOnly Property Rule As ValidationRule
            Get
                Dim v = TryCast(_rng.Sheet.Fmt(_rng.Row, _rng.Column, "Validation"), ValidationRule)
                If v Is Nothing Then Throw Application.Err1004("Application-defined or object-defined error")
                Return v
            End Get
        End Property
        Private Sub Change(a As Action(Of ValidationRule))
            For Each p In _rng.CellsOf()
                Dim v = TryCast(_rng.Sheet.Fmt(p.Item1, p.Item2, "Validation"), ValidationRule)
                If v Is Nothing Then Throw Application.Err1004("Application-defined or object-defined error")
                a(v)
            Next
        End Sub
        Public Sub Add(Type As Object, Optional AlertStyle As Object = Nothing, Optional [Operator] As Object = Nothing, Optional Formula1 As Object = Nothing, Optional Formula2 As Object = Nothing)
            If _rng.CellsOf().Any(Function(p) _rng.Sheet.Fmt(p.Item1, p.Item2, "Validation") IsNot Nothing) Then Throw Application.Err1004("Application-defined or object-defined error")
            _rng.SetFmt("Validation", New ValidationRule With {.Type = CInt(Type), .AlertStyle = CInt(Worksheet.Opt(AlertStyle, 1)), .[Operator] = CInt(Worksheet.Opt([Operator], 1)),
                .Formula1 = CStr(Worksheet.Opt(Formula1, "")), .Formula2 = CStr(Worksheet.Opt(Formula2, ""))})
        End Sub
        Public Sub Delete()
            _rng.SetFmt("Validation", Nothing)
        End Sub
        Public ReadOnly Property Type As Object
            Get
                Return Rule.Type
            End Get
        End Property
        Public ReadOnly Property AlertStyle As Object
            Get
                Return Rule.AlertStyle
            End Get
        End Property
        Public ReadOnly Property [Operator] As Object
            Get
                Return Rule.Operator
            End Get
        End Property
        Public ReadOnly Property Formula1 As String
            Get
                Return Rule.Formula1
            End Get
        End Property
        Public ReadOnly Property Formula2 As String
            Get
                Return Rule.Formula2
            End Get
        End Property
        Public Property IgnoreBlank As Object
            Get
                Return Rule.IgnoreBlank
            End Get
            Set(v As Object)
                Change(Sub(x) x.IgnoreBlank = v)
            End Set
        End Property
        Public Property InCellDropdown As Object
            Get
                Return Rule.InCellDropdown
            End Get
            Set(v As Object)
                Change(Sub(x) x.InCellDropdown = v)
            End Set
        End Property
        Public Property IMEMode As Object
            Get
                Return Rule.IMEMode
            End Get
            Set(v As Object)
                Change(Sub(x) x.IMEMode = v)
            End Set
        End Property
        Public Property ShowInput As Boolean
            Get
                Return Rule.ShowInput
            End Get
            Set(v As Boolean)
                Change(Sub(x) x.ShowInput = v)
            End Set
        End Property
        Public Property ShowError As Boolean
            Get
                Return Rule.ShowError
            End Get
            Set(v As Boolean)
                Change(Sub(x) x.ShowError = v)
            End Set
        End Property
        Public Property InputTitle As String
            Get
                Return Rule.InputTitle
            End Get
            Set(v As String)
                Change(Sub(x) x.InputTitle = v)
            End Set
        End Property
        Public Property InputMessage As String
            Get
                Return Rule.InputMessage
            End Get
            Set(v As String)
                Change(Sub(x) x.InputMessage = v)
            End Set
        End Property
        Public Property ErrorTitle As Object
            Get
                Return Rule.ErrorTitle
            End Get
            Set(v As Object)
                Change(Sub(x) x.ErrorTitle = v)
            End Set
        End Property
        Public Property ErrorMessage As Object
            Get
                Return Rule.ErrorMessage
            End Get
            Set(v As Object)
                Change(Sub(x) x.ErrorMessage = v)
            End Set
        End Property
        ''' <summary>Whether the first cell's value passes the rule (lists, numbers, dates, times and text lengths are checked).</summary>
        Public ReadOnly Property Value As Object
            Get
                Dim v = Rule, x = _rng.Sheet.GetValue(_rng.Row, _rng.Column, True)
                If x Is Nothing Then Return CBool(v.IgnoreBlank)
                Select Case v.Type
                    Case XlDVType.xlValidateList
                        Dim items = If(v.Formula1.StartsWith("="), _rng.Sheet.Range(v.Formula1.Substring(1)).CellsOf().Select(Function(p) _rng.Sheet.GetText(p.Item1, p.Item2)), v.Formula1.Split(","c).Select(Function(s) s.Trim()))
                        Return items.Contains(_rng.Sheet.GetText(_rng.Row, _rng.Column))
                    Case XlDVType.xlValidateWholeNumber, XlDVType.xlValidateDecimal, XlDVType.xlValidateDate, XlDVType.xlValidateTime, XlDVType.xlValidateTextLength
                        Dim n As Double
                        If v.Type = XlDVType.xlValidateTextLength Then
                            n = CStr(x).Length
                        ElseIf TypeOf x Is Double Then
                            n = CDbl(x)
                        Else
                            Return False
                        End If
                        If v.Type = XlDVType.xlValidateWholeNumber AndAlso n <> Math.Floor(n) Then Return False
                        Dim a = Bound(v.Formula1), b = Bound(v.Formula2)
                        Select Case v.Operator
                            Case 1 : Return n >= a AndAlso n <= b
                            Case 2 : Return n < a OrElse n > b
                            Case 3 : Return n = a
                            Case 4 : Return n <> a
                            Case 5 : Return n > a
                            Case 6 : Return n < a
                            Case 7 : Return n >= a
                            Case Else : Return n <= a
                        End Select
                End Select
                ' Here a custom rule passes without its formula being evaluated, while Excel
                ' evaluates the custom formula against the cell to decide.
                Return True
            End Get
        End Property
        Private Function Bound(f As String) As Double
            Dim d As Double, t As Date
            If Double.TryParse(f, d) Then Return d
            If Date.TryParse(f, t) Then Return t.ToOADate()
            If f.StartsWith("=") Then Return CDbl(_rng.Sheet.Range(f.Substring(1)).Value2)
            Return 0
        End Function
    End Class

    ''' <summary>Conditional formats of a range: kept as a list (none are read from files).</summary>
    Public Class FormatConditions
        Inherits Microsoft.Office.Core.OfficeList(Of FormatCondition)
        Friend Sub New()
            MyBase.New(Function(f) CStr(f.Type))
        End Sub
    End Class
    Public Class FormatCondition
        Public Property Type As Integer
        Public Property [Operator] As Integer
        Public Property Formula1 As String = ""
        Public Property Formula2 As String = ""
        ''' <summary>
        ''' In this stub Font, Interior and Borders can be set and stay Nothing until they are. In
        ''' Excel they are read-only and always give the condition's format objects.
        ''' </summary>
        Public Property Font As Font
        Public Property Interior As Interior
        Public Property Borders As Borders
        Public Property AppliesTo As Range
        Public Property StopIfTrue As Boolean
        Public Property TextOperator As Integer
    End Class

    Public Class ColorStop
        Public Property Color As Object
        Public Property Position As Double
    End Class
    Public Class ColorStops
        Inherits Microsoft.Office.Core.OfficeList(Of ColorStop)
        Public Sub New()
            MyBase.New(Function(c) CStr(c.Color))
        End Sub
    End Class
    Public Class LinearGradient
        Public Property Degree As Double
        Public ReadOnly Property ColorStops As New ColorStops
    End Class
    Public Class RectangularGradient
        Public Property RectangleTop As Double
        Public Property RectangleLeft As Double
        Public Property RectangleRight As Double
        Public Property RectangleBottom As Double
        Public ReadOnly Property ColorStops As New ColorStops
    End Class

    ''' <summary>A hyperlink anchored at a cell (or a shape).</summary>
    Public Class Hyperlink
        Friend Sheet As Worksheet, Row As Integer, Col As Integer
        Public Property Address As String = ""
        Public Property SubAddress As String = ""
        Public Property ScreenTip As String = ""
        Public Property Shape As Shape
        Public ReadOnly Property Type As Integer
            Get
                Return If(Shape Is Nothing, Microsoft.Office.Core.MsoHyperlinkType.msoHyperlinkRange, Microsoft.Office.Core.MsoHyperlinkType.msoHyperlinkShape)
            End Get
        End Property
        Public ReadOnly Property Range As Range
            Get
                Return Sheet.Range(XlRef.ColName(Col) & Row).MergeArea
            End Get
        End Property
        Public ReadOnly Property Parent As Object
            Get
                Return If(CObj(Shape), Range)
            End Get
        End Property
        Public ReadOnly Property Name As String
            Get
                Return TextToDisplay
            End Get
        End Property
        Public Property TextToDisplay As String
            Get
                Return If(Shape Is Nothing, Sheet.GetText(Row, Col), Shape.Text)
            End Get
            Set(v As String)
                If Shape Is Nothing Then Sheet.WriteInput(Row, Col, v) Else Shape.Text = v
            End Set
        End Property
        Public Sub Delete()
            Sheet.Hyperlinks.List.Remove(Me)
        End Sub
        ''' <summary>Follows the link: raises SheetFollowHyperlink, then goes to a place in the workbook or hands the address on.</summary>
        Public Sub Follow(Optional NewWindow As Object = Nothing, Optional AddHistory As Object = Nothing, Optional ExtraInfo As Object = Nothing)
            Sheet.Book.App.OnFollowHyperlink(Sheet, Me)
            If Address = "" AndAlso SubAddress <> "" Then
                Dim t = Sheet.Book.App.Range(SubAddress)
                t.Sheet.Activate() : t.Select()
            ElseIf Address <> "" Then
                ' Excel opens the address. This stub only adds it to the application's
                ' FollowedLinks list, and NewWindow, AddHistory and ExtraInfo are ignored.
                Sheet.Book.App.FollowedLinks.Add(Address)
            End If
        End Sub
    End Class

    ''' <summary>The hyperlinks of a sheet, or of the cells of a range.</summary>
    Public Class Hyperlinks
        Implements IEnumerable
        Private ReadOnly _sheet As Worksheet, _rng As Range
        Friend ReadOnly List As List(Of Hyperlink)
        Friend Sub New(sheet As Worksheet, rng As Range)
            _sheet = sheet : _rng = rng
            List = If(rng Is Nothing, New List(Of Hyperlink), sheet.Hyperlinks.List)
        End Sub
        Private ReadOnly Property Mine As List(Of Hyperlink)
            Get
                Return List.Where(Function(h) _rng Is Nothing OrElse _rng.Rects.Any(Function(x) x.Contains(h.Row, h.Col))).ToList()
            End Get
        End Property
        Default Public ReadOnly Property Item(Index As Object) As Hyperlink
            Get
                Return Mine(CInt(Index) - 1)
            End Get
        End Property
        Public ReadOnly Property Count As Integer
            Get
                Return Mine.Count
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Mine.GetEnumerator()
        End Function
        Public Sub Delete()
            For Each h In Mine : List.Remove(h) : Next
        End Sub
        ''' <summary>Adds a hyperlink to a range (its top-left cell) or a shape, replacing one already there.</summary>
        Public Function Add(Anchor As Object, Address As String, Optional SubAddress As Object = Nothing, Optional ScreenTip As Object = Nothing, Optional TextToDisplay As Object = Nothing) As Object
            Dim h As New Hyperlink With {.Sheet = _sheet, .Address = Address, .SubAddress = CStr(Worksheet.Opt(SubAddress, "")), .ScreenTip = CStr(Worksheet.Opt(ScreenTip, ""))}
            If TypeOf Anchor Is Shape Then
                h.Shape = DirectCast(Anchor, Shape)
                List.RemoveAll(Function(x) x.Shape Is h.Shape)
                h.Row = h.Shape.TopLeftCell.Row : h.Col = h.Shape.TopLeftCell.Column
            Else
                Dim r = DirectCast(Anchor, Range)
                h.Row = r.Row : h.Col = r.Column
                List.RemoveAll(Function(x) x.Shape Is Nothing AndAlso x.Row = h.Row AndAlso x.Col = h.Col)
                Dim t = CStr(Worksheet.Opt(TextToDisplay, ""))
                If t <> "" Then
                    r.Cells(1, 1).Value = t
                ElseIf _sheet.Cell(h.Row, h.Col)?.Value Is Nothing Then
                    r.Cells(1, 1).Value = If(Address <> "", Address, h.SubAddress)
                End If
            End If
            List.Add(h)
            Return h
        End Function
    End Class
End Namespace
