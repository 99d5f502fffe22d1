' Turns an Excel chart's axes, series, data labels and fonts into XML elements. Every element is
' created from the shared _xmlDocument and attached under a parent element the caller supplies.
' WriteSeries drives the series path: it writes the series properties, gets the SERIES formula (or
' rebuilds its parts from Name, XValues and Values), and splits the formula into caption, category
' and value parts. WriteCellReference, WriteCategories and WriteValues then turn sheet names into
' indexes through FindSheetIndex against sheetList and add messages to the ByRef errors string.
' ParseRange and ParseCellAddress turn A1-style text into numeric rows and columns, and much of
' the code runs under On Error Resume Next, so a property read that fails skips that one
' statement.
Imports System.Xml
Imports Microsoft.Office.Interop

Partial Module ChartXmlExporter

    ''' <summary>
    ''' Because of On Error Resume Next, any Axis property that raises for this axis kind drops only
    ''' its own SetAttribute call, so the element holds whatever could be read; booleans are stored
    ''' as 1 or 0.
    ''' </summary>
    Private Sub WriteAxis(ByVal axisType As String, ByVal targetAxis As Excel.Axis, ByVal parent As XmlElement)
        '分坐标轴
        On Error Resume Next
        Dim axisElement As XmlElement
        axisElement = _xmlDocument.CreateElement("axis")
        parent.AppendChild(axisElement)
        With targetAxis
            axisElement.SetAttribute("type", axisType)
            axisElement.SetAttribute("AxisGroup", .AxisGroup)
            axisElement.SetAttribute("AxisBetweenCategories", IIf(.AxisBetweenCategories, 1, 0))
            axisElement.SetAttribute("BaseUnit", .BaseUnit)
            axisElement.SetAttribute("BaseUnitIsAuto", IIf(.BaseUnitIsAuto, 1, 0))
            axisElement.SetAttribute("CategoryType", .CategoryType)
            axisElement.SetAttribute("Crosses", .Crosses)
            ' CrossesAt is only written when the crossing point is custom, because otherwise Excel
            ' picks the crossing point itself.
            If .Crosses = Excel.XlAxisCrosses.xlAxisCrossesCustom Then
                axisElement.SetAttribute("CrossesAt", .CrossesAt)
            End If
            axisElement.SetAttribute("HasMajorGridlines", IIf(.HasMajorGridlines, 1, 0))
            axisElement.SetAttribute("HasMinorGridlines", IIf(.HasMinorGridlines, 1, 0))
            axisElement.SetAttribute("MajorUnitIsAuto", IIf(.MajorUnitIsAuto, 1, 0))
            axisElement.SetAttribute("MajorUnit", .MajorUnit)
            axisElement.SetAttribute("MajorTickMark", .MajorTickMark)
            axisElement.SetAttribute("MajorUnitScale", .MajorUnitScale)
            axisElement.SetAttribute("MinorUnitIsAuto", IIf(.MinorUnitIsAuto, 1, 0))
            axisElement.SetAttribute("MinorUnit", .MinorUnit)
            axisElement.SetAttribute("MinorTickMark", .MinorTickMark)
            axisElement.SetAttribute("MinorUnitScale", .MinorUnitScale)
            axisElement.SetAttribute("MaximumScale", .MaximumScale)
            axisElement.SetAttribute("MaximumScaleIsAuto", IIf(.MaximumScaleIsAuto, 1, 0))
            axisElement.SetAttribute("MinimumScale", .MinimumScale)
            axisElement.SetAttribute("MinimumScaleIsAuto", IIf(.MinimumScaleIsAuto, 1, 0))
            axisElement.SetAttribute("ScaleType", .ScaleType)
            axisElement.SetAttribute("TickLabelPosition", .TickLabelPosition)
            axisElement.SetAttribute("TickLabelSpacing", .TickLabelSpacing)
            axisElement.SetAttribute("TickMarkSpacing", .TickMarkSpacing)
            axisElement.SetAttribute("VaryByCategories", IIf(CObj(targetAxis).VaryByCategories, 1, 0))
            ' The False default matters: if reading HasDisplayUnitLabel raises, the assignment is
            ' skipped and no unit-label attributes are written.
            Dim hasUnitLabel As Boolean = False
            hasUnitLabel = .HasDisplayUnitLabel
            If hasUnitLabel Then
                '显示单位说明
                axisElement.SetAttribute("HasDisplayUnitLabel", 1)
                axisElement.SetAttribute("DisplayUnit", .DisplayUnit)
                ' The custom divisor is written only for the custom display unit; the built-in
                ' units are fully described by DisplayUnit.
                If .DisplayUnit = Excel.Constants.xlCustom Then
                    axisElement.SetAttribute("DisplayUnitCustom", .DisplayUnitCustom)
                End If
                Dim labelElement As XmlElement
                labelElement = _xmlDocument.CreateElement("DisplayUnitLabel")
                axisElement.AppendChild(labelElement)
                labelElement.SetAttribute("caption", .DisplayUnitLabel.Caption)
            End If
            If .HasTitle Then
                Dim labelElement As XmlElement
                labelElement = _xmlDocument.CreateElement("title")
                axisElement.AppendChild(labelElement)
                labelElement.SetAttribute("caption", .AxisTitle.Caption)
            End If
        End With
        'tick label
        Dim tickLabelsElement As XmlElement
        ' The TickLabels element is appended for every axis, even one whose other reads failed,
        ' and the font is nested inside it.
        tickLabelsElement = _xmlDocument.CreateElement("TickLabels")
        axisElement.AppendChild(tickLabelsElement)
        With targetAxis.TickLabels
            tickLabelsElement.SetAttribute("NumberFormat", .NumberFormat)
            tickLabelsElement.SetAttribute("NumberFormatLinked", IIf(.NumberFormatLinked, 1, 0))
            tickLabelsElement.SetAttribute("NumberFormatLocal", .NumberFormatLocal)
            WriteFont(.Font, tickLabelsElement)
        End With
    End Sub

    ''' <summary>
    ''' Appends a Font element only when ReadFontProperties leaves at least one non-default value,
    ''' so a 10pt black plain font adds nothing to parent.
    ''' </summary>
    Private Sub WriteFont(ByVal excelFont As Excel.Font, ByVal parent As XmlElement)
        If excelFont Is Nothing Then Exit Sub
        Dim foreColorRgb As Integer
        Dim fontElement As XmlElement
        fontElement = _xmlDocument.CreateElement("Font")
        Dim fontName As String = ""
        Dim fontSize As String = ""
        Dim fontStyle As String
        Dim foreColor As String = ""
        fontStyle = ""
        ReadFontProperties(excelFont, fontName, fontSize, foreColor, fontStyle, foreColorRgb)
        With fontElement
            If fontName <> "" Then .SetAttribute("FontName", fontName)
            If fontSize <> "" Then .SetAttribute("FontSize", fontSize)
            If foreColor <> "" Then
                .SetAttribute("ForeColor", foreColor)
                ' The raw Color integer is kept next to the hex form, but only when the hex form
                ' survived the black filter.
                .SetAttribute("ForeColor_RGB", foreColorRgb)
            End If
            If fontStyle <> "" Then .SetAttribute("FontStyle", fontStyle)
        End With
        ' When every value was blanked as a default, the element is dropped rather than left
        ' empty.
        If fontElement.Attributes.Count = 0 Then Exit Sub
        parent.AppendChild(fontElement)
    End Sub

    ''' <summary>
    ''' Fills the ByRef outputs, leaving them untouched for any property that raises or is DBNull;
    ''' blank strings mean the value is not written.
    ''' </summary>
    Private Sub ReadFontProperties(ByVal excelFont As Excel.Font, ByRef fontName As String, ByRef fontSize As String, ByRef foreColor As String, ByRef fontStyle As String, ByRef colorValue As Integer)
        On Error Resume Next
        If (Not IsDBNull(excelFont.Name)) Then fontName = excelFont.Name.ToString
        Dim sizeValue As Integer
        ' Size goes into an Integer, so fractional sizes are rounded, e.g. 10.5 becomes 10 and is
        ' then blanked as the default; if the read fails, 0 gives "0pt".
        If (Not IsDBNull(excelFont.Size)) Then sizeValue = excelFont.Size
        fontSize = sizeValue & "pt"
        ' 10pt is treated as the default size and left out.
        If fontSize = 10 & "pt" Then fontSize = ""
        If (Not IsDBNull(excelFont.Color)) Then
            foreColor = BgrToHexColor(excelFont.Color)
            colorValue = excelFont.Color
        End If
        ' Black is treated as the default colour, so only the hex string is cleared; colorValue
        ' keeps the number but WriteFont ignores it.
        If foreColor = "#000000" Then foreColor = ""
        If (Not IsDBNull(excelFont.Bold)) Then
            If excelFont.Bold Then fontStyle = "bold"
        End If
        If (Not IsDBNull(excelFont.Italic)) Then
            ' Styles are joined with spaces, e.g. bold plus underline gives "bold underline",
            ' while italic alone gives " italic" with a leading space.
            If excelFont.Italic Then fontStyle = fontStyle & " italic"
        End If
        If (Not IsDBNull(excelFont.Underline)) Then
            If CInt(excelFont.Underline) = Excel.XlUnderlineStyle.xlUnderlineStyleSingle Then fontStyle = fontStyle & " underline"
        End If
    End Sub

    Private Sub WriteSeries(ByVal chartSeries As Excel.Series, ByVal seriesElement As XmlElement, ByVal sheetList As String, ByRef errors As String)
        ' Clearing first makes sure the later Err.Number test only sees errors raised inside this
        ' method.
        Err.Clear()
        On Error Resume Next
        '基本属性
        WriteSeriesProperties(chartSeries, seriesElement)
        Dim formula As String
        ' Cleared again so that only a failure of the Formula read picks the fallback branch.
        Err.Clear()
        formula = chartSeries.Formula
        Dim parts() As String
        Dim sourceRange As Excel.Range
        If Err.Number <> 0 Then
            Err.Clear()
            ' The fallback builds the same three parts a split formula gives: a "=SERIES(" prefix
            ' so WriteCellReference can strip it, then quoted sheet-qualified addresses for the
            ' categories and values.
            ReDim parts(2)
            formula = chartSeries.Name
            parts(0) = "=SERIES(" & formula
            sourceRange = chartSeries.XValues
            parts(1) = "'" & sourceRange.Worksheet.Name & "'!" & sourceRange.Address
            sourceRange = chartSeries.Values
            parts(2) = "'" & sourceRange.Worksheet.Name & "'!" & sourceRange.Address
        Else
            ' The attribute name is spelled "fomula" as written and must stay that way for
            ' whatever reads the XML.
            seriesElement.SetAttribute("fomula", formula)
            ' A plain =SERIES(name,cats,vals,order) splits into 4 parts and a bubble series into
            ' 5; more than that means a parenthesised union holds commas, so SplitSeriesFormula
            ' re-parses it.
            parts = Split(formula, ",")
            If UBound(parts) > 4 Then
                SplitSeriesFormula(formula, parts)
            End If
        End If
        Dim captionElement, categoryElement, valuesElement As XmlElement
        captionElement = _xmlDocument.CreateElement("caption")
        seriesElement.AppendChild(captionElement)
        ' If the caption's sheet cannot be resolved, the series keeps only its caption element,
        ' with no category, values, labels or border.
        If WriteCellReference(parts(0), captionElement, sheetList, errors) = False Then
            Exit Sub
        End If
        ' "catagory" is the element name as written; readers of the XML depend on it.
        categoryElement = _xmlDocument.CreateElement("catagory")
        seriesElement.AppendChild(categoryElement)
        WriteCategories(chartSeries, parts(1), categoryElement, sheetList, errors)
        valuesElement = _xmlDocument.CreateElement("values")
        seriesElement.AppendChild(valuesElement)
        WriteValues(parts(2), valuesElement, sheetList, errors)
        '数据标签
        WriteDataLabels(chartSeries, seriesElement)
        Dim seriesBorder As Excel.Border
        seriesBorder = chartSeries.Border
        If seriesBorder Is Nothing Then
        Else
            '边框
            WriteBorder(seriesBorder, seriesElement)
        End If

        ' The local references are cleared at the end; the elements stay attached to
        ' seriesElement.
        categoryElement = Nothing
        valuesElement = Nothing
        captionElement = Nothing

    End Sub

    Private Sub WriteDataLabels(ByVal chartSeries As Excel.Series, ByVal seriesElement As XmlElement)
        Dim labelElement As XmlElement
        labelElement = _xmlDocument.CreateElement("dataLabel")
        seriesElement.AppendChild(labelElement)
        ' ifHas is written for every series, so the dataLabel element exists even when the series
        ' has no labels.
        labelElement.SetAttribute("ifHas", IIf(chartSeries.HasDataLabels, 1, 0))
        If chartSeries.HasDataLabels = False Then Exit Sub
        Dim seriesLabels As Excel.DataLabels
        seriesLabels = chartSeries.DataLabels()
        With seriesLabels
            labelElement.SetAttribute("NumberFormat", .NumberFormat)
            labelElement.SetAttribute("NumberFormatLinked", IIf(.NumberFormatLinked, 1, 0))
            labelElement.SetAttribute("NumberFormatLocal", .NumberFormatLocal)
            labelElement.SetAttribute("Orientation", .Orientation)
            labelElement.SetAttribute("Position", .Position)
            labelElement.SetAttribute("ShowBubbleSize", IIf(.ShowBubbleSize, 1, 0))
            labelElement.SetAttribute("ShowCategoryName", IIf(.ShowCategoryName, 1, 0))
            labelElement.SetAttribute("ShowLegendKey", IIf(.ShowLegendKey, 1, 0))
            labelElement.SetAttribute("ShowPercentage", IIf(.ShowPercentage, 1, 0))
            labelElement.SetAttribute("ShowSeriesName", IIf(.ShowSeriesName, 1, 0))
            labelElement.SetAttribute("ShowValue", IIf(.ShowValue, 1, 0))
            labelElement.SetAttribute("Separator", .Separator)
        End With
        ' WriteFormatting adds the labels' formatting under the same dataLabel element.
        WriteFormatting(seriesLabels, labelElement)
    End Sub

    ''' <summary>
    ''' Rebuilds parts(1) and parts(2) when the categories or values are parenthesised unions.
    ''' parts(0) keeps the caption from the plain split. Example:
    ''' =SERIES(S!$B$1,(S!$A$2,S!$A$4),(S!$B$2,S!$B$4),1) gives parts(1)="S!$A$2,S!$A$4" and
    ''' parts(2)="S!$B$2,S!$B$4".
    ''' </summary>
    Private Sub SplitSeriesFormula(ByVal formula As String, ByRef parts() As String)
        parts = Split(formula, ",")
        Dim firstComma, lastComma As Integer
        Dim middle As String
        firstComma = InStr(formula, ",")
        lastComma = InStrRev(formula, ",")
        ' middle is the text between the first and the last comma, i.e. the categories and values
        ' with the caption and plot order removed.
        middle = Mid(formula, firstComma + 1, lastComma - firstComma - 1)
        If Left(middle, 1) = "(" Then
            ' For a union, the category part ends at the first ")," and its inner text, without
            ' the brackets, becomes parts(1).
            firstComma = InStr(middle, "),")
            parts(1) = Mid(middle, 2, firstComma - 2)
            ' Adding one moves firstComma from the ")" onto the comma that separates categories
            ' from values.
            firstComma = firstComma + 1
        Else
            ' A plain category reference has no commas, so the first comma in middle is the
            ' separator and parts(1) from the plain split is kept.
            firstComma = InStr(middle, ",")
        End If
        ' When exactly one character follows the separating comma, parts(2) is set empty and
        ' parsing stops.
        If (firstComma + 1) = Len(middle) Then
            parts(2) = ""

            Exit Sub
        End If
        middle = Mid(middle, firstComma + 1)
        If Left(middle, 1) = "(" Then
            ' A parenthesised value union loses its outer brackets, leaving comma-separated
            ' references for WriteValues.
            parts(2) = Mid(middle, 2, Len(middle) - 2)
        Else
            parts(2) = middle
        End If
    End Sub

    ''' <summary>
    ''' Writes one caption reference and returns False only when its sheet is not in sheetList. Text
    ''' without "!" becomes a literal (type 1); otherwise it becomes a sheet reference (type 0) with
    ''' a sheet index, the cell text and its top-left row and column.
    ''' </summary>
    Private Function WriteCellReference(ByVal reference As String, ByVal target As XmlElement, ByVal sheetList As String, ByRef errors As String) As Boolean
        On Error Resume Next
        Dim row1, col1, row2, col2 As Integer
        WriteCellReference = False
        Dim position As Integer
        Dim cellText, valueText, sheetName, sheetIndex As String
        Dim parseError As String = ""
        valueText = ""
        ' Everything up to the first "(" is dropped, removing the "=SERIES(" prefix; when there is
        ' no "(", InStr gives 0 and the whole text is kept.
        position = InStr(1, reference, "(")
        valueText = Mid(reference, position + 1)
        position = InStr(1, valueText, "!")
        If position = 0 Then
            '数值型
            target.SetAttribute("type", 1)
            If valueText <> "" Then
                ' Surrounding double quotes are removed from a literal, e.g. "Sales" in quotes
                ' becomes Sales; a bare pair of quotes is kept as it is.
                If Left(valueText, 1) = """" And Right(valueText, 1) = """" And Len(valueText) > 2 Then valueText = Mid(valueText, 2, Len(valueText) - 2)
            End If
            target.InnerText = valueText
        Else
            sheetName = Mid(valueText, 1, position - 1)
            cellText = Mid(valueText, position + 1)
            position = InStr(sheetName, "]")
            ' An external reference such as '[Book.xlsx]Q 1'! keeps only the text after "]", and
            ' the trailing quote is cut, giving Q 1.
            If position > 1 Then
                sheetName = Mid(sheetName, position + 1)
                If sheetName.EndsWith("'") Then sheetName = Left(sheetName, Len(sheetName) - 1)
            End If
            If sheetName.StartsWith("'") Then
                ' A quoted name loses its outer quotes and doubled quotes are undone, e.g. 'It''s'
                ' becomes It's.
                sheetName = sheetName.Substring(1, sheetName.Length - 2).Replace("''", "'")
            End If
            sheetIndex = FindSheetIndex(sheetName, sheetList, "")
            If sheetIndex = "" Then
                errors = errors & " getCharts error: " & Replace(ESClient10.ResourceExternal.LoadResString("R578"), "@", sheetName) & vbCrLf
                Exit Function
            Else
                target.SetAttribute("type", 0)
                target.SetAttribute("sheet", sheetIndex)
                ' Dollar signs are removed, so $A$1:$A$5 is stored as A1:A5.
                cellText = Replace(cellText, "$", "")
                target.SetAttribute("cell", cellText)
                ' ParseRange's result is not checked here; only the normalised top-left corner is
                ' written, as r1 and c1.
                ParseRange(cellText, row1, col1, row2, col2, parseError)
                target.SetAttribute("r1", row1)
                target.SetAttribute("c1", col1)
            End If
        End If
        WriteCellReference = True
    End Function

    ''' <summary>
    ''' Accepts a single cell or a start:end pair and returns the corners ordered, e.g. "C5:A1"
    ''' gives row1=1, col1=1, row2=5, col2=3. Any error raised while parsing ends up in errorMessage
    ''' and a False result.
    ''' </summary>
    Private Function ParseRange(ByVal rangeText As String, ByRef row1 As Integer, ByRef col1 As Integer, ByRef row2 As Integer, ByRef col2 As Integer, Optional ByRef errorMessage As String = "") As Boolean
        On Error GoTo ErrorHandler
        Dim endCell, startCell As String
        Dim colonPos As Long
        ParseRange = False
        colonPos = InStr(rangeText, ":")
        If colonPos = 0 Then
            startCell = rangeText
            endCell = startCell
        Else
            startCell = Mid(rangeText, 1, colonPos - 1)
            endCell = Mid(rangeText, colonPos + 1)
        End If
        If Not ParseCellAddress(startCell, row1, col1, errorMessage) Then
            Exit Function
        End If
        If Not ParseCellAddress(endCell, row2, col2, errorMessage) Then
            Exit Function
        End If
        Dim swap As Long
        If row1 > row2 Then
            swap = row1
            row1 = row2
            row2 = swap
        End If
        If col1 > col2 Then
            swap = col1
            col1 = col2
            col2 = swap
        End If
        ' Returning here keeps successful calls from falling into ErrorHandler.
        Return True
ErrorHandler:
        errorMessage = Err.Description
        Return False
    End Function

    ''' <summary>
    ''' Splits an address at its first digit into column letters and row digits, e.g. "$AB$12" gives
    ''' "AB" and "12". The row is checked against the number of rows in a worksheet column of the
    ''' host Excel application. Each Err.Raise jumps to ErrorHandler, so the Exit Function lines
    ''' after it are not reached.
    ''' </summary>
    Public Function ParseCellAddress(ByVal address As String, ByRef row As Integer, ByRef column As Integer, Optional ByRef errorMessage As String = "") As Boolean
        On Error GoTo ErrorHandler
        Dim character As String
        Dim index, length As Integer
        Dim cleaned As String = Replace(address, "$", "")
        length = Len(cleaned)
        If length = 0 Then
            ' The resource message is appended to errorMessage, not assigned, so earlier text is
            ' kept.
            errorMessage = errorMessage & Replace(ESClient10.ResourceExternal.LoadResString("R31101"), "@", address)
            Return False
        End If
        Dim columnPart As String = ""
        Dim rowPart As String = ""
        For index = 1 To length
            character = Mid(cleaned, index, 1)
            If IsNumeric(character) Then
                rowPart = Mid(cleaned, index)
                Exit For
            End If
            columnPart &= character
        Next
        ' row is reset to 0 before the checks and only given a value once the digits pass, so a
        ' failed call leaves 0 in it.
        row = 0
        If Trim(rowPart) = "" Then
            ParseCellAddress = False
            Err.Raise(-1, , "行号错误")
            Exit Function
        End If
        If Not IsNumeric(rowPart) Then
            ParseCellAddress = False
            Err.Raise(-1, , "行号错误")
            Exit Function
        End If
        ' IsNumeric accepts "1.5", so a decimal point is rejected separately.
        If InStr(rowPart, ".") <> 0 Then
            ParseCellAddress = False
            Err.Raise(-1, , "行号错误")
            Exit Function
        End If
        If CLng(rowPart) < 1 OrElse CLng(rowPart) > TryCast(ExcelHost.ExcelApplication.Cells(1, 1), Excel.Range).EntireColumn.Rows.Count Then
            ParseCellAddress = False
            Err.Raise(-1, , Replace("行号超出范围 @", "@", "1~" & TryCast(ExcelHost.ExcelApplication.Cells(1, 1), Excel.Range).EntireColumn.Rows.Count))
            Exit Function
        End If
        row = CInt(CLng(rowPart))
        column = ColumnLetterToIndex(columnPart, errorMessage)
        If column <= 0 Then
            ParseCellAddress = False
            ' If ColumnLetterToIndex already filled errorMessage, the method returns False without
            ' raising, so that message is kept as it is.
            If errorMessage = "" Then
                Err.Raise(-1, , "列号错误")
                Exit Function
            End If
        Else
            Return True
        End If
        Exit Function
ErrorHandler:
        errorMessage = Err.Description
        Return False
    End Function

    ''' <summary>
    ''' Writes one reference per comma-separated item of the category text. When there is no
    ''' category range, it writes the series' literal XValues array as a single comma-joined
    ''' attribute instead, e.g. Q1 and Q2 give "Q1,Q2".
    ''' </summary>
    Private Sub WriteCategories(ByVal chartSeries As Excel.Series, ByVal categoryText As String, ByVal target As XmlElement, ByVal sheetList As String, ByRef errors As String)
        On Error Resume Next
        Dim index, upper As Integer
        Dim references As String = ""
        references = categoryText
        Dim items() As String
        If references <> "" Then
            If InStr(references, ",") > 0 Then
                items = Split(references, ",")
            Else
                ReDim items(0)
                items(0) = references
            End If
            upper = UBound(items)
            For index = 0 To upper
                WriteReference(items(index), target, sheetList, errors)
            Next
            Exit Sub
        End If
        ' The literal fallback only runs when XValues comes back as an array; any other type
        ' leaves target without the XValues attribute.
        If LCase(TypeName(chartSeries.XValues)) = "variant()" Then
            Dim xValueList As String = ""
            upper = UBound(chartSeries.XValues)
            ' The loop runs from index 1 up to UBound.
            For index = 1 To upper
                If xValueList.Length = 0 Then
                    xValueList = chartSeries.XValues(index)
                Else
                    xValueList = xValueList & "," & chartSeries.XValues(index)
                End If
            Next
            target.SetAttribute("XValues", xValueList)
        End If
    End Sub

    ''' <summary>
    ''' Writes one reference element per comma-separated item of the value text; empty text adds
    ''' nothing.
    ''' </summary>
    Private Sub WriteValues(ByVal valuesText As String, ByVal target As XmlElement, ByVal sheetList As String, ByRef errors As String)
        On Error Resume Next
        Dim items() As String
        Dim references As String = ""
        Dim index, upper As Integer
        references = valuesText
        If references = "" Then Exit Sub
        If InStr(references, ",") > 0 Then
            items = Split(references, ",")
        Else
            ReDim items(0)
            items(0) = references
        End If
        upper = UBound(items)
        For index = 0 To upper
            WriteReference(items(index), target, sheetList, errors)
        Next

    End Sub

    ''' <summary>
    ''' Cleans the sheet name the same way WriteCellReference does and passes it with the raw cell
    ''' text to AppendSheetRangeItem. The cell text keeps its dollar signs here.
    ''' </summary>
    Private Sub WriteReference(ByVal reference As String, ByVal target As XmlElement, ByVal sheetList As String, ByRef errors As String)
        Dim refText As String
        Dim position As Integer
        refText = reference
        position = InStr(1, refText, "!")
        Dim sheetName, cellText As String
        sheetName = Mid(refText, 1, position - 1)
        cellText = Mid(refText, position + 1)
        position = InStr(sheetName, "]")
        If position > 1 Then
            sheetName = Mid(sheetName, position + 1)
            If sheetName.EndsWith("'") Then sheetName = Left(sheetName, Len(sheetName) - 1)
        End If
        If sheetName.StartsWith("'") Then
            sheetName = sheetName.Substring(1, sheetName.Length - 2).Replace("''", "'")
        End If
        AppendSheetRangeItem(target, sheetName, cellText, sheetList, errors)
    End Sub

    ''' <summary>
    ''' Copies the series' chart-type, axis-group, bar-shape and marker settings. Explosion is
    ''' written only when it is numeric and above zero, and error bars and leader lines only when
    ''' present, so missing attributes mean defaults.
    ''' </summary>
    Private Sub WriteSeriesProperties(ByVal chartSeries As Excel.Series, ByVal seriesElement As XmlElement)
        '主要属性
        With chartSeries
            seriesElement.SetAttribute("ChartType", .ChartType)
            seriesElement.SetAttribute("AxisGroup", .AxisGroup)
            seriesElement.SetAttribute("BarShape", .BarShape)
            If IsNumeric(chartSeries.Explosion) = True Then
                '分离扇面
                If chartSeries.Explosion > 0 Then seriesElement.SetAttribute("Explosion", .Explosion)
            End If
            If .HasErrorBars Then
                '误差线
                seriesElement.SetAttribute("HasErrorBars", 1)
            End If
            If .HasLeaderLines Then
                seriesElement.SetAttribute("HasLeaderLines", 1)
            End If
            seriesElement.SetAttribute("MarkerStyle", .MarkerStyle)
            seriesElement.SetAttribute("MarkerSize", .MarkerSize)

        End With
    End Sub

End Module
