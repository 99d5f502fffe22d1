' Stands in for Excel's drawing layer (Microsoft.Office.Interop.Excel Shapes, form controls, pictures) and its
' embedded charts (ChartObjects and the chart model). Kept in memory; pictures are read from files through NPOI.
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.Excel
    Public Class ControlFormat
        Public Property Enabled As Boolean = True
        Public Property Value As Integer = -4146
    End Class

    Public Class TextFrame
        Friend Shape As Shape
        Public Function Characters(Optional Start As Object = Nothing, Optional Length As Object = Nothing) As Characters
            Return New Characters(Nothing, Shape, CInt(Worksheet.Opt(Start, 1)), CInt(Worksheet.Opt(Length, -1)))
        End Function
    End Class

    ''' <summary>A picture, form control or drawing on a sheet, placed in points from the sheet's top-left corner.</summary>
    Public Class Shape
        Friend Sheet As Worksheet
        Friend Text As String = ""
        ''' <summary>The picture's bytes (PNG, JPEG...), for pictures.</summary>
        Public Property PictureData As Byte()
        Public Property Name As String
        Public Property ID As Integer
        Public Property Type As MsoShapeType
        Public Property FormControlType As XlFormControl
        Public Property Left As Single
        Public Property Top As Single
        Public Property Width As Single
        Public Property Height As Single
        Public Property Visible As MsoTriState = MsoTriState.msoTrue
        Public Property Locked As Boolean = True
        Public Property OnAction As String = ""
        Public ReadOnly Property ControlFormat As New ControlFormat
        Public ReadOnly Property TextFrame As TextFrame
            Get
                Return New TextFrame With {.Shape = Me}
            End Get
        End Property
        Public ReadOnly Property Parent As Object
            Get
                Return Sheet
            End Get
        End Property
        Public ReadOnly Property ZOrderPosition As Integer
            Get
                Return Sheet.Shapes.List.IndexOf(Me) + 1
            End Get
        End Property
        Public ReadOnly Property TopLeftCell As Range
            Get
                Return Sheet.CellAt(Left, Top)
            End Get
        End Property
        Public ReadOnly Property BottomRightCell As Range
            Get
                Return Sheet.CellAt(Left + Math.Max(Width - 0.01, 0), Top + Math.Max(Height - 0.01, 0))
            End Get
        End Property
        Public Sub IncrementLeft(Increment As Single)
            Left += Increment
        End Sub
        Public Sub IncrementTop(Increment As Single)
            Top += Increment
        End Sub
        Public Sub Delete()
            If Sheet.ProtectDrawingObjects AndAlso Locked AndAlso Not Sheet.UserInterfaceOnly Then Throw Application.Err1004("Delete method of Shape class failed")
            Sheet.Shapes.List.Remove(Me)
            Sheet.Hyperlinks.List.RemoveAll(Function(h) h.Shape Is Me)
        End Sub
        ''' <summary>
        ''' Does nothing in this stub, so the sheet's selection stays as it was, unlike Excel, where
        ''' Select makes the shape the selection and a Replace of False adds it to the current one.
        ''' </summary>
        Public Sub [Select](Optional Replace As Object = Nothing)
        End Sub
        ''' <summary>Copies the shape as a picture: pasting onto a sheet adds a copy of it.</summary>
        Public Sub CopyPicture(Optional Appearance As Object = Nothing, Optional Format As Object = Nothing)
            ' Nothing goes to the system clipboard here: the shape is held in the shared Clip
            ' field, which only PasteClip reads, and Appearance and Format are ignored, unlike
            ' Excel, which puts a picture of the shape on the clipboard in the requested
            ' appearance and format.
            Sheet.Book.App.CopySource = Nothing
            Shapes.Clip = Me
        End Sub
    End Class

    Public Class Shapes
        Inherits OfficeList(Of Shape)
        Private ReadOnly _sheet As Worksheet
        Private _made As Integer
        Friend Shared Clip As Shape
        Friend Sub New(sheet As Worksheet)
            MyBase.New(Function(s) s.Name)
            _sheet = sheet
        End Sub
        Friend Function AddShape(kind As MsoShapeType, name As String, left As Single, top As Single, width As Single, height As Single) As Shape
            If _sheet.ProtectDrawingObjects AndAlso Not _sheet.UserInterfaceOnly Then Throw Application.Err1004("The sheet is protected.")
            _made += 1
            Dim s As New Shape With {.Sheet = _sheet, .ID = _made, .Type = kind, .Name = name & " " & _made, .Left = left, .Top = top, .Width = width, .Height = height}
            List.Add(s)
            _sheet.Book.Saved = False
            Return s
        End Function
        ''' <summary>Adds a form control (check box, option button, group box...) with Excel's default caption.</summary>
        Public Function AddFormControl(Type As XlFormControl, Left As Integer, Top As Integer, Width As Integer, Height As Integer) As Shape
            Dim n = If(Type = XlFormControl.xlCheckBox, "Check Box", If(Type = XlFormControl.xlOptionButton, "Option Button", If(Type = XlFormControl.xlGroupBox, "Group Box", If(Type = XlFormControl.xlButtonControl, "Button", "Control"))))
            Dim s = AddShape(MsoShapeType.msoFormControl, n, Left, Top, Width, Height)
            s.FormControlType = Type : s.Text = s.Name
            Return s
        End Function
        ''' <summary>Adds a picture from a file; a width or height of -1 takes the picture's own size.</summary>
        Public Function AddPicture(Filename As String, LinkToFile As MsoTriState, SaveWithDocument As MsoTriState, Left As Single, Top As Single, Width As Single, Height As Single) As Shape
            ' SaveWithDocument is ignored and the file's bytes are always kept with the shape,
            ' even for a linked picture, unlike Excel, where a linked picture that is not saved
            ' with the document stores no copy of its image.
            Dim data = System.IO.File.ReadAllBytes(Filename)
            If Width < 0 OrElse Height < 0 Then
                Using img = Drawing.Image.FromStream(New System.IO.MemoryStream(data))
                    If Width < 0 Then Width = CSng(img.Width * 72 / 96)
                    If Height < 0 Then Height = CSng(img.Height * 72 / 96)
                End Using
            End If
            Dim s = AddShape(If(LinkToFile = MsoTriState.msoTrue, MsoShapeType.msoLinkedPicture, MsoShapeType.msoPicture), "Picture", Left, Top, Width, Height)
            s.PictureData = data
            Return s
        End Function
        ''' <summary>Pastes the picture last copied with CopyPicture at the sheet's selection.</summary>
        Friend Function PasteClip() As Shape
            If Clip Is Nothing Then Return Nothing
            Dim at = _sheet.Range(_sheet.ActiveCellAddress)
            Dim s = AddShape(MsoShapeType.msoPicture, "Picture", CSng(at.Left), CSng(at.Top), Clip.Width, Clip.Height)
            s.PictureData = Clip.PictureData
            Return s
        End Function

        ''' <summary>Reads the pictures of each sheet of a file.</summary>
        Friend Shared Sub ReadPictures(wb As NPOI.SS.UserModel.IWorkbook, book As Workbook)
            For i = 0 To wb.NumberOfSheets - 1
                Dim sh = book.Sheets.List(i), pics As IEnumerable(Of NPOI.SS.UserModel.IPicture)
                Dim d = wb.GetSheetAt(i).DrawingPatriarch
                If TypeOf d Is NPOI.XSSF.UserModel.XSSFDrawing Then
                    pics = DirectCast(d, NPOI.XSSF.UserModel.XSSFDrawing).GetShapes().OfType(Of NPOI.SS.UserModel.IPicture)()
                ElseIf TypeOf d Is NPOI.HSSF.UserModel.HSSFPatriarch Then
                    pics = DirectCast(d, NPOI.HSSF.UserModel.HSSFPatriarch).Children.OfType(Of NPOI.SS.UserModel.IPicture)()
                Else
                    Continue For
                End If
                For Each p In pics
                    Dim a = p.ClientAnchor
                    Dim l = sh.LeftOf(a.Col1 + 1), t = sh.TopOf(a.Row1 + 1)
                    Dim s = sh.Shapes.AddShape(MsoShapeType.msoPicture, "Picture", CSng(l), CSng(t), CSng(sh.LeftOf(a.Col2 + 1) - l), CSng(sh.TopOf(a.Row2 + 1) - t))
                    s.PictureData = p.PictureData.Data
                    If TypeOf p Is NPOI.XSSF.UserModel.XSSFPicture Then s.Name = DirectCast(p, NPOI.XSSF.UserModel.XSSFPicture).Name
                Next
            Next
        End Sub
    End Class

    ' ---- embedded charts ----
    Public Class ChartObjects
        Inherits OfficeList(Of ChartObject)
        Private ReadOnly _sheet As Worksheet
        Friend Sub New(sheet As Worksheet)
            MyBase.New(Function(c) c.Name)
            _sheet = sheet
        End Sub
        Public Function Add(Left As Object, Top As Object, Width As Object, Height As Object) As ChartObject
            Dim c As New ChartObject With {.Sheet = _sheet, .Left = CDbl(Left), .Top = CDbl(Top), .Width = CDbl(Width), .Height = CDbl(Height), .Name = "Chart " & (List.Count + 1)}
            List.Add(c)
            Return c
        End Function
    End Class

    Public Class ChartObject
        Friend Sheet As Worksheet
        Public Property Name As String
        Public Property Left As Double
        Public Property Top As Double
        Public Property Width As Double
        Public Property Height As Double
        Public Property RoundedCorners As Boolean
        Public ReadOnly Property Border As New Border
        Public ReadOnly Property Chart As New Chart
        ''' <summary>
        ''' Empty in this stub, so the chart does not become the active chart, unlike Excel, where
        ''' Activate makes it the active chart.
        ''' </summary>
        Public Sub Activate()
        End Sub
        Public Sub Delete()
            Sheet.Charts.List.Remove(Me)
        End Sub
    End Class

    Public Class ColorFormat
        Public RGB As Integer = &HFFFFFF, Type As MsoColorType = MsoColorType.msoColorTypeRGB
    End Class
    Public Class FillFormat
        Public ReadOnly ForeColor As New ColorFormat
    End Class
    Public Class ChartFormat
        Public ReadOnly Fill As New FillFormat
    End Class
    Public Class ChartArea
        Public ReadOnly Format As New ChartFormat
    End Class
    Public Class PlotArea
        Public ReadOnly Format As New ChartFormat
    End Class
    Public Class ChartTitle
        Public Caption As String = "", Text As String = ""
    End Class
    Public Class AxisTitle
        Public Caption As String = ""
    End Class
    Public Class Legend
        Public Position As XlLegendPosition = XlLegendPosition.xlLegendPositionRight
    End Class
    Public Class TickLabels
        Public NumberFormat As String = "General", NumberFormatLinked As Object = True, NumberFormatLocal As Object = "General", Font As Font
    End Class
    Public Class DataLabels
        Public NumberFormat As String = "General", NumberFormatLinked As Object = True, NumberFormatLocal As Object = "General", Orientation As Object = -4128
        Public Position As Integer = 1, Separator As Object = ",", ShowBubbleSize As Object = False, ShowCategoryName As Object = False
        Public ShowLegendKey As Object = False, ShowPercentage As Object = False, ShowSeriesName As Object = False, ShowValue As Object = False
    End Class

    Public Class Axis
        Public AxisBetweenCategories As Object = True, AxisGroup As XlAxisGroup = XlAxisGroup.xlPrimary, AxisTitle As New AxisTitle, BaseUnit As Object = 0
        Public BaseUnitIsAuto As Object = True, CategoryType As Integer = -4105, Crosses As XlAxisCrosses = XlAxisCrosses.xlAxisCrossesAutomatic, CrossesAt As Double
        Public DisplayUnit As Integer = -4142, DisplayUnitCustom As Object = 1, DisplayUnitLabel As Object = Nothing, HasDisplayUnitLabel As Boolean
        Public HasMajorGridlines As Boolean, HasMinorGridlines As Boolean, HasTitle As Boolean, MajorTickMark As Integer = 3, MajorUnit As Double = 1
        Public MajorUnitIsAuto As Boolean = True, MajorUnitScale As Object = 0, MaximumScale As Double = 1, MaximumScaleIsAuto As Boolean = True
        Public MinimumScale As Double, MinimumScaleIsAuto As Boolean = True, MinorTickMark As Integer = -4142, MinorUnit As Double = 0.2
        Public MinorUnitIsAuto As Boolean = True, MinorUnitScale As Object = 0, ScaleType As Integer = -4132, TickLabelPosition As Integer = 4
        Public TickLabels As New TickLabels, TickLabelSpacing As Object = 1, TickMarkSpacing As Object = 1, Type As Integer = 2
    End Class

    Public Class Axes
        Inherits OfficeList(Of Axis)
        Public Sub New()
            MyBase.New(Function(a) CStr(a.Type))
        End Sub
        Default Public Overloads ReadOnly Property Item(Type As Object, Optional AxisGroup As Object = Nothing) As Axis
            Get
                Dim g = CInt(Worksheet.Opt(AxisGroup, XlAxisGroup.xlPrimary))
                Dim a = List.FirstOrDefault(Function(x) x.Type = CInt(Type) AndAlso x.AxisGroup = g)
                If a Is Nothing Then Throw Application.Err1004("Unable to get the Axes property of the Chart class")
                Return a
            End Get
        End Property
    End Class

    Public Class ChartGroup
        Public BubbleScale As Object = 100, DoughnutHoleSize As Integer = 50, FirstSliceAngle As Integer, GapWidth As Integer = 150, Has3DShading As Object = False
        Public HasDropLines As Boolean, HasHiLoLines As Boolean, HasRadarAxisLabels As Object = False, HasSeriesLines As Boolean, HasUpDownBars As Boolean
        Public Overlap As Integer, SecondPlotSize As Object = 75, ShowNegativeBubbles As Object = False, SizeRepresents As Object = 1, SplitType As Object = 1
        Public SplitValue As Object = 0, VaryByCategories As Boolean
    End Class
    Public Class ChartGroups
        Inherits OfficeList(Of ChartGroup)
        Public Sub New()
            MyBase.New(Function(g) "")
        End Sub
    End Class

    Public Class Series
        Public AxisGroup As XlAxisGroup = XlAxisGroup.xlPrimary, BarShape As Integer, Border As New Border, ChartType As XlChartType = XlChartType.xlColumnClustered
        Public AllDataLabels As New DataLabels, Explosion As Integer, Formula As String = "", HasDataLabels As Boolean, HasErrorBars As Boolean, HasLeaderLines As Boolean
        Public MarkerSize As Integer = 5, MarkerStyle As Integer = -4105, Name As String = "", Values As Object, XValues As Object
        Public Function DataLabels(Optional Index As Object = Nothing) As Object
            ' Index is ignored and the whole label set comes back, unlike Excel, where an Index
            ' returns the single DataLabel of that point.
            Return AllDataLabels
        End Function
    End Class
    Public Class SeriesCollection
        Inherits OfficeList(Of Series)
        Public Sub New()
            MyBase.New(Function(s) s.Name)
        End Sub
    End Class

    ''' <summary>A chart's model: type, titles, legend, axes, groups and series, as set by code.</summary>
    Public Class Chart
        Public ChartType As XlChartType = XlChartType.xlColumnClustered, HasTitle As Boolean, ChartTitle As New ChartTitle, HasLegend As Boolean = True
        Public Legend As New Legend, HasDataTable As Boolean, ChartArea As New ChartArea, PlotArea As New PlotArea
        Public DepthPercent As Object = 100, DisplayBlanksAs As Object = 1, Elevation As Object = 15, GapDepth As Object = 150, Rotation As Object = 20
        Public ReadOnly AllAxes As New Axes, AllSeries As New SeriesCollection
        ''' <summary>The chart's groups by kind: area, bar, column, doughnut, line, pie.</summary>
        Public ReadOnly Groups As ChartGroups() = Enumerable.Range(0, 6).Select(Function(i) New ChartGroups).ToArray()
        Public Pie3DGroup As New ChartGroup
        Private Shared Function Pick(g As ChartGroups, i As Object) As Object
            Return If(i Is Nothing OrElse TypeOf i Is System.Reflection.Missing, g, g(i))
        End Function
        Public Function AreaGroups(Optional Index As Object = Nothing) As Object
            Return Pick(Groups(0), Index)
        End Function
        Public Function BarGroups(Optional Index As Object = Nothing) As Object
            Return Pick(Groups(1), Index)
        End Function
        Public Function ColumnGroups(Optional Index As Object = Nothing) As Object
            Return Pick(Groups(2), Index)
        End Function
        Public Function DoughnutGroups(Optional Index As Object = Nothing) As Object
            Return Pick(Groups(3), Index)
        End Function
        Public Function LineGroups(Optional Index As Object = Nothing) As Object
            Return Pick(Groups(4), Index)
        End Function
        Public Function PieGroups(Optional Index As Object = Nothing) As Object
            Return Pick(Groups(5), Index)
        End Function
        Public Function SeriesCollection(Optional Index As Object = Nothing) As Object
            If Index Is Nothing OrElse TypeOf Index Is System.Reflection.Missing Then Return AllSeries
            Return AllSeries(Index)
        End Function
        Public Function Axes(Optional Type As Object = Nothing, Optional AxisGroup As XlAxisGroup = XlAxisGroup.xlPrimary) As Object
            If Type Is Nothing OrElse TypeOf Type Is System.Reflection.Missing Then Return AllAxes
            Return AllAxes(Type, AxisGroup)
        End Function
        Public Function ChartGroups(Optional Index As Object = Nothing) As Object
            Dim all As New ChartGroups
            For Each g In Groups : all.List.AddRange(g.List) : Next
            Return Pick(all, Index)
        End Function
    End Class
End Namespace
