' Writes a cell's conditional-format rules into the export XML as an "fcs" element: a "rng" child
' locating the merge area's top-left cell and one "fc" child per rule, holding type, operator, a
' style reference and "fm" formula children. Both exporters skip merged cells other than the merge
' area's top-left one, so a merged block is written once. Rule styles go through ExportCellStyle
' on the merge area's first cell. Formulas go through WriteFormulaText2, which hands them to
' ParseFormulaSpec with an anchor row and column plus offsets. Each Boolean result is False on
' every path, and problems are reported only through errorLog.
Imports System.Xml
Imports Microsoft.Office.Interop

Partial Module ChartXmlExporter

    ''' <summary>
    ''' Typed variant: reads every rule as Excel.FormatCondition and anchors formulas at the merge
    ''' area's first cell using the caller's rowOffset and colOffset unchanged.
    ''' </summary>
    Private Function WriteMergedCellFormats(ByVal sheetIndex As Integer, ByVal cell As Excel.Range, ByVal address As String, _
                         ByRef parentNode As XmlElement, ByRef styleNode As XmlElement, _
                         ByVal rowOffset As Integer, ByVal colOffset As Integer, _
                         Optional ByRef errorLog As String = "" _
                         ) As Boolean


        ' Only the merge area's top-left cell goes on. For merge area B2:D3, a call for C2 has
        ' Column 3 > 2, so it returns False before any XML is created.
        If cell.MergeCells.Equals(True) Then
            If (cell.Row > cell.MergeArea.Row) Or (cell.Column > cell.MergeArea.Column) Then
                Return False
            End If
        End If

        ' The handler is installed after the merge check, so an error in that check is not caught
        ' by HErr.
        On Error GoTo HErr

        Dim index As Integer
        Dim mergeColumn As Integer
        Dim mergeRow As Integer
        Dim mergeCell As Excel.Range

        'fcs 选择区域条件格式数。只有一个格式，不重复。


        Dim fcs As XmlElement = _xmlDocument.CreateElement("fcs")
        ' fcs is attached at once, so the output still gets an fcs holding only rng when the cell
        ' has no conditions.
        parentNode.AppendChild(fcs)
        mergeRow = cell.MergeArea.Row
        mergeColumn = cell.MergeArea.Column
        Dim rng As XmlElement = _xmlDocument.CreateElement("rng")
        fcs.AppendChild(rng)
        ' The range is a single cell, with r1 = r2 and c1 = c2 at the merge area's top-left
        ' corner; the caller's address string is stored unchanged as xl.
        rng.SetAttribute("sh", CStr(sheetIndex))
        rng.SetAttribute("r1", CStr(mergeRow))
        rng.SetAttribute("c1", CStr(mergeColumn))
        rng.SetAttribute("r2", CStr(mergeRow))
        rng.SetAttribute("c2", CStr(mergeColumn))
        rng.SetAttribute("xl", address)

        Dim Sub1 As String

        Dim lp As Excel.FormatCondition

        Dim fc As XmlElement
        For index = 1 To cell.FormatConditions.Count
            ' Cleared on each pass so that a style reference from the previous rule is not written
            ' onto this one.
            Sub1 = ""
            ' If this cast fails for a rule, control jumps to HErr and the remaining rules are
            ' skipped, while the fc elements already appended stay in the document.
            lp = CType(cell.FormatConditions.Item(index), Excel.FormatCondition)
            fc = _xmlDocument.CreateElement("fc")
            fcs.AppendChild(fc)
            fc.SetAttribute("i", CStr(index))
            fc.SetAttribute("type", CStr(lp.Type))
            If lp.Type = Excel.XlFormatConditionType.xlCellValue Then
                fc.SetAttribute("op", CStr(lp.Operator))
            End If
            mergeCell = TryCast(cell.MergeArea.Cells(1, 1), Excel.Range)
            ' ExportCellStyle receives the condition lp and fills Sub1 with a reference, which
            ' becomes fc@xl when it is not empty.
            ExportCellStyle(mergeCell, Sub1, styleNode, errorLog, 0, 1, lp)
            If Sub1 <> "" Then
                fc.SetAttribute("xl", Sub1)
            End If

            If lp.Formula1 <> "" Then
                Dim fm As XmlElement = _xmlDocument.CreateElement("fm")
                fc.AppendChild(fm)
                fm.SetAttribute("i", CStr(1))
                WriteFormulaText2(cell, fm, lp.Formula1, sheetIndex, mergeRow, mergeColumn, rowOffset, colOffset, errorLog)
            End If

            If lp.Type = Excel.XlFormatConditionType.xlCellValue Then
                ' The second formula is exported only for the two range operators, where it holds
                ' the second bound.
                If lp.Operator = Excel.XlFormatConditionOperator.xlBetween Or _
                    lp.Operator = Excel.XlFormatConditionOperator.xlNotBetween Then
                    If lp.Formula2 <> "" Then
                        Dim fm As XmlElement = _xmlDocument.CreateElement("fm")
                        fc.AppendChild(fm)
                        fm.SetAttribute("i", CStr(2))
                        WriteFormulaText2(cell, fm, lp.Formula2, sheetIndex, mergeRow, mergeColumn, rowOffset, colOffset, errorLog)
                    End If
                End If
            End If
        Next
