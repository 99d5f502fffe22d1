' Turns worksheet formulas into XML under the module's shared _xmlDocument, keeps those records in
' step when rows or columns are inserted, and records a sheet's default size, frozen panes and row
' heights. Each exported formula becomes an fm element holding the R1C1 text (txt), an rc cell
' block in rcs numbered from the shared StyleCounter, a pas element passed to ParseFormulaSpec,
' and the trimmed spec text (txt1). ShiftFormulaReferences later reads those rc and pas nodes,
' asks CanShiftFormulaSpan whether the sheet cells allow growth, and writes the moved reference
' positions as _n attributes. BuildSheetAttributes briefly activates the sheet to read window
' settings, then hands its default height and width to WriteRowHeights and WriteColumnWidths.
Option Explicit On

Imports Microsoft.Office.Interop
Imports System.Xml

Partial Module ChartXmlExporter

#Region "公式处理"
    '添加行的公式处理
    Private Function WriteCellFormula(ByVal sheetIndex As Integer, ByVal cell As Excel.Range, ByRef parent As XmlElement, Optional ByRef errorLog As String = "") As Boolean
        ' Writes one fm element for a single cell, but only when the cell is unmerged, partly
        ' merged (MergeCells is DBNull for a mixed range), or is the top-left cell of its merge
        ' area; any other cell of a merged block adds nothing.
        Dim fm, txt, rcs, rc As XmlElement
        '处理一个公式
        If IsDBNull(cell.MergeCells) OrElse CBool(cell.MergeCells) = False OrElse (cell.Row <= cell.MergeArea.Row AndAlso cell.Column <= cell.MergeArea.Column) Then
            Dim formula As String
            ' The formula is read in R1C1 notation from the first cell of the range, and there is
            ' no HasFormula check here, unlike WriteRangeFormulas.
            formula = CType(cell.Cells(1, 1), Excel.Range).FormulaR1C1
            Dim row, col As Integer
            row = cell.Row
            col = cell.Column
            fm = _xmlDocument.CreateElement("fm")
            parent.AppendChild(fm)
            fm.SetAttribute("t", 0)
            fm.SetAttribute("sh", sheetIndex)

            txt = _xmlDocument.CreateElement("txt")
            fm.AppendChild(txt)
            txt.InnerText = formula

            rcs = _xmlDocument.CreateElement("rcs")
            fm.AppendChild(rcs)

            rc = _xmlDocument.CreateElement("rc")
            rcs.AppendChild(rc)
            With rc
                .SetAttribute("sh", sheetIndex)
                ' i takes the current StyleCounter value and the counter then advances, so rc
                ' elements written one after another get successive numbers.
                .SetAttribute("i", StyleCounter)
                StyleCounter = StyleCounter + 1
                ' A single cell gives r1=r2 and c1=c2; ShiftFormulaReferences can later grow r2 or
                ' c2 when rows or columns are inserted right after it.
                .SetAttribute("r1", row)
                .SetAttribute("c1", col)
                .SetAttribute("r2", row)
                .SetAttribute("c2", col)
            End With

            txt = _xmlDocument.CreateElement("pas")
            fm.AppendChild(txt)
            Dim spec As String
            ' Mid(formula, 2) drops the first character, the leading '=' of a formula, and the
            ' rest is wrapped in commas; for =SUM(R[-2]C:R[-1]C) spec becomes
            ' ',SUM(R[-2]C:R[-1]C),'.
            spec = "," & Mid(formula, 2) & ","
            ParseFormulaSpec(spec, txt, rc, sheetIndex, row, col, errorLog, 0, 0, False)
            ' The first and last characters of spec are removed after ParseFormulaSpec returns, so
            ' txt1 holds what lies between the outer commas; ',X,' gives 'X'.
            spec = Mid(spec, 2, Len(spec) - 2)

            txt = _xmlDocument.CreateElement("txt1")
            fm.AppendChild(txt)
            txt.InnerText = spec

        End If
        fm = Nothing
        txt = Nothing
        rcs = Nothing
        rc = Nothing
    End Function

    ''' <summary>
    ''' Scans the block given by rangeNode's r1, r2, c1 and c2 and writes an fm element, built the
    ''' same way as in WriteCellFormula, for each cell that holds a formula; cells without one are
    ''' skipped. The hm attribute only matters when formulaType is 4.
    ''' </summary>
    Private Function WriteRangeFormulas(ByVal sheet As Excel.Worksheet, ByVal rangeNode As XmlElement, ByVal formulaType As Integer, ByRef parent As XmlElement, Optional ByRef errorLog As String = "") As Boolean
        '0		原公式（初始化时）
        '1		公共公式（自动扩展）		fm	[@r1,@r2,@c1,@c2]
        '2		行公式（横向）			fm	[@r1,@r2]
        '3		列公式（竖向）			fm	[@c1,@c2]，[@r1,@c1]为左上角单元格
        '4		移动公式（以整个被移动的区域处理）	fm	原区域：[@or1,@or2,@oc1,@oc2] 目标区域：[@r1,@r2,@c1,@c2]，[@r1,@c1]为左上角单元格
        '5       行标记公式（元公式在标记行时）   fm  

        '处理一个群组内的公式
        Dim sheetIndex As Integer
        Dim area As Excel.Range
        Dim moveMode, bl, bm, col1, col2, row1, row2 As Integer
        Dim fm, node, rc As XmlElement
        Dim direction, formula As String
        sheetIndex = sheet.Index
        ' Any COM or conversion error ends the scan silently. fm elements already appended stay in
        ' parent.
        On Error GoTo err

        row1 = CInt(rangeNode.GetAttribute("r1"))
        row2 = CInt(rangeNode.GetAttribute("r2"))
        col1 = CInt(rangeNode.GetAttribute("c1"))
        col2 = CInt(rangeNode.GetAttribute("c2"))

        moveMode = CInt(rangeNode.GetAttribute("hm"))
        ' Row direction keeps only column c1 and column direction keeps only row r1; formulaType 2
        ' with c1=2 and c2=5 scans column 2 alone. Types 0, 1 and 5, and type 4 with hm other than
        ' 1 or 2, scan the whole rectangle.
        If formulaType = 2 OrElse (formulaType = 4 AndAlso moveMode = 1) Then
            ' "行公式"或"行移动公式且横向偏移"
            direction = "r"
            col2 = col1
        ElseIf formulaType = 3 OrElse (formulaType = 4 AndAlso moveMode = 2) Then
            '列公式或列移动公式
            direction = "c"
            row2 = row1
        Else
            direction = "x"
        End If
        ' Columns form the outer loop, so fm elements are appended column by column, top to bottom
        ' within each column.
        For col As Integer = col1 To col2
            For row As Integer = row1 To row2
                area = CType(sheet.Cells(row, col), Excel.Range).MergeArea
                ' Only the top-left cell of a merge area is taken, so a merged block is not
                ' written once per row or column.
                If IsDBNull(area.MergeCells) OrElse CBool(area.MergeCells) = False OrElse (row <= area.Row AndAlso col <= area.Column) Then
                    ' HasFormula is read on the first cell of the merge area, so a merged block
                    ' counts as a formula cell when its top-left cell holds one.
                    If CBool(CType(area.Cells(1, 1), Excel.Range).HasFormula) Then
                        '如果存在公式则需要处理
                        formula = CType(area.Cells(1, 1), Excel.Range).FormulaR1C1
                        fm = _xmlDocument.CreateElement("fm")
                        parent.AppendChild(fm)
                        fm.SetAttribute("t", 0)
                        fm.SetAttribute("sh", sheetIndex)

                        node = _xmlDocument.CreateElement("txt")
                        fm.AppendChild(node)
                        node.InnerText = formula

                        node = _xmlDocument.CreateElement("rcs")
                        fm.AppendChild(node)

                        rc = _xmlDocument.CreateElement("rc")
                        node.AppendChild(rc)
                        With rc
                            .SetAttribute("sh", sheetIndex)
                            .SetAttribute("i", StyleCounter)
                            StyleCounter = StyleCounter + 1
                            .SetAttribute("r1", row)
                            .SetAttribute("c1", col)
                            ' In row direction r2 becomes the last row of the merge area, and in
                            ' column direction c2 its last column; a block merged over rows 5 to 7
                            ' gives r2=7. IIf evaluates both branches, so the merge-area size is
                            ' read in every case.
                            .SetAttribute("r2", IIf(direction = "r", area.Row + area.Rows.Count - 1, row))
                            .SetAttribute("c2", IIf(direction = "c", area.Column + area.Columns.Count - 1, col))
                        End With

                        node = _xmlDocument.CreateElement("pas")
                        fm.AppendChild(node)
                        ' The same comma wrapping and trimming as in WriteCellFormula, with
                        ' formula reused to hold the spec.
                        formula = "," & Mid(formula, 2) & ","
                        ParseFormulaSpec(formula, node, rc, sheetIndex, row, col, errorLog, 0, 0, False)
                        formula = Mid(formula, 2, Len(formula) - 2)

                        node = _xmlDocument.CreateElement("txt1")
                        fm.AppendChild(node)
                        node.InnerText = formula
                    End If
                End If
            Next
        Next
        fm = Nothing
        node = Nothing
        rc = Nothing
        Exit Function
err:
    End Function

    ''' <summary>
    ''' Tries to grow one rc block by a range inserted directly after it and, on success, writes
    ''' moved positions for each pc child into r1_n/r2_n or c1_n/c2_n, leaving the original pc
    ''' attributes as they were. Returns False when rc is Nothing, when the range is not adjacent,
    ''' or when CanShiftFormulaSpan refuses; direction 'x' is handled as rows.
    ''' </summary>
    Private Function ShiftFormulaReferences(ByVal rc As XmlElement, ByVal inserted As Excel.Range, ByVal direction As String) As Boolean
        '返回是否扩展成功
        Dim extended As Boolean = False
        Dim added As Integer
        '添加行列存在的公式及该经过该行列后的公式
        If rc Is Nothing Then
            Exit Function
        End If
        If direction = "x" Then direction = "r"
        '数据结束位置
        Dim pos As Integer
        '判断是否扩展公式
        If rc.Attributes.GetNamedItem(direction & "2") Is Nothing Then
            pos = CInt(rc.GetAttribute(direction & "1"))
        Else
            pos = CInt(rc.GetAttribute(direction & "2"))
        End If
        If direction = "r" Then
            If inserted.Row = pos + 1 Then
                extended = True
                added = inserted.Rows.Count
            End If
        Else
            If inserted.Column = pos + 1 Then
                extended = True
                added = inserted.Columns.Count
            End If
        End If
        ' Only a range that starts right after the current end extends the formula. For example,
        ' r2=10 with three rows inserted at row 11 gives added=3 and a new r2 of 13.
        If Not extended Then Exit Function

        '批量扩展公式
        extended = CanShiftFormulaSpan(rc, inserted, direction)
        If Not extended Then Exit Function

        pos = pos + added
        ' rc's end is updated only after CanShiftFormulaSpan agreed, so a refused extension leaves
        ' rc unchanged.
        rc.SetAttribute(direction & "2", pos)
        For Each pc As XmlElement In rc.ChildNodes
            Dim pa As XmlElement
            ' rc.ParentNode.ParentNode is the fm element, since rc sits inside rcs; the pa with
            ' the same i attribute as pc supplies the text that marks each endpoint as relative or
            ' absolute.
            pa = rc.ParentNode.ParentNode.SelectSingleNode("pas/pa[@i='" & pc.GetAttribute("i") & "']")
            Dim paStart, paEnd As String
            paStart = pa.GetAttribute(direction & "1")
            paEnd = pa.GetAttribute(direction & "2")
            ' A pa endpoint starting with "+" or "-", or equal to "0", is relative and moves by added.
            ' The move starts from the _n value when one exists, so repeated extensions add up.
            ' Any other endpoint is absolute and keeps its original value.
            If Left(paStart, 1) = "+" Or Left(paStart, 1) = "-" Or paStart = "0" Then
                '相对偏移正常处理
                If pc.Attributes.GetNamedItem(direction & "1_n") IsNot Nothing Then
                    pos = CInt(pc.GetAttribute(direction & "1_n"))
                Else
                    pos = CInt(pc.GetAttribute(direction & "1"))
                End If
                pos = pos + added
            Else
                ' 绝对公式不处理
                pos = CInt(pc.GetAttribute(direction & "1"))
            End If
            pc.SetAttribute(direction & "1_n", pos)
            If Left(paEnd, 1) = "+" Or Left(paEnd, 1) = "-" Or paEnd = "0" Then
                '相对偏移正常处理
                If pc.Attributes.GetNamedItem(direction & "2_n") IsNot Nothing Then
                    pos = CInt(pc.GetAttribute(direction & "2_n"))
                Else
                    pos = CInt(pc.GetAttribute(direction & "2"))
                End If
                pos = pos + added
            Else
                ' An empty pa end means the reference has no second part, so the end follows the
                ' new start.
                If paEnd = "" Then
                    '如果没有第二个公式 则排除此情况
                    pos = CInt(pc.GetAttribute(direction & "1_n"))
                Else
                    '绝对公式不处理
                    pos = CInt(pc.GetAttribute(direction & "2"))
                End If
            End If
            ' The end is never written below the new start. For example, pc r1=3, r2=8 with pa
            ' '-2' and '+3' and added=3 gives r1_n=6, r2_n=11; pc r1=7, r2=8 with pa '-2' and '8'
            ' gives r1_n=10, and the absolute end 8 is raised to 10.
            If pos < CDbl(pc.GetAttribute(direction & "1_n")) Then
                pos = CInt(pc.GetAttribute(direction & "1_n"))
            End If
            pc.SetAttribute(direction & "2_n", pos)
        Next

        Return extended
    End Function
    ''' <summary>
    ''' Checks, for each pc reference under rc, whether the sheet cells allow that reference to
    ''' follow the insertion, returning False at the first failing cell and True when every pc
    ''' passes. Each pc's sheet is looked up by its sh index in the active workbook, so references
    ''' to other sheets are checked on those sheets.
    ''' </summary>
    Private Function CanShiftFormulaSpan(ByVal rc As XmlElement, ByVal inserted As Excel.Range, ByVal direction As String) As Boolean
        '需要检验有没有遇到合并单元格
        Dim firstAbsolute, secondAbsolute As Boolean
        Dim offset As Integer
        Dim result As Boolean = False
        Dim bk, col, sheetNo, row, col1, col2 As Integer
        Dim rcRow1 As Integer = CInt(rc.GetAttribute("r1"))
        Dim rcCol1 As Integer = CInt(rc.GetAttribute("c1"))

        If direction = "r" Then
            ' offset is the distance from the block start to the new rows or columns. For example,
            ' r1=5 and inserted.Row=11 give offset=6.
            offset = inserted.Row - rcRow1
        Else
            offset = inserted.Column - rcCol1
        End If

        For Each pc As XmlElement In rc.ChildNodes
            Dim row1, row2 As Integer
            row1 = CInt(pc.GetAttribute("r1"))
            row2 = CInt(pc.GetAttribute("r2"))
            col1 = CInt(pc.GetAttribute("c1"))
            col2 = CInt(pc.GetAttribute("c2"))
            sheetNo = CInt(pc.GetAttribute("sh"))

            Dim sheet As Excel.Worksheet
            sheet = CType(inserted.Application.ActiveWorkbook.Sheets(sheetNo), Excel.Worksheet)

            Dim pa As XmlElement
            pa = rc.ParentNode.ParentNode.SelectSingleNode("pas/pa[@i='" & pc.GetAttribute("i") & "']")

            Dim paStart, paEnd, formula, shiftedFormula As String
            paStart = pa.GetAttribute(direction & "1")
            paEnd = pa.GetAttribute(direction & "2")
            firstAbsolute = True
            secondAbsolute = True
            If Left(paStart, 1) = "+" Or Left(paStart, 1) = "-" Or paStart = "0" Then
                firstAbsolute = False
            End If
            If Left(paEnd, 1) = "+" Or Left(paEnd, 1) = "-" Or paEnd = "0" Then
                secondAbsolute = False
            End If

            ' firstAbsolute and secondAbsolute mean the first or second endpoint is absolute. When
            ' both are absolute, the new part is not checked.
            If firstAbsolute And secondAbsolute Then
                ' 代表两个偏移都无效，则不判断新增部分
            ElseIf (direction = "r" And row1 = row2) Or (direction = "c" And col1 = col2) Then
                '只需要判断单行或单列 检查行或列不存在合并单元格即可
                For row = row1 To row2
                    ' For a single-row reference in row direction, or a single-column one in
                    ' column direction, each cell's formula is compared with the cell offset rows
                    ' or columns away; pc r1=r2=5 with offset 6 compares row 5 with row 11. Any
                    ' difference, including a formula on one side only, refuses the extension.
                    For col = col1 To col2
                        formula = ""
                        shiftedFormula = ""
                        Dim area As Excel.Range
                        area = CType(sheet.Cells(row, col), Excel.Range).MergeArea
                        ' HasFormula is DBNull when only some cells of the merge area hold
                        ' formulas, and that case is read like True. For a multi-cell area
                        ' FormulaR1C1 returns an array, which cannot be assigned to a String, so
                        ' the Catch takes its (1,1) element.
                        If IsDBNull(area.HasFormula) OrElse CBool(area.HasFormula) Then
                            If IsDBNull(area.MergeCells) OrElse CBool(area.MergeCells) = False OrElse (row <= area.Row AndAlso col <= area.Column) Then
                                Try
                                    formula = area.FormulaR1C1
                                Catch ex As Exception
                                    formula = area.FormulaR1C1(1, 1)
                                End Try
                            End If
                        End If

                        If direction = "r" Then
                            area = CType(sheet.Cells(row + offset, col), Excel.Range).MergeArea
                            '备注：如果开启了公式 只要有一个单元格是公式则检查合并单元格即可
                            If (IsDBNull(area.HasFormula) OrElse CBool(area.HasFormula)) AndAlso (Not area.MergeCells.Equals(True) OrElse ((row + offset) <= area.Row AndAlso col <= area.Column)) Then
                                Try
                                    shiftedFormula = area.FormulaR1C1
                                Catch ex As Exception
                                    shiftedFormula = area.FormulaR1C1(1, 1)
                                End Try
                            End If
                        Else
                            area = CType(sheet.Cells(row, col + offset), Excel.Range).MergeArea
                            '备注：如果开启了公式 只要有一个单元格是公式则检查合并单元格即可
                            If IsDBNull(area.HasFormula) OrElse CBool(area.HasFormula) Then
                                If Not area.MergeCells.Equals(True) OrElse (row <= area.Row AndAlso (col + offset) <= area.Column) Then
                                    Try
                                        shiftedFormula = area.FormulaR1C1
                                    Catch ex As Exception
                                        shiftedFormula = area.FormulaR1C1(1, 1)
                                    End Try
                                End If
                            End If
                        End If

                        If formula <> shiftedFormula Then
                            Exit Function '也就代表不允许扩展公式
                        End If
                    Next
                Next
            ElseIf firstAbsolute = False Then
                '代表第一个要变化 第二个不变动
                If direction = "r" Then
                    ' Only the first endpoint moves here, so only the offset rows or columns from the
                    ' start of the reference are checked.
                    row2 = row1 + offset - 1
                Else
                    col2 = col1 + offset - 1
                End If
                ' For example r1=5 with offset 6 checks rows 5 to 10; a merge area whose
                ' HasFormula is DBNull, meaning formula and non-formula cells mixed, refuses the
                ' extension.
                For row = row1 To row2
                    For col = col1 To col2
                        Dim area As Excel.Range
                        area = CType(sheet.Cells(row, col), Excel.Range).MergeArea
                        If IsDBNull(area.HasFormula) Then
                            Exit Function '也就代表不允许扩展公式
                        End If
                    Next
                Next
            ElseIf secondAbsolute = False Then
                '代表第二个变化第一个不动
                If direction = "r" Then
                    ' Only the second endpoint moves here, so the span from the old end to offset
                    ' beyond it is checked.
                    row1 = row2
                    row2 = row2 + offset
                Else
                    col1 = col2
                    col2 = col2 + offset
                End If
                ' For example r2=8 with offset 6 checks rows 8 to 14, again refusing at any merge
                ' area with mixed formula and non-formula cells.
                For row = row1 To row2
                    For col = col1 To col2
                        Dim area As Excel.Range
                        area = CType(sheet.Cells(row, col), Excel.Range).MergeArea
                        If IsDBNull(area.HasFormula) Then
                            Exit Function '也就代表不允许扩展公式
                        End If
                    Next
                Next
            End If
        Next
        ' Reached only when no pc caused an early exit, which includes an rc with no children.
        result = True
        Return result
    End Function
#End Region

    ''' <summary>
    ''' Builds an att element whose standard child holds the default row height, default width,
    ''' frozen split position, font name and size and, when withDisplayOptions is set, the zero,
    ''' gridline and heading display flags; row and column data from the two helpers follow it.
    ''' </summary>
    Private Function BuildSheetAttributes(ByVal sheet As Excel.Worksheet, ByRef errorLog As String, Optional ByRef withDisplayOptions As Boolean = False) As XmlElement
        Dim att As XmlElement = _xmlDocument.CreateElement("att")
        On Error GoTo err
        Dim f, previousSheet, h
        Dim height, width As Double
        Dim standard As XmlElement
        standard = _xmlDocument.CreateElement("standard")
        att.AppendChild(standard)
        height = sheet.StandardHeight
        ' The default width is the width of cell IV1, raised to at least StandardWidth times
        ' 5.625.
        width = sheet.Range("IV1").Width
        If width < sheet.StandardWidth * 5.625 Then
            '经测试pdf.js中需要比实际多一个列标的宽度不确定还能不能大一点
            width = sheet.StandardWidth * 5.625
        End If

        ' A zero height or width is replaced by 1 before it is written and passed on as a default.
        If height = 0.0 Then height = 1
        If width = 0.0 Then width = 1

        '防止出现错误（暂时主要发现导航的文本框采用这个来处理会出现这个错误）
        '取冻结行列
        previousSheet = sheet.Application.ActiveSheet
        ' FreezePanes, SplitRow, SplitColumn and the Display settings belong to the active window,
        ' so the sheet is activated first and the previously active sheet is activated again after
        ' the reads. An error in between jumps to err and skips that second Activate.
        sheet.Activate()
        If sheet.Application.ActiveWindow.FreezePanes Then
            standard.SetAttribute("splitrow", sheet.Application.ActiveWindow.SplitRow)
            standard.SetAttribute("splitcolumn", sheet.Application.ActiveWindow.SplitColumn)
        End If

        standard.SetAttribute("height", height)
        standard.SetAttribute("width", width)
        standard.SetAttribute("fontname", StandardFontName)
        standard.SetAttribute("fontsize", 10)

        If withDisplayOptions Then
            ' Each display flag is written as 1 or 0.
            standard.SetAttribute("zero", IIf(sheet.Application.ActiveWindow.DisplayZeros, 1, 0))
            standard.SetAttribute("gridline", IIf(sheet.Application.ActiveWindow.DisplayGridlines, 1, 0))
            standard.SetAttribute("header", IIf(sheet.Application.ActiveWindow.DisplayHeadings, 1, 0))
        End If

        previousSheet.Activate()

        ' Row and column data are compared against the adjusted default height and width.
        WriteRowHeights(att, sheet, height, _xmlDocument)
        WriteColumnWidths(att, sheet, width, _xmlDocument)
