' Writes the active workbook's formatting into an XML configuration held in the module's shared
' _xmlDocument. ExportSheetSettings loads the config text, records the active sheet, and refreshes
' each matching sh node's hidden flag, att child and background. ExportCellStyle reduces a range's
' fill, borders, font, alignment, wrap, indent and shrink-to-fit to one key and reuses or appends
' a matching xl element under root; RegisterFont does the same for font elements under fonts. New
' elements are created from _xmlDocument, so root must belong to that document. Failures are
' appended to errorLog rather than raised to the caller.
Imports System.Xml

Imports Microsoft.Office.Interop

Partial Module ChartXmlExporter

    '**回写配置信息
    Private Sub ExportSheetSettings(ByRef root As XmlElement, ByVal configXml As String, ByRef errorLog As String)

        ' An empty config string leaves root and errorLog untouched and loads nothing.
        If configXml = "" Then
            Exit Sub
        End If

        ' Any failure while loading or exporting jumps to L1, which logs it and resumes at L0, so
        ' the remaining sheets are not processed.
        On Error GoTo L1

        ' Loading replaces the shared document's content, and root is ByRef, so the caller
        ' receives the new document element.
        _xmlDocument.LoadXml(configXml)
        root = _xmlDocument.DocumentElement

        Dim i As Integer
        Dim activeIndex As Integer
        Dim sheetCount As Integer
        '记录第一张表的位置序号
        sheetCount = ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets.Count
        ' The index is read before the loop because sheet.Activate changes the active sheet; L0
        ' uses it to switch back.
        activeIndex = TryCast(ExcelHost.ExcelApplication.ActiveSheet, Excel.Worksheet).Index
        root.SetAttribute("activeSh", activeIndex)
        Dim sheet As Excel.Worksheet

        Dim sheetName As String
        '保存所有表格样式
        Dim oldAttNode As XmlElement
        Dim newAttNode As XmlElement
        Dim sheetNode As XmlElement
        Dim backColor As String
        backColor = ""
        For i = 1 To sheetCount
            sheet = ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(i)
            sheetName = sheet.Name
            ' Sheets named _workflow in any letter case are skipped and keep their existing XML.
            If LCase(sheetName) = "_workflow" Then Continue For

            ' Sheets are matched on the n attribute; a worksheet with no sh node is ignored,
            ' because nodes are never created here.
            sheetNode = root.SelectSingleNode("sh[@n=" & ToXPathLiteral(sheetName) & "]")
            If Not sheetNode Is Nothing Then
                If sheet.Visible <> Excel.XlSheetVisibility.xlSheetVisible Then
                    sheetNode.SetAttribute("hide", 1)
                Else
                    ' Only visible sheets are activated, and only when they are not already the
                    ' active one; hidden sheets are just marked with hide=1, and a visible sheet
                    ' loses a mark left by an earlier save.
                    sheetNode.RemoveAttribute("hide")
                    If sheet.Index <> activeIndex Then sheet.Activate()
                End If
                ' Replacing an existing att child rather than appending keeps one att per sheet
                ' across repeated saves.
                newAttNode = BuildSheetAttributes(sheet, errorLog, True) '产生样式xml
                oldAttNode = sheetNode.SelectSingleNode("att")
                If oldAttNode Is Nothing Then
                    sheetNode.AppendChild(newAttNode)
                Else
                    sheetNode.ReplaceChild(newAttNode, oldAttNode)
                End If
                '保存背景
                backColor = ""
                ' Interior values come back as DBNull when the cells differ; only a uniform solid
                ' pattern with a defined colour index gives a colour, otherwise bg is written
                ' empty, overwriting an earlier value.
                If Not IsDBNull(sheet.Cells.Interior.Pattern) Then
                    If CInt(sheet.Cells.Interior.Pattern) = 1 Then
                        If Not IsDBNull(sheet.Cells.Interior.ColorIndex) Then
                            backColor = BgrToHexColor(CInt(sheet.Cells.Interior.Color))
                        End If
                    End If
                End If
                sheetNode.SetAttribute("bg", backColor)
            End If
        Next
L0:
        On Error Resume Next
        ' Resume Next ensures restoring the original sheet cannot raise again; Worksheet.Index is
        ' a position in the Sheets collection, so it is used with Sheets here.
        If TryCast(ExcelHost.ExcelApplication.ActiveSheet, Excel.Worksheet).Index <> activeIndex Then
            TryCast(ExcelHost.ExcelApplication.Sheets(activeIndex), Excel.Worksheet).Activate()
        End If
        Exit Sub