HExitHere:
        ' Reached both after the loop and after an error, so the result is always False.
        Return False
HErr:
        errorLog = errorLog & "get cell style: " & cell.Address() & " error :" & Err.Description & vbNewLine
        Resume HExitHere
    End Function

    ''' <summary>
    ''' Late-bound variant: reads any rule kind through Object, derives offsets from each rule's
    ''' AppliesTo areas, records number-format styles, and attaches fcs only when at least one fc
    ''' was built.
    ''' </summary>
    Private Function WriteFormatConditions(ByVal sheetIndex As Integer, ByVal cell As Excel.Range, ByVal address As String, _
                         ByRef parentNode As XmlElement, ByRef styleNode As XmlElement, _
                         ByRef numberFormatNode As XmlElement, ByRef rangeNode As XmlElement, _
                         ByVal rowOffset As Integer, ByVal colOffset As Integer, _
                         Optional ByRef errorLog As String = "" _
                         ) As Boolean

        Dim fieldId As Integer
        Dim rangeId As Integer

        If cell.MergeCells.Equals(True) Then
            If (cell.Row > cell.MergeArea.Row) Or (cell.Column > cell.MergeArea.Column) Then
                Return False
            End If
        End If

        On Error GoTo HErr
        Dim mergeCell As Excel.Range

        ' Built detached; it is added to parentNode after the loop, and only if it received
        ' children.
        Dim fcs As XmlElement = _xmlDocument.CreateElement("fcs")

        Dim idy As Integer
        Dim rb As Object
        Dim areaAddress As String

        Dim r1 As Integer
        Dim c1 As Integer
        Dim rng As XmlElement

        Dim was As Excel.Range
        Dim existing As Object
        Dim lp As Object
        Dim ids As Integer
        Dim Sub1 As String

        Dim f As XmlElement
        Dim r3 As Integer
        Dim c3 As Integer

        Dim s As XmlElement
        r1 = cell.MergeArea.Row
        c1 = cell.MergeArea.Column

        rng = _xmlDocument.CreateElement("rng")

        'fcs\fc 不要先加入,万一一个格式都解析不上怎么办


        On Error Resume Next
        ' On Error Resume Next replaces the HErr handler here, so errors inside the loop do not
        ' reach HErr; an item that cannot be fetched is skipped with Continue For.
        For ids = 1 To cell.FormatConditions.Count
            Sub1 = ""
            ' lp is Object so that data bars, colour scales and other rule kinds can all be read
            ' through late binding.
            lp = cell.FormatConditions.Item(ids)
            If Err.Number <> 0 Then
                Err.Clear()
                Continue For
            End If

            'rowOffset, colOffset: 相对的位置，在其它区域的格式的区域的格式解析时用，在其它地方搞动态格式可能有问题。
            rowOffset = 0
            colOffset = 0
            ' r3 and c3 hold the smallest row and column across the rule's areas, where 0 means
            ' not yet set.
            r3 = 0
            c3 = 0
            If lp.AppliesTo.Areas.Count > 0 Then
                'examples 3_Y 第一个仅高亮一个表头单元格
                For idy = 1 To lp.AppliesTo.Areas.Count

                    rb = lp.AppliesTo.Areas.item(idy)
                    areaAddress = rb.address()
                    ' Each area is re-resolved on the cell's own worksheet from its address to
                    ' read its Row and Column.
                    was = cell.Worksheet.Range(areaAddress)

                    If r3 = 0 Or r3 > was.Row Then
                        r3 = was.Row
                    End If
                    If c3 = 0 Or c3 > was.Column Then
                        c3 = was.Column
                    End If
                Next
                ' Example: a rule applying to A1:A5 and C2:C4, with the cell at C3, gives r3 = 1
                ' and c3 = 1, so rowOffset = 3 - 1 = 2 and colOffset = 3 - 1 = 2.
                rowOffset = r1 - r3
                colOffset = c1 - c3
            End If

            Dim fc As XmlElement = _xmlDocument.CreateElement("fc")
            fcs.AppendChild(fc)
            fc.SetAttribute("i", CStr(ids))
            ' The type is written as its integer value.
            fc.SetAttribute("type", CInt(lp.Type).ToString())
            If lp.Type = CESFormatConditionType.CESCellValue Then
                fc.SetAttribute("op", CInt(lp.Operator).ToString())
            End If

            mergeCell = TryCast(cell.MergeArea.Cells(1, 1), Excel.Range)
            ExportCellStyle(mergeCell, Sub1, styleNode, errorLog, 0, 1, lp)
            If Sub1 <> "" Then
                fc.SetAttribute("xl", Sub1)
            End If


            ' A property the rule lacks is read into a local first, so its error under Resume Next
            ' does not run the If body.
            Dim numberFormat As Object = Nothing
            numberFormat = lp.NumberFormat
            If Not IsNothing(numberFormat) Then
                ' TryFindFormatRange looks up field and range ids for the cell position in
                ' rangeNode; a number-format style is considered only for a positive fieldId.
                If TryFindFormatRange(sheetIndex, cell.Row, cell.Column, fieldId, rangeId, rangeNode, 0, errorLog) Then
                    If fieldId > 0 Then
                        ' s is any st whose nf equals the rule's number format, quoted for XPath
                        ' by ToXPathLiteral.
                        s = CType(numberFormatNode.SelectSingleNode("st[@nf=" & ToXPathLiteral(lp.NumberFormat) & "]"), XmlElement)
                        With numberFormatNode.OwnerDocument
                            ' Wrapping both flds and the id in commas makes the match exact: flds
                            ' "3,12" becomes ",3,12,", which contains ",12," but not ",1,".
                            existing = numberFormatNode.SelectSingleNode("st[contains(concat(',',@flds,','),'," & fieldId & ",')]")
                            ' A style is added when no st covers this field, or when one does but
                            ' no st has this format; when both already exist, nothing is added.
                            If existing Is Nothing Then
                                AddNumberFormatStyle(cell, numberFormatNode, fieldId, lp)
                            ElseIf s Is Nothing Then
                                AddNumberFormatStyle(cell, numberFormatNode, fieldId, lp)
                            End If
                        End With
                    End If
                End If
            End If

            'xlFormatConditionOperator 指示格式条件过滤器的类型
            '常量 值 说明 
            'xlBetween 1（默认）介于格式条件中指定的两个数字之间。 
            'xlNotBetween 2 不在格式条件中指定的两个数字之间。 
            'xlEqual 3 等于格式条件中指定的数字。 
            'xlNotEqual 4 不等于格式条件中指定的数字。 
            'xlGreater 5 大于格式条件中指定的数字。 
            'xlLess 6 小于格式条件中指定的数字。 
            'xlGreaterEqual 7 大于或等于格式条件中指定的数字。 
            'xlLessEqual 8 小于或等于格式条件中指定的数字。 


            If (lp.Type = CESFormatConditionType.CESCellValue) OrElse (lp.Type = CESFormatConditionType.CESExpression) OrElse (lp.Type = CESFormatConditionType.CESTextString) Then
                ' Only cell-value, expression and text-string rules carry a first formula.
                If lp.Formula1 <> "" Then
                    f = _xmlDocument.CreateElement("fm")
                    fc.AppendChild(f)
                    f.SetAttribute("i", CStr(1))
                    If lp.Type = CESFormatConditionType.CESExpression Then
                        WriteFormulaText2(cell, f, lp.Formula1, sheetIndex, r1, c1, rowOffset, colOffset, errorLog)
                    ElseIf lp.Type = CESFormatConditionType.CESTextString Then
                        ' Text-string formulas are anchored with zero offsets, while the other two
                        ' types use the offsets derived from AppliesTo.
                        WriteFormulaText2(cell, f, lp.Formula1, sheetIndex, r1, c1, 0, 0, errorLog)
                    Else
                        WriteFormulaText2(cell, f, lp.Formula1, sheetIndex, r1, c1, rowOffset, colOffset, errorLog)
                    End If

                End If
            End If

            If lp.Type = CESFormatConditionType.CESCellValue Then
                If lp.Operator = Excel.XlFormatConditionOperator.xlBetween OrElse _
                    lp.Operator = Excel.XlFormatConditionOperator.xlNotBetween Then
                    ' As in WriteMergedCellFormats, a second formula is written only for between
                    ' and not-between.
                    If lp.Formula2 <> "" Then

                        f = _xmlDocument.CreateElement("fm")
                        fc.AppendChild(f)
                        f.SetAttribute("i", CStr(2))
                        WriteFormulaText2(cell, f, lp.Formula2, sheetIndex, r1, c1, rowOffset, colOffset, errorLog)

                    End If
                End If
            End If


            Dim stopIfTrue As Boolean = False
            ' stopIfTrue is written only when true, so a missing attribute means false.
            stopIfTrue = lp.StopIfTrue
            If stopIfTrue Then
                fc.SetAttribute("stopIfTrue", "1")
            End If


            ' Only the text-string case writes extra attributes; every other listed type adds
            ' nothing here.
            Select Case lp.Type
                Case CESFormatConditionType.CESCellValue
                Case CESFormatConditionType.CESExpression
                Case CESFormatConditionType.CESDatabar
                Case CESFormatConditionType.CESColorScale
                Case CESFormatConditionType.CESIconSets
                Case CESFormatConditionType.CESAboveAverageCondition
                Case CESFormatConditionType.CESBlanksCondition
                Case CESFormatConditionType.CESNoBlanksCondition
                Case CESFormatConditionType.CESNoErrorsCondition
                Case CESFormatConditionType.CESErrorsCondition
                Case CESFormatConditionType.CESTextString
                    If lp.text <> "" Then
                        fc.SetAttribute("t", lp.Text())
                    End If
                    ' The text operator is recorded only when it is zero or greater.
                    If lp.TextOperator() >= 0 Then
                        fc.SetAttribute("top", CStr(lp.TextOperator()))
                    End If
                Case CESFormatConditionType.CESTimePeriod
                Case CESFormatConditionType.CESTop10
                Case CESFormatConditionType.CESUniqueValues
            End Select

        Next

        If fcs.ChildNodes.Count > 0 Then
            parentNode.AppendChild(fcs)
            ' rng is appended after the fc elements here, so it is the last child, whereas
            ' WriteMergedCellFormats makes it the first.
            fcs.AppendChild(rng)
            rng.SetAttribute("sh", CStr(sheetIndex))
            rng.SetAttribute("r1", CStr(r1))
            rng.SetAttribute("c1", CStr(c1))
            rng.SetAttribute("r2", CStr(r1))
            rng.SetAttribute("c2", CStr(c1))
            rng.SetAttribute("xl", address)
        End If

HExitHere:
        ' Both the normal path and the error path return False.
        Return False
HErr:
        errorLog = errorLog & "get cell style: " & cell.Address() & " error :" & Err.Description & vbNewLine
        Resume HExitHere

    End Function

    ''' <summary>
    ''' Stores the raw formula as txt, then passes ParseFormulaSpec the text without its leading "="
    ''' and wrapped in commas. The same node is given as both target arguments, together with the
    ''' anchor row and column and the offsets.
    ''' </summary>
    Private Sub WriteFormulaText2(ByVal cell As Excel.Range, ByVal node As XmlElement, ByVal formula As String, _
                    ByVal sheetIndex As Integer, _
                    ByVal row As Integer, _
                    ByVal column As Integer, _
                    ByVal rowOffset As Integer, ByVal colOffset As Integer, _
                    ByRef errorLog As String)

        node.SetAttribute("txt", formula)

        If formula <> "" Then
            If Left(formula, 1) = "=" Then
                formula = Mid(formula, 2)
            End If
        End If
        ' Example: "=A1+1" becomes "A1+1" and then ",A1+1,"; an empty formula becomes ",,".
        formula = "," & formula & ","
        ParseFormulaSpec(formula, node, node, sheetIndex, row, column, errorLog, rowOffset, colOffset, False)
        ' Drops the first and last characters. If ParseFormulaSpec leaves the string unchanged,
        ' ",A1+1," yields txt1 "A1+1", and ",," yields an empty string.
        formula = Mid(formula, 2, Len(formula) - 2)
        node.SetAttribute("txt1", formula)

    End Sub

End Module
