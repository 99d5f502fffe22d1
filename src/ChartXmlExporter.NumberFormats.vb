' Turns Excel cell number formats and cell contents into XML elements for export.
' AddNumberFormatStyle normalizes a cell's format string and reuses an st element under the style
' root when the same nf/nfl pair already exists. Otherwise it classifies the format as percent,
' number or a recognized date/time pattern, using ReplaceEraYear to rewrite era-year tokens.
' AddMergedCellRange handles a single cell or the top-left cell of a merged area. It decides
' through TryFindFormatRange and border, formula, merge and fill checks whether the cell must be
' written, then appends a c element with an optional val child to the changed root. Both methods
' create elements through the module's shared _xmlDocument.
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports System.Xml
Imports Microsoft.Office.Interop.Excel
Imports ESCore3_x64.ESCore3

Partial Module ChartXmlExporter

#Region "变量声明"

#End Region
#Region "方法-单元格格式"

    ''' <summary>
    ''' 记录单元格的数字格式样式
    ''' </summary>
    Private Function AddNumberFormatStyle(cell As Range, ByRef styleRoot As XmlElement, fieldNo As Integer, Optional formatSource _
            As Object = Nothing) As Boolean
        ' Each distinct nf/nfl pair becomes one st element, and its flds attribute collects
        ' comma-separated field numbers. fmtTag first holds the locale tag cut out of the format,
        ' then the short date/time code written as the s attribute.
        Dim fmtTag As String = ""

        '单元格数据类型是
        Dim nft As Integer
        Dim ndig As Integer
        Dim nck As Integer

        ' Set only for numeric formats starting with "$", from the first character of the local
        ' string, and written as the m attribute.
        Dim sprefix As String = ""
        '千分位符号
        Dim i As Integer, spostfix As Integer


        ' Declared at function scope so the error handler can remove a node that was appended but
        ' not fully filled in.
        Dim styleNode As XmlElement

        '保留小数位数
        Dim sprex As Integer

        Dim npos As Integer
        Dim nf As String, nfL As String
        ' Any error after the st node is appended removes that node again, so no half-classified
        ' style remains; errors inside the handler are swallowed by On Error Resume Next.
        On Error GoTo ErrorHandler
        ' With a formatSource, that object's NumberFormat is read late-bound and feeds both
        ' strings.
        If formatSource Is Nothing Then
            nf = cell.NumberFormat
            nfL = cell.NumberFormatLocal
        Else
            nf = formatSource.NumberFormat
            nfL = formatSource.NumberFormat
        End If
        ' The format is searched for inside the fixed list, so "General" and its localized form
        ' skip styling. So does an empty format, because InStr with an empty search string returns
        ' 1.
        If InStr("General,G/通用格式", nf) > 0 Then GoTo ExitPoint
        ' A locale tag is cut from both strings, e.g. "[$-409]m/d/yyyy" gives fmtTag "[$-409]" and
        ' nf "m/d/yyyy". Without a closing "]", Mid gets a negative length and control goes to the
        ' error handler.
        npos = InStr(nf, "[$-", vbBinaryCompare)

        If npos > 0 Then
            nck = InStr(npos, nf, "]", vbBinaryCompare)
            fmtTag = Mid(nf, npos, nck - npos + 1)
            nf = Replace(nf, fmtTag, "")
            nfL = Replace(nfL, fmtTag, "")
        End If

        ' A trailing ";@" text section is dropped, e.g. "yyyy/m/d;@" becomes "yyyy/m/d"; strings
        ' of two characters or fewer are left alone.
        If Len(nf) > 2 Then
            If Right(nf, 2) = ";@" Then nf = Left(nf, Len(nf) - 2)
        End If
        If Len(nfL) > 2 Then
            If Right(nfL, 2) = ";@" Then nfL = Left(nfL, Len(nfL) - 2)
        End If
        ndig = Len("")
        If ndig > 0 Then
            If Len(nf) > ndig Then
                If Right(nf, ndig) = "" Then
                    nf = Left(nf, Len(nf) - ndig)
                End If
            End If
            If Len(nfL) > ndig Then
                If Right(nfL, ndig) = "" Then
                    nfL = Left(nfL, Len(nfL) - ndig)
                End If
            End If
        End If
        ' "ggge" must be replaced before "gge", or "ggge" would become "gyyyy". Only nf is
        ' rewritten; nfL keeps its original era tokens.
        nf = Replace(nf, "ggge", "yyyy")
        nf = Replace(nf, "gge", "yyyy")
        nf = ReplaceEraYear(nf)
        ' A style matches only when both the normalized and the local string are equal;
        ' ToXPathLiteral turns each into an XPath string literal.
        styleNode = styleRoot.SelectSingleNode("st[@nf=" & ToXPathLiteral(nf) & " and @nfl=" & ToXPathLiteral(nfL) & "]")

        If Not (styleNode Is Nothing) Then
            ' Reuse only extends the field list, e.g. flds "3" becomes "3,5"; the same field added
            ' twice is listed twice.
            styleNode.SetAttribute("flds", styleNode.GetAttribute("flds") & "," & CStr(fieldNo))
            GoTo ExitPoint
        End If
        styleNode = _xmlDocument.CreateElement("st")
        styleRoot.AppendChild(styleNode)


        ' The id is the child count after appending, and it counts every child of styleRoot, not
        ' only st elements; e.g. a node appended as the third child gets "3".
        styleNode.SetAttribute("id", CStr(styleRoot.ChildNodes.Count))
        ' Percent formats get t=2. The decimal point is located in nf, but the zeros are counted
        ' in nfL; e.g. "0.00%" has its point at position 2, and positions 3 and 4 are "0", so d=2.
        If Right(nf, 1) = "%" Then
            nft = 2
            sprex = 0

            npos = InStr(nf, ".", vbBinaryCompare)
            ' The empty branch covers a format with no point or a point as the last character,
            ' leaving zero decimals.
            If (npos = 0) Or (npos = Len(nfL)) Then
            Else
                For i = npos + 1 To Len(nfL)
                    If Mid(nfL, i, 1) = "0" Then
                        sprex = sprex + 1
                    Else
                        Exit For
                    End If
                Next
            End If

        ElseIf InStr(nf, "0", vbBinaryCompare) > 0 Or InStr(nf, "#", vbBinaryCompare) > 0 Then

            ' Any format containing "0" or "#" that is not a percent is treated as a plain number
            ' with t=1.
            nft = 1
            If Left(nf, 1) = "$" Then
                sprefix = Left(nfL, 1)

            Else
                sprefix = ""
            End If
            sprex = 0
            npos = InStr(nf, ".", vbBinaryCompare)
            If (npos = 0) Or (npos = Len(nfL)) Then
            Else
                For i = npos + 1 To Len(nfL)
                    If Mid(nfL, i, 1) = "0" Then
                        sprex = sprex + 1
                    Else
                        Exit For
                    End If
                Next
            End If

            ' Any comma marks a thousands separator, e.g. "#,##0.00" yields c=1 and d=2.
            If InStr(nf, ",", vbBinaryCompare) > 0 Then
                spostfix = 1
            Else
                spostfix = 0
            End If
        Else
            ' Remaining formats are matched exactly against known date/time patterns. A match
            ' keeps t=3 and stores a code d1–d23 or t1–t10; anything else gets t=0 and no s
            ' attribute.
            nft = 3
            fmtTag = ""

            ' Several cases are built from loaded resource strings placed between quoted literal
            ' segments, so these matches depend on the resource text available at run time.
            Select Case nf
                Case "[DBNum1]yyyy""" & ESClient10.ResourceExternal.LoadResString("R600") & """m""" & ESClient10.ResourceExternal.LoadResString("R601") & """d""" & ESClient10.ResourceExternal.LoadResString("R602") & """"

                    fmtTag = "d1"

                Case "[DBNum1]yyyy""" & ESClient10.ResourceExternal.LoadResString("R600") & """m""" & ESClient10.ResourceExternal.LoadResString("R601") & """"

                    fmtTag = "d2"

                Case "[DBNum1]m""" & ESClient10.ResourceExternal.LoadResString("R601") & """d""" & ESClient10.ResourceExternal.LoadResString("R602") & """"

                    fmtTag = "d3"

                Case "m""" & ESClient10.ResourceExternal.LoadResString("R601") & """d""" & ESClient10.ResourceExternal.LoadResString("R602") & """yyyy""" & ESClient10.ResourceExternal.LoadResString("R600") & """"

                    fmtTag = "d4"

                Case "yyyy""" & ESClient10.ResourceExternal.LoadResString("R600") & """m""" & ESClient10.ResourceExternal.LoadResString("R601") & """"

                    fmtTag = "d5"

                Case "m""" & ESClient10.ResourceExternal.LoadResString("R601") & """d""" & ESClient10.ResourceExternal.LoadResString("R602") & """"

                    fmtTag = "d6"

                Case "aaaa"

                    fmtTag = "d7"

                Case "aaa"

                    fmtTag = "d8"

                Case "m/d/yyyy"

                    fmtTag = "d9"

                Case "yyyy/m/d h:mm AM/PM"

                    fmtTag = "d10"

                Case "m/d/yyyy h:mm"

                    fmtTag = "d11"

                Case "yy/m/d"

                    fmtTag = "d12"

                Case "m/d"

                    fmtTag = "d13"

                Case "m/d/yy"

                    fmtTag = "d14"

                Case "mm/dd/yy"

                    fmtTag = "d15"

                Case "d-mmm"

                    fmtTag = "d16"

                Case "d-mmm-yy"

                    fmtTag = "d17"

                Case "dd/mmm/yy"

                    fmtTag = "d18"

                Case "mmm-yy"

                    fmtTag = "d19"

                Case "mmmmm/yy"

                    fmtTag = "d20"

                Case "mmmmm"

                    fmtTag = "d21"

                Case "mmmmm/yy"

                    fmtTag = "d22"

                Case "yyyy/m/d h:mm"

                    fmtTag = "d23"

                Case "h:mm"

                    fmtTag = "t1"

                Case "h:mm AM/PM"

                    fmtTag = "t2"

                Case "h:mm:ss"

                    fmtTag = "t3"

                Case "h:mm:ss AM/PM"

                    fmtTag = "t4"

                Case "h""" & ESClient10.ResourceExternal.LoadResString("R603") & """mm""" & ESClient10.ResourceExternal.LoadResString("R711") & """"

                    fmtTag = "t5"

                Case "h""" & ESClient10.ResourceExternal.LoadResString("R603") & """mm""" & ESClient10.ResourceExternal.LoadResString("R711") & """ss""" & ESClient10.ResourceExternal.LoadResString("R712") & """"

                    fmtTag = "t6"

                Case ESClient10.ResourceExternal.LoadResString("R713") & "h""" & ESClient10.ResourceExternal.LoadResString("R603") & """mm""" & ESClient10.ResourceExternal.LoadResString("R711") & """"

                    fmtTag = "t7"

                Case ESClient10.ResourceExternal.LoadResString("R713") & "h""" & ESClient10.ResourceExternal.LoadResString("R603") & """mm""" & ESClient10.ResourceExternal.LoadResString("R711") & """ss""" & ESClient10.ResourceExternal.LoadResString("R712") & """"

                    fmtTag = "t8"

                Case "[DBNum1]h""" & ESClient10.ResourceExternal.LoadResString("R603") & """mm""" & ESClient10.ResourceExternal.LoadResString("R711") & """"

                    fmtTag = "t9"

                Case "[DBNum1]" & ESClient10.ResourceExternal.LoadResString("R713") & "h""" & ESClient10.ResourceExternal.LoadResString("R603") & """mm""" & ESClient10.ResourceExternal.LoadResString("R711") & """"

                    fmtTag = "t10"

                Case Else
                    ' An unrecognized format still gets an st element, so its field numbers are
                    ' recorded, but with type 0.
                    nft = 0
            End Select

            ' In date formats the local string gets upper-case M for months; minutes after a colon
            ' stay lower-case.
            If Left(fmtTag, 1) = "d" Then nfL = Replace(Replace(nfL, "m", "M"), ":MM", ":mm")
        End If

        ' d, c, m and s are written only when non-zero or non-empty, so an absent attribute means
        ' the default.
        With styleNode
            .SetAttribute("nf", nf)
            .SetAttribute("nfl", nfL)
            .SetAttribute("t", CStr(nft))
            .SetAttribute("flds", CStr(fieldNo))

            If sprex > 0 Then .SetAttribute("d", CStr(sprex))

            If spostfix > 0 Then .SetAttribute("c", CStr(spostfix))

            If sprefix <> "" Then .SetAttribute("m", sprefix)

            If fmtTag <> "" Then .SetAttribute("s", fmtTag)
        End With
        GoTo ExitPoint
' Reached only through On Error; normal paths jump to ExitPoint and skip the removal.
ErrorHandler:
        On Error Resume Next
        styleRoot.RemoveChild(styleNode)
ExitPoint:
    End Function

    ''' <summary>
    ''' Copies the format character by character while tracking whether it is inside a quoted
    ''' literal or a bracket. Each bare "e" becomes "yyyy", e.g. "e/m/d" gives "yyyy/m/d", while
    ''' "\e", "e" inside quotes, and "e" inside brackets are kept.
    ''' </summary>
    Private Function ReplaceEraYear(nf As String) As String
        Dim sb As New System.Text.StringBuilder()
        Dim inQuote As Boolean, inBracket As Boolean
        Dim ch As String
        Dim i As Integer = 1
        Do While i <= Len(nf)
            ch = Mid(nf, i, 1)
            ' A backslash escape is copied with its following character as a pair, so an escaped
            ' quote or "e" is not interpreted; a trailing backslash is copied alone.
            If ch = "\" AndAlso Not inQuote AndAlso i < Len(nf) Then
                sb.Append(Mid(nf, i, 2))
                i += 2
                Continue Do
            End If
            ' Quotes toggle only outside brackets, and brackets are tracked only outside quotes,
            ' so each kind of delimiter is ignored inside the other.
            If ch = """" AndAlso Not inBracket Then inQuote = Not inQuote
            If Not inQuote Then
                If ch = "[" Then inBracket = True
                If ch = "]" Then inBracket = False
            End If
            If ch = "e" AndAlso Not inQuote AndAlso Not inBracket Then
                sb.Append("yyyy")
            Else
                sb.Append(ch)
            End If
            i += 1
        Loop
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' 处理单元格
    ''' </summary>
    Private Function AddMergedCellRange(tableNo As Integer, cell As Range, ByRef changedRoot As XmlElement,
                         ByRef styleRoot As XmlElement, Optional ByRef hasField As Boolean = False, Optional fieldDefs As XmlElement = Nothing, Optional ByRef formatKey As _
                         String = "", Optional ByRef styleId As String = "") As Boolean
        ' ch/cw receive the last row and column of the merge area, rm/cm its first ones; for an
        ' unmerged cell the pairs coincide, so r2 and c2 are omitted.
        Dim ch As Integer
        Dim cw As Integer
        Dim rm As Integer
        Dim cm As Integer
        ' hasValue decides whether a c element is written at all; writeStyle decides whether it
        ' carries the xl attribute.
        Dim hasValue As Boolean, writeStyle As Boolean
        Dim xlId As String
        Dim firstCell As Range
        Dim srcCell As Range

        Dim ownerDoc As XmlDocument
        Dim inf As Integer, df As Integer
        Dim valNode As XmlElement
        Dim cellNode As XmlElement
        Dim xlNode As XmlElement
        ' Only unmerged cells and the top-left cell of a merge pass, so each merged block is
        ' emitted once. A range whose MergeCells is mixed returns DBNull, which does not equal
        ' True.
        If Not cell.MergeCells.Equals(True) OrElse (cell.Row <= cell.MergeArea.Row AndAlso cell.Column <= cell.MergeArea.Column) Then
            xlId = ""
            '单元格内容是否为空
            hasValue = False

            firstCell = cell.Cells(1, 1)

            ' TryFindFormatRange fills inf and df for the cell; a False result returns with no
            ' output. Whitespace-only values count as empty unless inf is non-zero.
            If TryFindFormatRange(tableNo, cell.Row, cell.Column, inf, df, fieldDefs, 0, formatKey) Then
                If Not firstCell.Value Is Nothing Then

                    hasValue = True
                    If Trim(firstCell.Value.ToString) = "" Then
                        If inf = 0 Then hasValue = False
                    End If
                End If
            Else
                Exit Function
            End If
            ' An empty cell is still written if the merge area has a visible edge border, a
            ' formula or a merge, or if its fill pattern is not none. If none of these apply,
            ' control reaches SkipCheck and hasValue stays False.
            If Not hasValue Then
                With cell.MergeArea.Borders
                    Dim bMark As Boolean
                    If (Not IsDBNull(.Item(XlBordersIndex.xlEdgeTop).LineStyle)) AndAlso (CInt(.Item(XlBordersIndex.xlEdgeTop).LineStyle) <> XlLineStyle.xlLineStyleNone) Then GoTo Recheck
                    If (Not IsDBNull(.Item(XlBordersIndex.xlEdgeBottom).LineStyle)) AndAlso (CInt(.Item(XlBordersIndex.xlEdgeBottom).LineStyle) <> XlLineStyle.xlLineStyleNone) Then GoTo Recheck
                    If (Not IsDBNull(.Item(XlBordersIndex.xlEdgeLeft).LineStyle)) AndAlso (CInt(.Item(XlBordersIndex.xlEdgeLeft).LineStyle) <> XlLineStyle.xlLineStyleNone) Then GoTo Recheck
                    If (Not IsDBNull(.Item(XlBordersIndex.xlEdgeRight).LineStyle)) AndAlso (CInt(.Item(XlBordersIndex.xlEdgeRight).LineStyle) <> XlLineStyle.xlLineStyleNone) Then GoTo Recheck
                    If CBool(cell.Cells(1, 1).hasFormula) Then GoTo Recheck
                    If Not IsDBNull(cell.MergeCells) AndAlso CBool(cell.MergeCells) Then GoTo Recheck
                    If CInt(cell.Interior.Pattern) = XlPattern.xlPatternNone Then GoTo SkipCheck
Recheck:
                    ' The lookup is repeated and hasValue becomes True when inf is 0, or when the
                    ' cell is merged and df is not 1. For example, inf=4 on an unmerged cell gives
                    ' False, while inf=4 merged with df=2 gives True.
                    If Not TryFindFormatRange(tableNo, cell.Row, cell.Column, inf, df, fieldDefs, 0, formatKey) Then
                        Exit Function
                    Else
                        If inf <> 0 AndAlso (IsDBNull(cell.MergeCells) OrElse Not CBool(cell.MergeCells) OrElse inf = 0 OrElse df = 1) Then
                            bMark = False
                        Else
                            bMark = True
                        End If
                        hasValue = bMark
                    End If
SkipCheck:
                End With
            End If

            rm = cell.MergeArea.Row
            cm = cell.MergeArea.Column
            ch = cell.MergeArea.Row + cell.MergeArea.Rows.Count - 1
            cw = cell.MergeArea.Column + cell.MergeArea.Columns.Count - 1
            ownerDoc = styleRoot.OwnerDocument
            writeStyle = True
            If inf > 0 Then

                ' Wrapping flds in commas prevents partial matches: with flds "3,12", the search
                ' ",12," matches but ",1," does not.
                xlNode = styleRoot.SelectSingleNode("xl[contains(concat(',',@flds,','),'," & inf & ",')]")

                If Not xlNode Is Nothing Then

                    ' For an empty unmerged field cell, the cell's style id is compared with the
                    ' field's xl id. If they are equal, nothing is written; otherwise the cell is
                    ' written with its own xl.
                    srcCell = cell.MergeArea.Cells(1, 1)
                    ExportCellStyle(srcCell, xlId, styleRoot, formatKey, 0, 0, Nothing)
                    If (cell.Cells(1, 1).Value Is Nothing) OrElse CStr(cell.Cells(1, 1).Value.ToString) = "" Then
                        If Not cell.MergeCells.Equals(True) Then

                            If xlId = xlNode.GetAttribute("id") Then
                                hasValue = False
                                writeStyle = False
                            Else
                                hasValue = True
                                writeStyle = True
                            End If
                        End If
                    End If
                End If
            End If

            If hasValue Then
                '变更的 {xl}
                cellNode = _xmlDocument.CreateElement("c")
                changedRoot.AppendChild(cellNode)
                With cellNode
                    .SetAttribute("r1", CStr(rm))
                    .SetAttribute("c1", CStr(cm))
                    If ch <> rm Then .SetAttribute("r2", CStr(ch))
                    If cw <> cm Then .SetAttribute("c2", CStr(cw))
                    If inf > 0 Then .SetAttribute("inf", CStr(inf))
                    ' fs=1 marks a cell whose top-left value comes from a formula.
                    If CBool(cell.Cells(1, 1).hasFormula) Then .SetAttribute("fs", CStr(1))
                End With
                ' A val child is added only for a non-error, non-empty value; error and blank
                ' cells keep just their coordinates and style.
                If Not (IsError(cell.Cells(1, 1).Value)) AndAlso Not (cell.Cells(1, 1).Value Is Nothing) AndAlso CStr(cell.Cells(1, 1).Value.ToString) <> "" Then
                    '内容

                    valNode = _xmlDocument.CreateElement("val")
                    cellNode.AppendChild(valNode)
                    Dim blg As Boolean
                    blg = False
                    If inf > 0 Then

                        Dim bup As Integer

                        ' The bt attribute of the field definition with the same number decides
                        ' blg. A missing f element or bt attribute raises an exception out of this
                        ' method, which has no error handler.
                        bup = Integer.Parse(fieldDefs.SelectSingleNode("//f[@i=" & inf & "]").Attributes.Item("bt").Value)
                        blg = bup <> 3
                    End If
                    With cell.Cells(1, 1)

                        ' A value is written as a formatted date/time only when no field bt blocks
                        ' it and its displayed text parses as a date but is not numeric. Value2
                        ' must also hold a number; otherwise Value2 is written raw.
                        If (Not blg) AndAlso ExcelFileUtils.IsDateValue(.Text) AndAlso (Not IsNumeric(.Text)) AndAlso IsNumeric(.Value2) Then

                            valNode.SetAttribute("v", ExcelFileUtils.FormatExcelTime(.Value2, 0, ESClient10.CESEnum_TimeFmt.DateOrTime))

                        Else
                            valNode.SetAttribute("v", .Value2.ToString)
                        End If
                        ' The displayed text is kept as inner text only when it differs from
                        ' Value2, e.g. 0.5 shown as "50%" gives v="0.5" with text "50%".
                        If (.Text.ToString <> .Value2.ToString) Then valNode.InnerText = .Text
                    End With
                End If

                ' Cells without a field get their style id here; field cells got one earlier only
                ' when a matching xl element was found.
                If inf = 0 Then

                    srcCell = cell.MergeArea.Cells(1, 1)
                    ExportCellStyle(srcCell, xlId, styleRoot, formatKey, 0, 0, Nothing)
                End If
                If writeStyle Then
                    If xlId <> "" Then

                        cellNode.SetAttribute("xl", xlId)
                    End If
                End If
            End If

            ' styleId receives xlId in both branches; only field cells also set hasField.
            If inf > 0 Then

                hasField = True
                styleId = xlId
            Else
                styleId = xlId
            End If
        End If

        cellNode = Nothing
    End Function
#End Region
End Module