L1:
        On Error Resume Next
        ' Resume L0 clears the error and still restores the originally active sheet.
        errorLog = errorLog & "save " & sheet.Name & " error :" & Err.Description & vbCrLf
        Resume L0
    End Sub

    ''' <summary>
    ''' XPath 1.0 string literals have no escape, so a value with an apostrophe is split at each one
    ''' and rebuilt with concat, the apostrophe in double quotes: O'Brien becomes
    ''' concat('O',"'",'Brien').
    ''' </summary>
    Private Function ToXPathLiteral(ByVal value As String) As String
        If value.IndexOf("'"c) < 0 Then Return "'" & value & "'"
        Return "concat('" & value.Replace("'", "',""'"",'") & "')"
    End Function

    '*得到一个区域的样式描述，及将样式添加到xml
    Private Sub ExportCellStyle(ByRef cellRange As Excel.Range, ByRef styleId As String, ByRef root As XmlElement, ByRef errorLog As String, Optional ByVal fieldIndex As Integer = 0, Optional ByRef styleMode As Integer = 0, Optional ByRef condition As Excel.FormatCondition = Nothing)
        Dim backColor As String
        Dim bordersNode As XmlElement
        Dim fontsNode As XmlElement
        Dim borderId As String
        Dim vAlign As String
        Dim fontId As String
        Dim backColorRgb As Integer
        Dim indent As Integer
        backColor = ""
        borderId = ""
        fontId = ""
        vAlign = ""
        indent = 0
        backColorRgb = 0

        ' Errors reaching L1 leave styleId as the caller passed it.
        On Error GoTo L1


        ' fonts and borders are created under root on first use, so they count among root's
        ' children when xl ids are numbered.
        fontsNode = root.SelectSingleNode("fonts")
        If fontsNode Is Nothing Then
            fontsNode = _xmlDocument.CreateElement("fonts")
            root.AppendChild(fontsNode)
        End If
        bordersNode = root.SelectSingleNode("borders")
        If bordersNode Is Nothing Then
            bordersNode = _xmlDocument.CreateElement("borders")
            root.AppendChild(bordersNode)
        End If

        '---保存该区域的背景(缺省是白色)
        If Not cellRange.EntireRow.Hidden.Equals(True) AndAlso Not cellRange.EntireColumn.Hidden.Equals(True) Then
            ' A non-solid pattern appends its pattern colour and pattern number, giving the form
            ' color[patternColor:pattern].
            If CInt(cellRange.Interior.Pattern) <> Excel.XlPattern.xlPatternNone Then
                backColor = BgrToHexColor(CInt(cellRange.Interior.Color))
                backColorRgb = CInt(cellRange.Interior.Color)
                If CInt(cellRange.Interior.Pattern) <> 1 Then '处理有阴影的颜色
                    backColor = backColor & String.Format("[{0}:{1}]", BgrToHexColor(CInt(cellRange.Interior.PatternColor)), CInt(cellRange.Interior.Pattern))
                End If
            End If

            ' Resume Next stays in effect for the rest of the method, so later failing reads skip
            ' their statement instead of going to L1.
            On Error Resume Next
            '-----对渐变色处理 at 20171106
            If Not cellRange.Interior.Gradient Is Nothing Then
                ' A gradient replaces the plain fill value: stop colours 1 and 2, plus stop 3 only
                ' when exactly three exist, then the angle, as [c1,c2:angle].
                If TypeOf cellRange.Interior.Gradient Is Excel.LinearGradient Then
                    Dim linearGradient As Excel.LinearGradient
                    linearGradient = CType(cellRange.Interior.Gradient, Excel.LinearGradient)
                    Dim gradientColors As String
                    gradientColors = BgrToHexColor(CInt(linearGradient.ColorStops.Item(1).Color)) & "," & BgrToHexColor(CInt(linearGradient.ColorStops.Item(2).Color))
                    If linearGradient.ColorStops.Count = 3 Then
                        gradientColors = gradientColors & "," & BgrToHexColor(CInt(linearGradient.ColorStops.Item(3).Color))
                    End If
                    backColor = String.Format("[{0}:{1}]", gradientColors, linearGradient.Degree)
                End If

                ' Rectangular gradients keep two stop colours followed by the top, right, bottom
                ' and left values.
                If TypeOf cellRange.Interior.Gradient Is Excel.RectangularGradient Then
                    Dim rectGradient As Excel.RectangularGradient
                    rectGradient = CType(cellRange.Interior.Gradient, Excel.RectangularGradient)
                    backColor = String.Format("[{0},{1}:{2},{3},{4},{5}]", BgrToHexColor(CInt(rectGradient.ColorStops.Item(1).Color)), BgrToHexColor(CInt(rectGradient.ColorStops.Item(2).Color)), rectGradient.RectangleTop, rectGradient.RectangleRight, rectGradient.RectangleBottom, rectGradient.RectangleLeft)
                End If
            End If

            '---获取缺省颜色，此时，styleMode为1,表示是要读取缺省颜色，与取当前格格式不一样。-----
            If styleMode = 1 Then
                ' In mode 1 the fill comes from the supplied FormatCondition, so condition must
                ' not be Nothing; no pattern or an undefined colour index clears the fill.
                If Not IsDBNull(condition.Interior.Pattern) Then
                    If CInt(condition.Interior.Pattern) = Excel.XlPattern.xlPatternNone Then
                        backColor = ""
                    Else
                        backColor = BgrToHexColor(CInt(condition.Interior.Color))
                    End If
                Else
                    If IsDBNull(condition.Interior.ColorIndex) Then
                        backColor = ""
                    Else
                        backColor = BgrToHexColor(CInt(condition.Interior.Color))
                    End If
                End If
            End If
            '//获取缺省颜色
            '-----END---------------------------------------------------------------------
        End If


        ' Borders are read from MergeArea so a merged cell reports the borders of its whole block.
        If Not cellRange.EntireRow.Hidden.Equals(True) AndAlso Not cellRange.EntireColumn.Hidden.Equals(True) Then
            If styleMode = 0 Then
                borderId = BuildBorderSpec(cellRange.MergeArea.Borders, bordersNode, "", 0, Nothing)
            ElseIf styleMode = 1 Then
                borderId = BuildBorderSpec(cellRange.MergeArea.Borders, bordersNode, errorLog, styleMode, condition.Borders)
            End If
        End If
        Dim cellFont As Object
        If styleMode = 0 Then
            On Error Resume Next
            cellFont = Nothing
            ' Font.Size is DBNull when the text mixes sizes; the middle character is used, e.g. 7
            ' characters gives 7\2 = 3, and a single character gives 0, raised to 1.
            If IsDBNull(cellRange.Font.Size) Then '如果头有多种格式，就选择第一种，第一种的值可能为null时，就取后1个字符
                If cellRange.Characters().Count > 0 Then
                    Dim i As Integer
                    i = cellRange.Characters().Count \ 2
                    If i < 1 Then i = 1
                    cellFont = cellRange.Characters(i, 1).Font '取中间的比较准（第一个字，可能没有字号）
                End If
            End If
            If cellFont Is Nothing Then
                cellFont = cellRange.Font
            End If
            fontId = RegisterFont(CType(cellFont, Excel.Font), fontsNode, errorLog, 0, Nothing, cellRange) '保存字体样式
        ElseIf styleMode = 1 Then
            ' Mode 1 passes the condition's font so RegisterFont can take colour and style from
            ' it.
            fontId = RegisterFont(cellRange.Font, fontsNode, errorLog, styleMode, condition.Font, cellRange)
        End If


        Dim iAlign As String
        Dim isShrinkFit As Boolean

        '对齐顺序
        '1.xl.horizontalAlignment 水平对齐方式
        '2.xl.VerticalAlignment 垂直对齐方式
        '3.orientation 字体方向;1竖排;0正常横行
        iAlign = ""
        ' Horizontal alignments other than left, center and right map to an empty value.
        Select Case CType(cellRange.HorizontalAlignment, Excel.Constants)
            Case Excel.Constants.xlLeft
                iAlign = "left"
            Case Excel.Constants.xlCenter
                iAlign = "center"
            Case Excel.Constants.xlRight
                iAlign = "right"
            Case Else
                iAlign = ""
        End Select
        '设置列时记录缩进
        If iAlign = "" Then
            ' The sign records the indent side: IndentLevel 2 with an unmapped alignment gives -2,
            ' with right gives 2, and left keeps 0.
            indent = CInt(cellRange.IndentLevel) * -1
        ElseIf iAlign = "right" Then
            indent = CInt(cellRange.IndentLevel)
        End If

        ' Shrink-to-fit is recorded only when text wrapping is off.
        isShrinkFit = If(CBool(cellRange.ShrinkToFit) AndAlso Not CBool(cellRange.WrapText), 1, 0)

        Select Case CType(cellRange.VerticalAlignment, Excel.Constants)
            Case Excel.Constants.xlTop
                vAlign = "top"
            Case Excel.Constants.xlCenter
                vAlign = "center"
            Case Excel.Constants.xlBottom
                vAlign = "bottom"
            Case Else
                vAlign = "center"
        End Select
        ' Centre is the assumed vertical default, so it is stored empty; align has the shape
        ' horizontal,vertical,stacked,angle.
        If vAlign = "center" Then vAlign = ""
        iAlign = iAlign & "," & vAlign & ","
        ' -4166 is xlVertical, stacked text, marked by 1 in the third field.
        If CInt(cellRange.Orientation) = -4166 Then iAlign = iAlign & "1"
        iAlign = iAlign & ","
        If IsNumeric(cellRange.Orientation) Then
            ' Orientation values other than xlHorizontal (-4128) and xlVertical are angles in
            ' degrees, e.g. left, top and 45 give "left,top,,45".
            If CInt(cellRange.Orientation) <> -4128 AndAlso CInt(cellRange.Orientation) <> -4166 Then
                iAlign = iAlign & CInt(cellRange.Orientation).ToString
            End If
        End If
        ' All-default alignment collapses to empty so it does not change the style key.
        If iAlign = ",,," Then iAlign = ""

        Dim autoWrap As String = ""    'aw=autowrap
        If CBool(cellRange.WrapText) Then autoWrap = "1"
        ' Seven underscore-terminated fields form the key; equal keys share one xl element, and an
        ' all-empty key exits without assigning styleId.
        Dim styleKey As String
        styleKey = ""
        styleKey = styleKey & backColor & "_"
        styleKey = styleKey & borderId & "_"
        styleKey = styleKey & fontId & "_"
        styleKey = styleKey & autoWrap & "_"
        styleKey = styleKey & iAlign & "_"
        styleKey = styleKey & IIf(indent = 0, "", indent) & "_"
        styleKey = styleKey & IIf(isShrinkFit, "1", "") & "_"  '20210424 添加 shrinkToFit 项
        '如果样式全空，即是常规，那就不加入列表了
        If styleKey = New String("_"c, 7) Then Exit Sub
        '------------------------
        '----查看该样式是否已存在
        Dim styleNode As XmlElement
        styleNode = root.SelectSingleNode("xl[@att='" & styleKey & "']")

        If styleNode Is Nothing Then
            ' The id comes from root's child count before this append, so root with 5 children
            ' yields xl5.
            styleId = "xl" & root.ChildNodes.Count - 1 + 1
            styleNode = _xmlDocument.CreateElement("xl")
            root.AppendChild(styleNode)
            With styleNode
                .SetAttribute("id", styleId)
                .SetAttribute("att", styleKey)
                If backColor <> "" Then
                    .SetAttribute("color", backColor)
                    ' color_RGB stores the raw Interior.Color integer, which stays 0 when only the
                    ' condition supplied the colour.
                    .SetAttribute("color_RGB", backColorRgb)
                End If
                If borderId <> "" Then .SetAttribute("border", borderId)
                If fontId <> "" Then .SetAttribute("fontid", fontId)
                If autoWrap <> "" Then .SetAttribute("aw", autoWrap)
                If iAlign <> "" Then .SetAttribute("align", iAlign)
                If indent <> 0 Then .SetAttribute("indent", indent)
                If isShrinkFit Then .SetAttribute("shrinkToFit", "1")
            End With
        Else
            styleId = styleNode.GetAttribute("id")
        End If
        Dim fieldList As String
        '记录样式所在的字段(比如CXTX)
        fieldList = ""
        ' A non-zero fieldIndex is appended to the comma list in flds, e.g. "3" with field 5
        ' becomes "3,5"; repeats are not checked.
        If fieldIndex <> 0 Then
            If Not styleNode.Attributes.GetNamedItem("flds") Is Nothing Then
                fieldList = styleNode.GetAttribute("flds") & ","
            End If
            styleNode.SetAttribute("flds", fieldList & fieldIndex)
        End If
L0:
        Exit Sub
L1:
        ' The range address identifies the failing cell, and Resume L0 clears the error.
        errorLog = errorLog & "get cell style: " & cellRange.Address & " error :" & Err.Description & vbCrLf
        Resume L0
    End Sub



    '-----样式保存到config.xml中
    '获取字体样式
    Private Function RegisterFont(ByVal sourceFont As Excel.Font, ByRef fontsNode As XmlElement, Optional ByRef errorLog As String = "", Optional ByVal styleMode As Integer = 0, Optional ByVal defaultFont As Excel.Font = Nothing, Optional ByVal cellRange As Excel.Range = Nothing) As String
        Dim fontNode As XmlElement
        Dim fontName As String = ""
        Dim fontSize As String = ""
        Dim fontStyle As String
        Dim fontColor As String = ""
        Dim fontId As String
        Dim attKey As String
        Dim colorRgb As Integer
        attKey = ""
        '----根据字体来保存

        On Error GoTo L0
        ' An empty fontId is the result when the font key is all empty.
        fontId = ""
        fontStyle = ""
        '//产生样式XML

        ReadFontProperties(sourceFont, fontName, fontSize, fontColor, fontStyle, colorRgb)
        ' Ranges in a hidden row or column get size 0pt, which also gives them a separate font
        ' key.
        If Not cellRange Is Nothing Then
            '如果区域内第一个字为行列都隐藏，则将字体大小设置为0pt，从而可以被搜索到。
            If cellRange.EntireRow.Hidden.Equals(True) OrElse cellRange.EntireColumn.Hidden.Equals(True) Then
                fontSize = "0pt"
            End If
        End If

        ' In mode 1 colour and style come from the condition's default font; black counts as no
        ' colour, and styles join with spaces, so italic alone gives " italic".
        If styleMode = 1 Then
            '//如果是缺省值，则缺省值为0时，要xml中去掉
            If Not IsDBNull(defaultFont.Color) Then fontColor = BgrToHexColor(CInt(defaultFont.Color))
            If fontColor = "#000000" Then fontColor = ""
            fontStyle = ""
            If Not IsDBNull(defaultFont.Bold) Then If CBool(defaultFont.Bold) Then fontStyle = "bold"
            If Not IsDBNull(defaultFont.Italic) Then If CBool(defaultFont.Italic) Then fontStyle = fontStyle & " italic"
            If Not IsDBNull(defaultFont.Underline) Then If CInt(defaultFont.Underline) <> Excel.XlUnderlineStyle.xlUnderlineStyleNone Then fontStyle = fontStyle & " underline"
        End If
        ' Four underscore-terminated fields form the key; "____" means nothing to record and
        ' returns an empty id.
        attKey = attKey & fontName & "_"
        attKey = attKey & fontSize & "_"
        attKey = attKey & fontColor & "_"
        attKey = attKey & fontStyle & "_"

        If attKey <> New String("_"c, 4) Then '如果全为空或为0时，不加入
            fontNode = fontsNode.SelectSingleNode("font[@att='" & attKey & "']")
            If fontNode Is Nothing Then
                ' The numeric id is the child count of fonts plus one, so the first font gets 1.
                fontId = fontsNode.ChildNodes.Count + 1
                fontNode = _xmlDocument.CreateElement("font")
                fontsNode.AppendChild(fontNode)
                With fontNode
                    .SetAttribute("id", fontId)
                    If fontName <> "" Then .SetAttribute("name", fontName) '加入字体
                    If fontSize <> "" Then .SetAttribute("size", fontSize) '加入字体大小
                    If fontColor <> "" Then '加入字体颜色
                        .SetAttribute("color", fontColor)
                        .SetAttribute("color_RGB", colorRgb)
                    End If
                    If fontStyle <> "" Then .SetAttribute("style", fontStyle) '加入字体样式
                    .SetAttribute("att", attKey)
                End With
            Else
                fontId = fontNode.GetAttribute("id")
            End If
        End If
        RegisterFont = fontId
        fontNode = Nothing
        Exit Function
L0:
        ' The function exits without assigning a result, so no font id is returned.
        errorLog = errorLog & vbCrLf & "get font error at "
        Exit Function
    End Function
End Module
