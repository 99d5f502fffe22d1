' Converts an Excel chart object into XML. WriteChartObject writes the chart's size, frame and
' colours as attributes on the element it receives. It then appends datasource, axes, chartOption
' and ChartGroups children, passing the live Excel objects down to the smaller writers.
' WriteFormatting, WriteBorder and WriteInterior are shared helpers that copy font, border and
' fill onto whatever element they are given. All elements come from the module's _xmlDocument, and
' most writers run under On Error Resume Next, so a property Excel refuses to return simply leaves
' its attribute out. Separately, InitChartTable fills the shared ValueBuffer table, which
' LookupChartGroup rebuilds and scans on each call to map an Excel chart type to a group code.
Imports Microsoft.Office.Interop
Imports VB = Microsoft.VisualBasic

Partial Module ChartXmlExporter

    ''' <summary>
    ''' Builds the chart-type table in ValueBuffer, one entry per Excel chart type, indexed by the
    ''' second dimension. Field 0 holds the XlChartType, field 1 a group code, field 2 a per-type
    ''' resource string, and field 3 a string shared across a family (e.g. R664 on every column
    ''' entry). There are 52 entries, indices 0 to 51, so ValueBuffer needs first-dimension bound 3
    ''' and second-dimension bound of at least 51.
    ''' </summary>
    Public Sub InitChartTable()
        '替换对象图图表类型数组
        Dim Index As Integer
        For Index = 0 To UBound(ValueBuffer, 1)
            ValueBuffer(1, Index) = -1
        Next

        ' Index starts at -1 and each block increments it before writing, so the first entry lands
        ' at 0 and blocks can be added or reordered without renumbering.
        Index = -1

        Index = Index + 1
        ValueBuffer(0, Index) = Excel.XlChartType.xlColumnClustered
        ValueBuffer(1, Index) = 0
        ValueBuffer(2, Index) = ResourceExternal.LoadResString("R665")
        ValueBuffer(3, Index) = ResourceExternal.LoadResString("R664")

        ' 3D variants set only fields 0 and 1, reusing the group code of their 2D form (0 here);
        ' fields 2 and 3 are not written for them.
        Index = Index + 1
        ValueBuffer(0, Index) = Excel.XlChartType.xl3DColumnClustered
        ValueBuffer(1, Index) = 0

        Index = Index + 1
        ValueBuffer(0, Index) = Excel.XlChartType.xlColumnStacked
        ValueBuffer(1, Index) = 1
        ValueBuffer(2, Index) = ResourceExternal.LoadResString("R666")
        ValueBuffer(3, Index) = ResourceExternal.LoadResString("R664")

        Index = Index + 1
        ValueBuffer(0, Index) = Excel.XlChartType.xl3DColumnStacked
        ValueBuffer(1, Index) = 1

        Index = Index + 1
        ValueBuffer(0, Index) = Excel.XlChartType.xlColumnStacked100
        ValueBuffer(1, Index) = 2
        ValueBuffer(2, Index) = ResourceExternal.LoadResString("R667")
        ValueBuffer(3, Index) = ResourceExternal.LoadResString("R664")

        Index = Index + 1
        ValueBuffer(0, Index) = Excel.XlChartType.xl3DColumnStacked100
        ValueBuffer(1, Index) = 2

        Index = Index + 1
        ' The plain 3D column type shares group 0 with the clustered column.
        ValueBuffer(0, Index) = Excel.XlChartType.xl3DColumn
        ValueBuffer(1, Index) = 0

        Index = Index + 1
        ValueBuffer(0, Index) = Excel.XlChartType.xlBarClustered
        ValueBuffer(1, Index) = 3
        ValueBuffer(2, Index) = ResourceExternal.LoadResString("R669")
        ValueBuffer(3, Index) = ResourceExternal.LoadResString("R668")

        Index = Index + 1
        ValueBuffer(0, Index) = Excel.XlChartType.xl3DBarClustered
        ValueBuffer(1, Index) = 3

        Index = Index + 1
        ValueBuffer(0, Index) = Excel.XlChartType.xlBarStacked
        ValueBuffer(1, Index) = 4
        ValueBuffer(2, Index) = ResourceExternal.LoadResString("R670")
        ValueBuffer(3, Index) = ResourceExternal.LoadResString("R668")

        Index = Index + 1
        ValueBuffer(0, Index) = Excel.XlChartType.xl3DBarStacked
        ValueBuffer(1, Index) = 4

        Index = Index + 1
        ValueBuffer(0, Index) = Excel.XlChartType.xlBarStacked100
        ValueBuffer(1, Index) = 5
        ValueBuffer(2, Index) = ResourceExternal.LoadResString("R671")
        ValueBuffer(3, Index) = ResourceExternal.LoadResString("R668")

        Index = Index + 1
        ValueBuffer(0, Index) = Excel.XlChartType.xl3DBarStacked100
        ValueBuffer(1, Index) = 5

        Index = Index + 1
        ValueBuffer(0, Index) = Excel.XlChartType.xlLine
        ValueBuffer(1, Index) = 6
        ValueBuffer(2, Index) = ResourceExternal.LoadResString("R672")
        ValueBuffer(3, Index) = ResourceExternal.LoadResString("R672")

        Index = Index + 1
        ValueBuffer(0, Index) = Excel.XlChartType.xlLineMarkers
        ValueBuffer(1, Index) = 7
        ValueBuffer(2, Index) = ResourceExternal.LoadResString("R673")
        ValueBuffer(3, Index) = ResourceExternal.LoadResString("R672")

        Index = Index + 1
        ValueBuffer(0, Index) = Excel.XlChartType.xlLineStacked
        ValueBuffer(1, Index) = 8
        ValueBuffer(2, Index) = ResourceExternal.LoadResString("R674")
        ValueBuffer(3, Index) = ResourceExternal.LoadResString("R672")

        Index = Index + 1
        ValueBuffer(0, Index) = Excel.XlChartType.xlLineMarkersStacked
        ValueBuffer(1, Index) = 9
        ValueBuffer(2, Index) = ResourceExternal.LoadResString("R675")
        ValueBuffer(3, Index) = ResourceExternal.LoadResString("R672")

        Index = Index + 1
        ValueBuffer(0, Index) = Excel.XlChartType.xlLineStacked100
        ValueBuffer(1, Index) = 10
        ValueBuffer(2, Index) = ResourceExternal.LoadResString("R676")
        ValueBuffer(3, Index) = ResourceExternal.LoadResString("R672")

        Index = Index + 1
        ValueBuffer(0, Index) = Excel.XlChartType.xlLineMarkersStacked100
        ValueBuffer(1, Index) = 11
        ValueBuffer(2, Index) = ResourceExternal.LoadResString("R677")
        ValueBuffer(3, Index) = ResourceExternal.LoadResString("R672")

        Index = Index + 1
        ' 3D line gets group 6, the same code as xlLine and the fallback LookupChartGroup returns
        ' for a type it cannot find.
        ValueBuffer(0, Index) = Excel.XlChartType.xl3DLine
        ValueBuffer(1, Index) = 6

        Index = Index + 1
        ValueBuffer(0, Index) = Excel.XlChartType.xlPie
        ValueBuffer(1, Index) = 18
        ValueBuffer(2, Index) = ResourceExternal.LoadResString("R678")
        ValueBuffer(3, Index) = ResourceExternal.LoadResString("R678")

        Index = Index + 1
        ValueBuffer(0, Index) = Excel.XlChartType.xlPieExploded
        ValueBuffer(1, Index) = 19
        ValueBuffer(2, Index) = ResourceExternal.LoadResString("R679")
        ValueBuffer(3, Index) = ResourceExternal.LoadResString("R678")

        Index = Index + 1
        ValueBuffer(0, Index) = Excel.XlChartType.xl3DPie
        ValueBuffer(1, Index) = 18

        Index = Index + 1
        ValueBuffer(0, Index) = Excel.XlChartType.xl3DPieExploded
        ValueBuffer(1, Index) = 19

        Index = Index + 1
        ' Pie-of-pie and bar-of-pie both map to group 18, like the plain pie.
        ValueBuffer(0, Index) = Excel.XlChartType.xlPieOfPie
        ValueBuffer(1, Index) = 18

        Index = Index + 1
        ValueBuffer(0, Index) = Excel.XlChartType.xlBarOfPie
        ValueBuffer(1, Index) = 18

        Index = Index + 1
        ValueBuffer(0, Index) = Excel.XlChartType.xlXYScatter
        ValueBuffer(1, Index) = 21
        ValueBuffer(2, Index) = ResourceExternal.LoadResString("R681")
        ValueBuffer(3, Index) = ResourceExternal.LoadResString("R680")

        Index = Index + 1
        ValueBuffer(0, Index) = Excel.XlChartType.xlXYScatterSmooth
        ValueBuffer(1, Index) = 22
        ValueBuffer(2, Index) = ResourceExternal.LoadResString("R682")
        ValueBuffer(3, Index) = ResourceExternal.LoadResString("R680")

        Index = Index + 1
        ValueBuffer(0, Index) = Excel.XlChartType.xlXYScatterSmoothNoMarkers
        ValueBuffer(1, Index) = 23
        ValueBuffer(2, Index) = ResourceExternal.LoadResString("R683")
        ValueBuffer(3, Index) = ResourceExternal.LoadResString("R680")

        Index = Index + 1
        ValueBuffer(0, Index) = Excel.XlChartType.xlXYScatterLines
        ValueBuffer(1, Index) = 24
        ValueBuffer(2, Index) = ResourceExternal.LoadResString("R684")
        ValueBuffer(3, Index) = ResourceExternal.LoadResString("R680")

        Index = Index + 1
        ValueBuffer(0, Index) = Excel.XlChartType.xlXYScatterLinesNoMarkers
        ValueBuffer(1, Index) = 25
        ValueBuffer(2, Index) = ResourceExternal.LoadResString("R685")
        ValueBuffer(3, Index) = ResourceExternal.LoadResString("R680")

        Index = Index + 1
        ValueBuffer(0, Index) = Excel.XlChartType.xlBubble
        ValueBuffer(1, Index) = 27
        ValueBuffer(2, Index) = ResourceExternal.LoadResString("R686")
        ValueBuffer(3, Index) = ResourceExternal.LoadResString("R686")

        Index = Index + 1
        ValueBuffer(0, Index) = Excel.XlChartType.xlBubble3DEffect
        ValueBuffer(1, Index) = 27

        Index = Index + 1
        ValueBuffer(0, Index) = Excel.XlChartType.xlArea
        ValueBuffer(1, Index) = 29
        ValueBuffer(2, Index) = ResourceExternal.LoadResString("R687")
        ValueBuffer(3, Index) = ResourceExternal.LoadResString("R687")

        Index = Index + 1
        ValueBuffer(0, Index) = Excel.XlChartType.xl3DArea
        ValueBuffer(1, Index) = 29

        Index = Index + 1
        ValueBuffer(0, Index) = Excel.XlChartType.xlAreaStacked
        ValueBuffer(1, Index) = 30
        ValueBuffer(2, Index) = ResourceExternal.LoadResString("R688")
        ValueBuffer(3, Index) = ResourceExternal.LoadResString("R687")

        Index = Index + 1
        ValueBuffer(0, Index) = Excel.XlChartType.xl3DAreaStacked
        ValueBuffer(1, Index) = 30

        Index = Index + 1
        ValueBuffer(0, Index) = Excel.XlChartType.xlAreaStacked100
        ValueBuffer(1, Index) = 31
        ValueBuffer(2, Index) = ResourceExternal.LoadResString("R697")
        ValueBuffer(3, Index) = ResourceExternal.LoadResString("R687")

        Index = Index + 1
        ValueBuffer(0, Index) = Excel.XlChartType.xl3DAreaStacked100
        ValueBuffer(1, Index) = 31

        Index = Index + 1
        ValueBuffer(0, Index) = Excel.XlChartType.xlDoughnut
        ValueBuffer(1, Index) = 32
        ValueBuffer(2, Index) = ResourceExternal.LoadResString("R689")
        ValueBuffer(3, Index) = ResourceExternal.LoadResString("R689")

        Index = Index + 1
        ValueBuffer(0, Index) = Excel.XlChartType.xlDoughnutExploded
        ValueBuffer(1, Index) = 33
        ValueBuffer(2, Index) = ResourceExternal.LoadResString("R690")
        ValueBuffer(3, Index) = ResourceExternal.LoadResString("R689")

        Index = Index + 1
        ValueBuffer(0, Index) = Excel.XlChartType.xlRadar
        ValueBuffer(1, Index) = 34
        ValueBuffer(2, Index) = ResourceExternal.LoadResString("R691")
        ValueBuffer(3, Index) = ResourceExternal.LoadResString("R691")

        Index = Index + 1
        ValueBuffer(0, Index) = Excel.XlChartType.xlRadarMarkers
        ValueBuffer(1, Index) = 35
        ValueBuffer(2, Index) = ResourceExternal.LoadResString("R692")
        ValueBuffer(3, Index) = ResourceExternal.LoadResString("R691")

        Index = Index + 1
        ValueBuffer(0, Index) = Excel.XlChartType.xlRadarFilled
        ValueBuffer(1, Index) = 36
        ValueBuffer(2, Index) = ResourceExternal.LoadResString("R693")
        ValueBuffer(3, Index) = ResourceExternal.LoadResString("R691")

        Index = Index + 1
        ' All four surface types map to group 6, the line code, and carry no strings.
        ValueBuffer(0, Index) = Excel.XlChartType.xlSurface
        ValueBuffer(1, Index) = 6

        Index = Index + 1
        ValueBuffer(0, Index) = Excel.XlChartType.xlSurfaceTopView
        ValueBuffer(1, Index) = 6

        Index = Index + 1
        ValueBuffer(0, Index) = Excel.XlChartType.xlSurfaceWireframe
        ValueBuffer(1, Index) = 6

        Index = Index + 1
        ValueBuffer(0, Index) = Excel.XlChartType.xlSurfaceTopViewWireframe
        ValueBuffer(1, Index) = 6


        Index = Index + 1
        ValueBuffer(0, Index) = Excel.XlChartType.xlStockHLC
        ValueBuffer(1, Index) = 39
        ValueBuffer(2, Index) = ResourceExternal.LoadResString("R695")
        ValueBuffer(3, Index) = ResourceExternal.LoadResString("R694")

        Index = Index + 1
        ValueBuffer(0, Index) = Excel.XlChartType.xlStockVHLC
        ValueBuffer(1, Index) = 39

        Index = Index + 1
        ValueBuffer(0, Index) = Excel.XlChartType.xlStockOHLC
        ValueBuffer(1, Index) = 40
        ValueBuffer(2, Index) = ResourceExternal.LoadResString("R696")
        ValueBuffer(3, Index) = ResourceExternal.LoadResString("R694")

        Index = Index + 1
        ' Volume-open-high-low-close maps to 39, the high-low-close code, not to 40 as xlStockOHLC
        ' does.
        ValueBuffer(0, Index) = Excel.XlChartType.xlStockVOHLC
        ValueBuffer(1, Index) = 39

    End Sub

    ''' <summary>
    ''' Returns the group code for an Excel chart type number. It rebuilds the table through
    ''' InitChartTable on every call, then scans entries in order and takes field 1 of the first
    ''' entry whose field 0 matches. Example: xlBarStacked matches entry 9 and returns 4.
    ''' </summary>
    Private Function LookupChartGroup(ByVal aiChartComType As Integer) As Integer
        InitChartTable()

        Dim Index As Integer
        Dim iType As Integer

        For Index = 0 To UBound(ValueBuffer, 2)
            If CInt(ValueBuffer(0, Index)) = aiChartComType Then
                iType = CInt(ValueBuffer(1, Index))
                Exit For
            End If
        Next

        ' On a miss the For loop runs to completion and leaves Index one past the upper bound,
        ' which is how the miss is detected; the result then defaults to 6.
        If Index > UBound(ValueBuffer, 2) Then
            iType = 6
        End If

        LookupChartGroup = iType

    End Function

    ''' <summary>
    ''' Appends a Border child holding the line style and weight, plus the colour as hex and the raw
    ''' Color value when the colour is not black. A Nothing border, or a line style of
    ''' xlLineStyleNone or xlAutomatic, writes no element at all.
    ''' </summary>
    Private Sub WriteBorder(ByVal aoExcelObj As Excel.Border, ByVal anXmlObj As Xml.XmlElement)
        If Not aoExcelObj Is Nothing Then
            ' This check runs before On Error Resume Next, so an error reading LineStyle goes to
            ' the caller's handler instead of being skipped.
            If CInt(aoExcelObj.LineStyle) = Excel.XlLineStyle.xlLineStyleNone OrElse CInt(aoExcelObj.LineStyle) = Excel.Constants.xlAutomatic Then Exit Sub
            Dim anXmlObjElement As Xml.XmlElement = _xmlDocument.CreateElement("Border")
            anXmlObj.AppendChild(anXmlObjElement)
            ' From here on, a failing property read only drops its own attribute. The Border
            ' element is already appended, so it can remain with fewer attributes or none.
            On Error Resume Next
            With aoExcelObj
                anXmlObjElement.SetAttribute("LineStyle", CInt(.LineStyle).ToString)
                anXmlObjElement.SetAttribute("Weight", .Weight.ToString)
                Dim asColor As String = BgrToHexColor(CInt(.Color))
                ' Black is treated as the default, so both Color and Color_RGB are left out for
                ' it.
                If Not asColor = "#000000" Then
                    anXmlObjElement.SetAttribute("Color", asColor)
                    anXmlObjElement.SetAttribute("Color_RGB", .Color)
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' Writes one chart object onto anXmlObj in a fixed order: size and position, chart attributes,
    ''' border, rounded corners and background colours. It then appends the datasource, axes and
    ''' chartOption children, and finally ChartGroups. asDataSource and asSMap are only passed
    ''' through to WriteSeries.
    ''' </summary>
    Private Function WriteChartObject(ByVal aoExcelObj As Excel.ChartObject, ByRef anXmlObj As Xml.XmlElement, ByVal asDataSource As String, ByRef asSMap As String) As Boolean

        ' With Resume Next, any Excel property or writer call that raises an error skips just that
        ' statement, and export continues with the rest.
        On Error Resume Next

        Dim oChart As Excel.Chart = aoExcelObj.Chart

        With anXmlObj
            .SetAttribute("width", aoExcelObj.Width)
            .SetAttribute("height", aoExcelObj.Height)
            .SetAttribute("top", aoExcelObj.Top)
            .SetAttribute("left", aoExcelObj.Left)
        End With

        WriteChartAttributes(oChart, anXmlObj)

        '外边框
        WriteBorder(aoExcelObj.Border, anXmlObj)

        '是否圆角
        If aoExcelObj.RoundedCorners Then
            anXmlObj.SetAttribute("RoundedCorners", 1)
        End If

        '背景色
        Dim asBGColor As String = BgrToHexColor(aoExcelObj.Chart.ChartArea.Format.Fill.ForeColor.RGB)
        ' White is treated as the default, so bgColor is only written for other colours;
        ' bgColorPlot below follows the same rule.
        If Not asBGColor = "#FFFFFF" Then anXmlObj.SetAttribute("bgColor", asBGColor)

        '画图区域背景色
        asBGColor = BgrToHexColor(aoExcelObj.Chart.PlotArea.Format.Fill.ForeColor.RGB)
        ' When the plot area fill's colour type is mixed, the chart area's fore colour is used
        ' instead of the plot area's.
        If aoExcelObj.Chart.PlotArea.Format.Fill.ForeColor.Type = Microsoft.Office.Core.MsoColorType.msoColorTypeMixed Then '渐变
            asBGColor = BgrToHexColor(aoExcelObj.Chart.ChartArea.Format.Fill.ForeColor.RGB)
        End If
        If Not asBGColor = "#FFFFFF" Then anXmlObj.SetAttribute("bgColorPlot", asBGColor)

        Dim oXmlElementDataSource As Xml.XmlElement
        oXmlElementDataSource = _xmlDocument.CreateElement("datasource")
        anXmlObj.AppendChild(oXmlElementDataSource)

        '各Series
        Dim iSeriesCount As Integer = CInt(oChart.SeriesCollection.Count)
        Dim iSeriesIndex As Integer
        Dim iNumPointsMax As Integer
        Dim iNumPoints As Integer
        ' SeriesCollection is 1-based. Each series gets its own series element under datasource
        ' before WriteSeries fills it.
        For iSeriesIndex = 1 To iSeriesCount
            Dim oExcelSeries As Excel.Series = oChart.SeriesCollection(iSeriesIndex)
            Dim oXmlElementSeries As Xml.XmlElement = _xmlDocument.CreateElement("series")
            oXmlElementDataSource.AppendChild(oXmlElementSeries)
            WriteSeries(oExcelSeries, oXmlElementSeries, asDataSource, asSMap)

            '取数据点数最大值
            Dim oPointsElement As Xml.XmlElement = oXmlElementSeries.SelectSingleNode("values/item")
            ' The point count comes from the first values/item that WriteSeries wrote, using the
            ' larger of its row span r2 - r1 and column span c2 - c1. For example, r1=2, r2=11,
            ' c1=c2=3 gives 9 and 0, so 9; the difference is not incremented. The maximum across
            ' all series becomes PointsCount.
            If Not oPointsElement Is Nothing Then
                ' GetAttribute returns strings that are converted implicitly for the subtraction.
                ' If an attribute is missing, the conversion raises an error, Resume Next skips
                ' the assignment, and iNumPoints keeps its previous value.
                iNumPoints = oPointsElement.GetAttribute("r2") - oPointsElement.GetAttribute("r1")
                If iNumPoints > iNumPointsMax Then iNumPointsMax = iNumPoints
                iNumPoints = oPointsElement.GetAttribute("c2") - oPointsElement.GetAttribute("c1")
                If iNumPoints > iNumPointsMax Then iNumPointsMax = iNumPoints
            End If
        Next

        ' PointsCount is left out when there are no series or every span is zero.
        If iNumPointsMax > 0 Then anXmlObj.SetAttribute("PointsCount", iNumPointsMax)

        '坐标轴
        Dim oXmlElementAxes As Xml.XmlElement
        oXmlElementAxes = _xmlDocument.CreateElement("axes")
        anXmlObj.AppendChild(oXmlElementAxes)
        ' Only the primary axis group is passed to WriteAxes; WriteAxes looks up the secondary
        ' value axis itself.
        WriteAxes(CType(oChart.Axes(AxisGroup:=Excel.XlAxisGroup.xlPrimary), Excel.Axes), oXmlElementAxes)

        '图属性/Title/Legend/DataTable
        Dim oXmlElementChartOption As Xml.XmlElement
        oXmlElementChartOption = _xmlDocument.CreateElement("chartOption")
        anXmlObj.AppendChild(oXmlElementChartOption)
        ' WriteLegend writes the title first, so chartOption receives title and then legend, and
        ' HasDataTable lands on chartOption itself.
        WriteLegend(oChart, oXmlElementChartOption)

        '图表组
        WriteChartGroups(oChart, anXmlObj)
    End Function

    ''' <summary>
    ''' Appends a title element with the caption and its formatting, or nothing if the chart has no
    ''' title. It has no error handler, so failures go to WriteLegend's Resume Next.
    ''' </summary>
    Private Sub WriteChartTitle(ByVal aoExcelObj As Excel.Chart, ByVal anXmlObj As Xml.XmlElement)
        If Not aoExcelObj.HasTitle Then Exit Sub

        '图标题
        Dim oTitleElement As Xml.XmlElement = _xmlDocument.CreateElement("title")
        anXmlObj.AppendChild(oTitleElement)
        With aoExcelObj.ChartTitle
            oTitleElement.SetAttribute("caption", .Caption)
        End With
        'Font对象
        WriteFormatting(aoExcelObj.ChartTitle, oTitleElement)
    End Sub

    ''' <summary>
    ''' Fills the chartOption element with the title via WriteChartTitle and a legend child. The
    ''' legend child is always appended, with ifHas set to 1 or 0, and a HasDataTable flag is added
    ''' when the chart shows a data table.
    ''' </summary>
    Private Sub WriteLegend(ByVal aoExcelObj As Excel.Chart, ByVal anXmlObj As Xml.XmlElement)
        On Error Resume Next

        '图标题
        WriteChartTitle(aoExcelObj, anXmlObj)

        Dim oLegendElement As Xml.XmlElement = _xmlDocument.CreateElement("legend")
        anXmlObj.AppendChild(oLegendElement)
        If aoExcelObj.HasLegend Then
            oLegendElement.SetAttribute("ifHas", 1)

            ' Position is coded 1 top, 2 bottom, 3 left, 4 right; any other position, such as a
            ' corner, keeps the preset 0.
            oLegendElement.SetAttribute("position", 0)
            Select Case aoExcelObj.Legend.Position
                Case Excel.XlLegendPosition.xlLegendPositionTop
                    oLegendElement.SetAttribute("position", 1)
                Case Excel.XlLegendPosition.xlLegendPositionBottom
                    oLegendElement.SetAttribute("position", 2)
                Case Excel.XlLegendPosition.xlLegendPositionLeft
                    oLegendElement.SetAttribute("position", 3)
                Case Excel.XlLegendPosition.xlLegendPositionRight
                    oLegendElement.SetAttribute("position", 4)
            End Select
        Else
            ' Without a legend, formatting is still attempted below; if reading Legend raises an
            ' error, Resume Next skips it.
            oLegendElement.SetAttribute("ifHas", 0)
        End If

        'Font对象
        WriteFormatting(aoExcelObj.Legend, oLegendElement)

        If aoExcelObj.HasDataTable Then
            anXmlObj.SetAttribute("HasDataTable", 1)
        End If
    End Sub

    ''' <summary>
    ''' Copies a fill colour onto anXmlObj itself as BGColor (hex) and BGColor_RGB (raw). A missing
    ''' interior, a pattern of none, or a white colour writes nothing.
    ''' </summary>
    Private Sub WriteInterior(ByVal aoExcelObj As Excel.Interior, ByVal anXmlObj As Xml.XmlElement)
        On Error Resume Next
        If aoExcelObj Is Nothing Then Exit Sub
        With aoExcelObj
            If CInt(.Pattern) = Excel.XlPattern.xlPatternNone Then Exit Sub
            Dim asColor As String = BgrToHexColor(CInt(.Color))
            If Not asColor = "#FFFFFF" Then
                anXmlObj.SetAttribute("BGColor", asColor)
                anXmlObj.SetAttribute("BGColor_RGB", .Color)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Accepts any late-bound object exposing Font, Interior and Border (a chart title or legend
    ''' here) and writes all three onto the same element. Font goes through WriteFont, fill is
    ''' written as attributes, and the border becomes a Border child. A member the object lacks
    ''' raises an error that Resume Next skips.
    ''' </summary>
    Private Sub WriteFormatting(ByVal aoExcelObj As Object, ByVal anXmlObj As Xml.XmlElement)
        'Font对象
        On Error Resume Next
        If aoExcelObj.Font Is Nothing Then
        Else
            WriteFont(aoExcelObj.Font, anXmlObj)
        End If

        ' These locals start as Nothing, so if reading Interior or Border fails, the Nothing
        ' checks below skip that writer.
        Dim oExcelInterior As Excel.Interior
        Dim oBorder As Excel.Border
        oExcelInterior = aoExcelObj.Interior
        If Not oExcelInterior Is Nothing Then
            WriteInterior(oExcelInterior, anXmlObj)
        End If
        oBorder = aoExcelObj.Border
        If Not oBorder Is Nothing Then
            WriteBorder(oBorder, anXmlObj)
        End If
    End Sub

    ''' <summary>
    ''' Appends one ChartGroup element carrying the kind number from WriteChartGroups and the
    ''' group's layout properties, with Booleans written as 1 or 0. Several properties belong to
    ''' particular chart kinds (e.g. DoughnutHoleSize to doughnuts). Under Resume Next, a property
    ''' that raises an error simply leaves its attribute out.
    ''' </summary>
    Private Sub WriteChartGroup(ByVal aoExcelObj As Excel.ChartGroup, ByVal anXmlObj As Xml.XmlElement, ByVal aeChartGroupType As ChartGroupKind)
        'ChartGroups
        On Error Resume Next
        Dim oXmlElementChartGroup As Xml.XmlElement
        oXmlElementChartGroup = _xmlDocument.CreateElement("ChartGroup")
        anXmlObj.AppendChild(oXmlElementChartGroup)
        oXmlElementChartGroup.SetAttribute("type", aeChartGroupType)
        With aoExcelObj
            oXmlElementChartGroup.SetAttribute("BubbleScale", .BubbleScale)
            oXmlElementChartGroup.SetAttribute("DoughnutHoleSize", .DoughnutHoleSize)
            oXmlElementChartGroup.SetAttribute("GapWidth", .GapWidth)
            oXmlElementChartGroup.SetAttribute("FirstSliceAngle", .FirstSliceAngle)

            oXmlElementChartGroup.SetAttribute("Has3DShading", VB.IIf(.Has3DShading, 1, 0))
            oXmlElementChartGroup.SetAttribute("HasDropLines", VB.IIf(.HasDropLines, 1, 0))
            oXmlElementChartGroup.SetAttribute("HasHiLoLines", VB.IIf(.HasHiLoLines, 1, 0))
            oXmlElementChartGroup.SetAttribute("HasRadarAxisLabels", VB.IIf(.HasRadarAxisLabels, 1, 0))
            oXmlElementChartGroup.SetAttribute("HasSeriesLines", VB.IIf(.HasSeriesLines, 1, 0))
            oXmlElementChartGroup.SetAttribute("HasUpDownBars", VB.IIf(.HasUpDownBars, 1, 0))
            oXmlElementChartGroup.SetAttribute("SecondPlotSize", .SecondPlotSize)
            oXmlElementChartGroup.SetAttribute("ShowNegativeBubbles", VB.IIf(.ShowNegativeBubbles, 1, 0))
            oXmlElementChartGroup.SetAttribute("Overlap", .Overlap)
            oXmlElementChartGroup.SetAttribute("SizeRepresents", .SizeRepresents)
            oXmlElementChartGroup.SetAttribute("SplitType", .SplitType)
            oXmlElementChartGroup.SetAttribute("SplitValue", .SplitValue)
            oXmlElementChartGroup.SetAttribute("VaryByCategories", VB.IIf(.VaryByCategories, 1, 0))
        End With
    End Sub

    ''' <summary>
    ''' Writes a ChartGroups child only when the chart has groups, then visits six group collections
    ''' in a fixed order. Each ChartGroup is tagged with its kind: 1 area, 2 bar, 3 column, 4
    ''' doughnut, 5 line, 6 pie. Groups reachable through none of these get no element.
    ''' </summary>
    Private Sub WriteChartGroups(ByVal aoExcelObj As Excel.Chart, ByVal anXmlObj As Xml.XmlElement)
        On Error Resume Next
        If TryCast(aoExcelObj.ChartGroups(), Excel.ChartGroups).Count = 0 Then Exit Sub

        Dim oXmlElementChartGroups As Xml.XmlElement
        oXmlElementChartGroups = _xmlDocument.CreateElement("ChartGroups")
        anXmlObj.AppendChild(oXmlElementChartGroups)

        Dim iChartGroupsIndex As Integer
        Dim iChartGroupType As Integer
        Dim iChartGroups As Integer
        For iChartGroupType = 1 To 6
            Dim oExcelChartGroups As Excel.ChartGroups
            Dim oExcelChartGroup As Excel.ChartGroup
            ' Both are reset on every pass, so a collection call that fails under Resume Next
            ' leaves Nothing rather than the previous kind's object, which would otherwise be
            ' written again under the new kind.
            oExcelChartGroups = Nothing
            oExcelChartGroup = Nothing
            Select Case iChartGroupType
                Case 1 '面积图
                    oExcelChartGroups = aoExcelObj.AreaGroups()
                Case 2
                    oExcelChartGroups = aoExcelObj.BarGroups()
                Case 3
                    oExcelChartGroups = aoExcelObj.ColumnGroups()
                Case 4
                    oExcelChartGroups = aoExcelObj.DoughnutGroups()
                Case 5
                    oExcelChartGroups = aoExcelObj.LineGroups()
                Case 6
                    oExcelChartGroups = aoExcelObj.PieGroups()
                    ' The pie pass also writes the 3D pie group, a single group rather than a
                    ' collection; if that call fails, the reset to Nothing skips it.
                    oExcelChartGroup = aoExcelObj.Pie3DGroup
            End Select
            If Not oExcelChartGroups Is Nothing Then
                ' Zeroed first so that a failing Count gives an empty loop instead of reusing the
                ' previous kind's count.
                iChartGroups = 0
                iChartGroups = oExcelChartGroups.Count
                For iChartGroupsIndex = 1 To iChartGroups
                    WriteChartGroup(oExcelChartGroups.Item(iChartGroupsIndex), oXmlElementChartGroups, CType(iChartGroupType, ChartGroupKind))
                Next
            End If
            If Not oExcelChartGroup Is Nothing Then
                WriteChartGroup(oExcelChartGroup, oXmlElementChartGroups, CType(iChartGroupType, ChartGroupKind))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes the primary axes of Excel axis types 1, 2 and 3 (category, value, series) as x, y and
    ''' z through WriteAxis. It also writes the secondary value axis, again named y. An empty
    ''' collection writes nothing.
    ''' </summary>
    Private Sub WriteAxes(ByVal aoExcelObj As Excel.Axes, ByVal anXmlObj As Xml.XmlElement)
        ' This check comes before On Error Resume Next, so a failure here goes to the caller's
        ' handler.
        If aoExcelObj.Count = 0 Then Exit Sub
        Dim iAxisTypeIndex As Integer
        Dim sAxisType As String
        sAxisType = ""

        Dim iAxisTypeIndexMax As Integer
        iAxisTypeIndexMax = 3
        On Error Resume Next
        Dim oAxis As Excel.Axis
        For iAxisTypeIndex = 1 To iAxisTypeIndexMax
            ' Reset before each lookup so that a failing lookup, as for an absent axis, leaves
            ' Nothing and jumps to 1111 at the end of the loop.
            oAxis = Nothing
            oAxis = aoExcelObj.Item(iAxisTypeIndex, Excel.XlAxisGroup.xlPrimary)
            If oAxis Is Nothing Then GoTo 1111
            Select Case iAxisTypeIndex
                Case 1
                    sAxisType = "x"
                Case 2
                    sAxisType = "y"
                Case 3
                    sAxisType = "z"
            End Select
            WriteAxis(sAxisType, aoExcelObj.Item(iAxisTypeIndex, Excel.XlAxisGroup.xlPrimary), anXmlObj)

            '辅助坐标轴
            If iAxisTypeIndex = 2 Then
                ' Only the value axis is looked up in the secondary group; it is written right
                ' after the primary one, under the same y name.
                oAxis = Nothing
                oAxis = aoExcelObj.Item(iAxisTypeIndex, Excel.XlAxisGroup.xlSecondary)
                If oAxis Is Nothing Then
                Else
                    WriteAxis(sAxisType, oAxis, anXmlObj)
                End If
            End If
1111:
        Next
    End Sub

End Module