finish:
        BuildSheetAttributes = att
        Exit Function
' Errors are appended to errorLog and never raised. The caller gets the att element with whatever was
' built before the error.
err:
        errorLog = errorLog & "getSheetAtt error :" & Err.Description & vbCrLf
        Resume finish
    End Function

    '获取行高的地方就要获取一下单元格内容情况首先获取行列范围
    Sub WriteRowHeights(ByVal parent As XmlElement, ByVal sheet As Excel.Worksheet, ByVal defaultHeight As Double, ByVal xmlDoc As XmlDocument)

        ' Records, under a fresh rows element, runs of rows grouped by height plus the list of
        ' rows that use the standard height; an earlier rows child is removed first, so repeated
        ' calls leave only one.
        If Not parent.SelectSingleNode("rows") Is Nothing Then
            parent.RemoveChild(parent.SelectSingleNode("rows"))
        End If
        '单元格的范围
        Dim rowRange As Excel.Range
        rowRange = sheet.UsedRange
        Dim usedCount As Integer
        usedCount = rowRange.Rows.Count
        ' With no used rows the sub ends before a new rows element is added, and the old one is
        ' already gone.
        If usedCount = 0 Then Exit Sub
        ' The scan starts at row 1 even when the used range starts lower; for a used range B3:D10
        ' rows 1 to 10 are visited, so i equals the sheet row number.
        rowRange = sheet.Range(sheet.Rows(1), sheet.Rows(CType(rowRange.Rows(usedCount), Excel.Range).EntireRow.Row))
        Dim blAttr As Boolean
        Dim i As Integer
        Dim height As Double
        Dim rowCount, rowNo As Integer
        rowCount = rowRange.Rows.Count
        '行的信息
        Dim rowsNode, rowNode, heightNode As XmlElement
        rowsNode = xmlDoc.CreateElement("rows")
        parent.AppendChild(rowsNode)
        Dim lstAttr As New List(Of String)
        For i = 1 To rowCount
            blAttr = False
            rowNo = CType(rowRange.Rows(i), Excel.Range).EntireRow.Row
            ' Hidden rows are recorded as height 0, and a height of 0 is always written, even when
            ' it matches defaultHeight.
            If CBool(CType(rowRange.Rows(i), Excel.Range).EntireRow.Hidden) Then
                height = 0.0
            Else
                height = CType(rowRange.Rows(i), Excel.Range).Height
            End If
            '获得行高
            If height > 0.0 AndAlso CBool(CType(rowRange.Rows(i), Excel.Range).EntireRow.UseStandardHeight) Then
                lstAttr.Add(CStr(i))
            End If

            If (height <> defaultHeight) Or height = 0.0 Then
                '如果不是标准行高
                heightNode = rowsNode.SelectSingleNode("rowheight[@height=" & Format(height, "#####0.####") & "]")
                If heightNode Is Nothing Then
                    '代表没有此高度的对象
                    heightNode = xmlDoc.CreateElement("rowheight")
                    rowsNode.AppendChild(heightNode)
                    heightNode.SetAttribute("height", height)
                    rowNode = xmlDoc.CreateElement("row")
                    heightNode.AppendChild(rowNode)
                    rowNode.SetAttribute("r1", rowNo)
                    rowNode.SetAttribute("r2", rowNo)
                    blAttr = True
                End If
                If Not blAttr Then
                    ' A run is extended only when its r2 is the row just before, so consecutive
                    ' rows of equal height join into one r1..r2 run, and a gap starts a new run.
                    rowNode = heightNode.SelectSingleNode("row[@r2=" & rowNo - 1 & "]")
                    If Not rowNode Is Nothing Then
                        '和上一行的行高是一样并且两行相同等于标准行高则不再记录将行高的结束行置为当前行
                        rowNode.SetAttribute("r2", rowNo)
                    Else
                        '和上一行的行高不一样或两行相同不等于标准行高则记录一行新的行高
                        '同时添加行
                        rowNode = xmlDoc.CreateElement("row")
                        heightNode.AppendChild(rowNode)
                        rowNode.SetAttribute("r1", rowNo)
                        rowNode.SetAttribute("r2", rowNo)
                    End If
                End If

            End If

        Next

        '使用标准高度的行信息只在页内的自定义框和打印预览中
        '需要使用全部的行高信息的情况只有在转成excel时，可能会用在其他地方，但是至少在浏览和编录时用不上
        rowsNode.SetAttribute("useStandardHeight", String.Join(",", lstAttr))
    End Sub

End Module
