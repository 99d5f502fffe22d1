' Exports Excel chart and formula data as XML: chart properties become attributes, a named sheet
' range becomes an item element with its bounds, and formulas are scanned token by token. Each
' cell reference in a formula is stored once as a pa element (offset form) with a matching pc
' element (absolute bounds) that shares its index i, and the reference in the formula text is
' rewritten as {reference}. ParseFormulaSpec drives NextToken and ResolveReferenceToken, which
' resolves sheet and defined names and passes the text to ParseRangePair, ParseRowColumnRef or
' ParseA1Reference. The module-level _xmlDocument is shared state: FindSheetIndex reloads it from
' sheet XML, and ResolveReferenceToken and InsertPcElements point it at the pa root's document
' before they create elements.
Imports System.Xml
Imports System.Text
Imports Microsoft.Office.Interop

Partial Friend Module ChartXmlExporter

    ''' <summary>
    ''' Copies the chart's type and 3-D layout values onto the element as attributes. Under On Error
    ''' Resume Next, a property that raises an error on reading is skipped and the remaining
    ''' attributes are still written.
    ''' </summary>
    Private Sub WriteChartAttributes(ByVal chart As Excel.Chart, ByVal element As XmlElement)
        '保存Chart的相关信息
        On Error Resume Next
        With element
            .SetAttribute("ChartType", chart.ChartType)
            '图表类型
            .SetAttribute("DepthPercent", chart.DepthPercent)
            '图表的深度（该属性可能并不显示，但它将包含信息）
            .SetAttribute("DisplayBlanksAs", chart.DisplayBlanksAs)
            '显示空白单元格
            .SetAttribute("Elevation", chart.Elevation)
            '三维图表海拔度（单位：度）
            .SetAttribute("GapDepth", chart.GapDepth)
            '三维图表数据系列之间的间距
            .SetAttribute("Rotation", chart.Rotation)
            '三维图表旋转度（单位：度）
        End With
    End Sub
    ''' <summary>
    ''' Adds an item element for a range on a named sheet and returns True once it is appended. The
    ''' sheet is located through FindSheetIndex in the sheet XML. An unknown sheet shows a warning
    ''' and returns False, the function default. Errors are appended to errors and also return
    ''' False.
    ''' </summary>
    Private Function AppendSheetRangeItem(ByRef parent As XmlElement, ByRef sheetName As String, ByVal rangeAddress As String, ByVal sheetXml As String, ByRef errors As String) As Boolean
        On Error GoTo l1
        Dim unusedRange As Excel.Range
        Dim name As String = sheetName
        Dim xml As String = sheetXml
        Dim item As XmlElement
        Dim itemRange As Excel.Range
        Dim sheet As Excel.Worksheet
        Dim sheetIndex As String
        Dim findErrors As String = ""
        ' FindSheetIndex loads sheetXml into the shared _xmlDocument, so the item element created
        ' below belongs to that document.
        sheetIndex = FindSheetIndex(name, xml, findErrors)
        If sheetIndex = "" Then
            MsgBox(Replace(ResourceExternal.LoadResString("R578"), "@", "[" & sheetName & "]"), MsgBoxStyle.Exclamation, ResourceExternal.LoadResString("R15"))
        Else
            item = _xmlDocument.CreateElement("item")
            item.SetAttribute("type", 0)
            item.SetAttribute("sheet", sheetIndex)
            ' The index string from the sheet XML is used directly as the workbook's worksheet
            ' position.
            sheet = CType(ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(CInt(sheetIndex)), Excel.Worksheet)
            itemRange = sheet.Range(rangeAddress)
            ' The bounds come from the top-left cell plus the size. For "B2:D5": Row 2 +
            ' Rows.Count 4 - 1 gives r2 = 5, and Column 2 + Columns.Count 3 - 1 gives c2 = 4.
            item.SetAttribute("r1", itemRange.Row.ToString)
            item.SetAttribute("c1", itemRange.Column.ToString)
            item.SetAttribute("r2", CStr(itemRange.Row + itemRange.Rows.Count - 1))
            item.SetAttribute("c2", CStr(itemRange.Column + itemRange.Columns.Count - 1))
            item.SetAttribute("rng", rangeAddress)
            parent.AppendChild(item)
            AppendSheetRangeItem = True
        End If
' Shared exit path for both the success case and the error case.
l0:
        item = Nothing
        itemRange = Nothing
        unusedRange = Nothing
        Exit Function
l1:
        AppendSheetRangeItem = False
        errors &= "getChart error :" & Err.Description & vbCrLf
        Resume l0
    End Function
    ''' <summary>
    ''' Scans a formula from its start, takes each token with the delimiter that follows it, and
    ''' resolves it as a reference. formula and the scan position are passed ByRef, because
    ''' ResolveReferenceToken rewrites the text and shifts the position. Returns True unless an
    ''' error escapes, and that error is recorded in errors.
    ''' </summary>
    Private Function ParseFormulaSpec(ByRef formula As String, ByVal paRoot As XmlElement, ByVal pcRoot As XmlElement, ByVal sheetIndex As Integer, ByVal row As Integer, ByVal column As Integer, ByRef errors As String, Optional ByVal rowOffset As Integer = 0, Optional ByVal columnOffset As Integer = 0, Optional ByVal flag As Boolean = False) As Boolean
        On Error GoTo l1
        Dim token As String = ""
        Dim position As Integer '用于检索公式里面的每个字符
        Dim previousDelimiter As String = "" '前一项后面跟的一个字符
        Dim delimiter As String = "" '公式里面的每一项后面跟的一个字符
        position = 1
        ' The loop stops once position reaches the last character, so a scan never begins at the
        ' final character.
        Do While position < Len(formula)
            token = NextToken(formula, position, delimiter)
            ' previousDelimiter becomes the token's prefix. This lets the replacement match the
            ' token only with its surrounding delimiters, not inside a longer name.
            ResolveReferenceToken(SheetNames, formula, previousDelimiter, delimiter, token, paRoot, pcRoot, sheetIndex, row, column, position, errors, rowOffset, columnOffset, flag)
            previousDelimiter = delimiter
        Loop
        ParseFormulaSpec = True
l0:
        Exit Function
l1:
        ParseFormulaSpec = False
        errors &= "fs_getSpec error :" & Err.Description & vbCrLf
        Resume l0
    End Function
    ''' <summary>
    ''' Returns the text from position up to the next delimiter character outside double quotes. It
    ''' sets delimiter to that character and moves position just past it. Example: in "=A1+B2" from
    ''' position 2, the scan stops after "+" at pos 5, returns "A1", sets delimiter to "+" and sets
    ''' position to 5.
    ''' </summary>
    Private Function NextToken(ByVal formula As String, ByRef position As Integer, ByRef delimiter As String) As String
        On Error GoTo l1
        If formula = "" Then NextToken = "" : Exit Function
        Dim inQuotes As Boolean
        Dim current As String
        Dim length As Integer
        Dim pos As Integer
        Dim previous As String
        Dim found As Boolean
        pos = position
        length = Len(formula)
        found = False
        current = ""
        previous = ""
        inQuotes = False
        Do While Not found And pos <= length
            previous = current
            current = Mid$(formula, pos, 1)
            ' Each double quote toggles the in-string state, so operators inside string literals
            ' do not end a token.
            If current = """" Then inQuotes = Not inQuotes
            pos = pos + 1
            ' Only one character is tested, so a character counts as a delimiter when it appears
            ' anywhere in this list, including the space. The two-character entries never match as
            ' a pair.
            If InStr("|(|)|,|+|-|/|\|*|=|>|<|&|%|^|>=|<=|<>| |*=|=*|", current) > 0 Then
                ' A minus right after "[" is part of an R1C1 offset such as R[-1]C, so it must not
                ' split the token.
                If current = "-" And previous = "[" Then
                Else
                    If Not inQuotes Then found = True
                End If
            End If
        Loop
        Dim token As String
        ' The length excludes the delimiter, which is the character just before pos.
        token = Mid$(formula, position, pos - position - 1)
        ' When the scan ran past the end without finding a delimiter, no delimiter is reported.
        If pos - 1 > length Then
            delimiter = ""
        Else
            delimiter = Mid$(formula, pos - 1, 1)
        End If
        position = pos
        NextToken = token
l0:
        Exit Function
l1:
        Resume l0
    End Function
    ''' <summary>
    ''' Turns one token into a reference entry. It strips any sheet prefix, maps a defined name to
    ''' its A1 address, and expands whole-column references. It then parses the range, records new
    ''' pa/pc entries, and replaces the token in formula with {reference}. Quoted strings, array
    ''' constants and empty tokens are left alone. Errors are added to errors with the sheet, row
    ''' and column.
    ''' </summary>
    Private Sub ResolveReferenceToken(ByVal definedNames As Hashtable, ByRef formula As String, ByVal prefix As String, ByVal suffix As String, ByVal token As String, ByVal paRoot As XmlElement, ByVal pcRoot As XmlElement, ByVal currentSheet As Integer, ByVal row As Integer, ByVal column As Integer, ByRef position As Integer, ByRef errors As String, Optional ByVal rowOffset As Integer = 0, Optional ByVal columnOffset As Integer = 0, Optional ByVal flag As Boolean = False)
        Dim firstCell As CellBounds = Nothing
        Dim secondCell As CellBounds = Nothing
        Dim resolved As Boolean
        Dim columnStart As Integer '列开始
        Dim columnEnd As Integer '列结束
        Dim sheetNumber As Integer '表页索引
        Dim newNode As XmlElement
        Dim existingNode As XmlElement
        Dim rowStart As Integer '行开始
        Dim rowEnd As Integer '行结束
        Dim definedRange As Excel.Range
        Dim oldFormula As String
        Dim reference As String
        Dim newText As String
        Dim sheet As Excel.Worksheet = Nothing
        On Error GoTo l2
        Dim newIndex As String

        '下面检查是否是数组公式
        Dim original As String

        ' The token is kept with its delimiters before trimming, so the exact original text can be
        ' found in formula later.
        original = prefix & token & suffix

        token = Trim(token)
        If token = "" Then
        ElseIf Left(token, 1) = """" And Right(token, 1) = """" Then
        ElseIf Left(token, 1) = "{" And Right(token, 1) = "}" Then
        Else
            ' For SUMIFS formulas, a token that opens with "{" but does not close with "}" is
            ' skipped entirely.
            If formula.ToUpper.Contains("SUMIFS") AndAlso Left(token, 1) = "{" Then
                GoTo l1
            End If
            ' New elements must come from the same document as paRoot. AppendChild rejects nodes
            ' that belong to another XmlDocument.
            _xmlDocument = paRoot.OwnerDocument
            '--------得到另一个表页------
            If InStr(token, "!") > 0 Then
                Dim sheetName As String
                sheetName = Left(token, InStr(token, "!") - 1)
                ' Sheet names containing spaces or symbols are quoted as 'name', so the quotes are
                ' removed before the lookup.
                If sheetName.StartsWith("'") AndAlso sheetName.EndsWith("'") Then
                    sheetName = sheetName.Substring(1, sheetName.Length - 2)
                End If
                sheet = CType(ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(sheetName), Excel.Worksheet)
                sheetNumber = sheet.Index
            Else
                ' Without a sheet prefix, the reference belongs to the sheet whose formula is
                ' being parsed.
                sheetNumber = currentSheet
                sheet = CType(ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(sheetNumber), Excel.Worksheet)
            End If
            '----------处理Defined Name---------------
            reference = Mid(token, InStr(token, "!") + 1)
            resolved = False
            ' definedNames here is SheetNames from the caller. A matching name is resolved on the
            ' sheet and replaced by its A1 address, for example "$B$2:$D$5".
            If definedNames.ContainsKey(reference) Then
                definedRange = sheet.Range(reference)
                If definedRange Is Nothing Then
                    Err.Raise(vbObjectError + 100, , row & "行" & column & "列的公式 " & formula & " 有错误：定义" & reference & " 不存在。")
                Else
                    reference = (sheet.Range(reference)).Address(, , Excel.XlReferenceStyle.xlA1)
                End If
            End If
            '-------调用的值
            Dim usedRows As Integer
            usedRows = 0
            ' Whole-column R1C1 forms, such as C:C or C[-1]:C[1], get row offsets that span from
            ' row 1 to the last used row. With row 3 and 10 used rows, "C:C" becomes
            ' "R[-2]C:R[7]C".
            If Text.RegularExpressions.Regex.IsMatch(reference, "^C(\[(-)?\d+\])?\:C(\[(-)?\d+\])?$") Then
                '列相同
                usedRows = (sheet.UsedRange.Rows.Count)
                reference = "R[" & (1 - row) & "]" & reference.Split(":"c)(0) & ":R[" & (usedRows - row) & "]" & reference.Split(":"c)(1)
            ElseIf Text.RegularExpressions.Regex.IsMatch(reference, "^C\d+:C\d+$") Then
                '列不同
                usedRows = (sheet.UsedRange.Rows.Count)
                ' Absolute column spans are given absolute rows instead: with 10 used rows,
                ' "C3:C5" becomes "R1C3:R10C5".
                reference = "R1" & reference.Split(":"c)(0) & ":R" & usedRows & reference.Split(":"c)(1)
            End If
            If ParseRangePair(reference, row, column, firstCell, secondCell, errors, rowOffset, columnOffset) Then


                resolved = True
                rowStart = firstCell.Id
                ' For a single-cell reference, secondCell stays zeroed, so the maximum keeps the
                ' first cell's row and column as the end.
                rowEnd = CType(IIf(firstCell.Id < secondCell.Id, secondCell.Id, firstCell.Id), Integer)
                columnStart = firstCell.Order
                columnEnd = CType(IIf(firstCell.Order < secondCell.Order, secondCell.Order, firstCell.Order), Integer)
                newText = "{" & reference & "}"
                ' A reference already recorded for the same sheet is reused. Only the formula text
                ' is rewritten, and no new pa/pc pair is added.
                existingNode = CType(paRoot.SelectSingleNode("pa[@sh='" & sheetNumber & "' and ./text()='" & newText & "']"), XmlElement)
                If existingNode Is Nothing Then
                    ' The index is 1-based and is written to both pa and pc, which pairs them.
                    ' InsertPcElements relies on this pairing later.
                    newIndex = CStr(paRoot.ChildNodes.Count + 1)
                    newNode = _xmlDocument.CreateElement("pa")
                    paRoot.AppendChild(newNode)
                    With newNode
                        .SetAttribute("sh", CStr(sheetNumber))
                        ' pa holds the offset strings from parsing ("0", "-2", "+1" or an absolute
                        ' number). pc holds the absolute row and column numbers.
                        .SetAttribute("r1", firstCell.Title)
                        .SetAttribute("c1", firstCell.Label)
                        .SetAttribute("r2", secondCell.Title)
                        .SetAttribute("c2", secondCell.Label)
                        .SetAttribute("i", newIndex)
                        .InnerText = newText
                    End With
                    newNode = _xmlDocument.CreateElement("pc")
                    pcRoot.AppendChild(newNode)
                    With newNode
                        .SetAttribute("sh", CStr(sheetNumber))
                        .SetAttribute("r1", CStr(rowStart))
                        .SetAttribute("c1", CStr(columnStart))
                        .SetAttribute("r2", CStr(rowEnd))
                        .SetAttribute("c2", CStr(columnEnd))
                        .SetAttribute("i", newIndex)
                    End With
                End If
                newText = prefix & newText & suffix
                oldFormula = formula
                ' Replace rewrites every occurrence of the delimited text. For "=A1+", this gives
                ' "={A1}+".
                formula = Replace(formula, original, newText)
                ' The position moves forward by the growth in length, so the scan continues after
                ' the inserted text. "=A1+" becoming "={A1}+" adds 2.
                position = position + Len(newText) - Len(original)
            End If
        End If
l1:
        newNode = Nothing
        existingNode = Nothing
        sheet = Nothing
        Exit Sub
l2:
        errors &= " Sheet" & currentSheet & " " & row & "行" & column & "列公式错误：" & formula & Err.Description & vbCrLf
        Resume l1
    End Sub

    ''' <summary>
    ''' Splits a reference at its first colon and parses each side into a cell. A side that starts
    ''' with "R" is tried as R1C1 first and falls back to A1. Returns True only if every non-empty
    ''' side parses. If the second cell lies above or to the left of the first, the two cells are
    ''' swapped.
    ''' </summary>
    Private Function ParseRangePair(ByVal reference As String, ByVal row As Integer, ByVal column As Integer, ByRef firstCell As CellBounds, ByRef secondCell As CellBounds, Optional ByRef errors As String = "", Optional ByVal rowOffset As Integer = 0, Optional ByVal columnOffset As Integer = 0) As Boolean
        On Error GoTo l0
        Dim colonPosition As Integer
        Dim rightPart As String
        Dim leftPart As String
        firstCell.Title = ""
        firstCell.Label = ""
        firstCell.Id = 0
        firstCell.Order = 0
        ' secondCell starts as a copy of the cleared first cell. With no right-hand side it keeps
        ' Id and Order at 0, and callers treat 0 as "no second cell".
        secondCell = firstCell
        colonPosition = InStr(reference, ":")
        If colonPosition = 0 Then
            leftPart = reference
            rightPart = ""
        Else
            leftPart = Mid(reference, 1, colonPosition - 1)
            rightPart = Mid(reference, colonPosition + 1)
        End If
        If leftPart <> "" Then
            ' A leading "R" tries R1C1 parsing; if that fails, or for anything else, A1 is parsed.
            If Left(leftPart, 1) = "R" AndAlso ParseRowColumnRef(leftPart, row, column, firstCell, errors) Then
            ElseIf Not ParseA1Reference(leftPart, row, column, firstCell, errors, rowOffset, columnOffset) Then
                Exit Function
            End If
        End If
        If rightPart <> "" Then
            If Left(rightPart, 1) = "R" AndAlso ParseRowColumnRef(rightPart, row, column, secondCell, errors) Then
            ElseIf Not ParseA1Reference(rightPart, row, column, secondCell, errors, rowOffset, columnOffset) Then
                Exit Function
            End If
        End If
        ' The swap applies only when the second cell has a real position. For "D5:B2", the first
        ' cell becomes B2.
        If (secondCell.Id < firstCell.Id And secondCell.Id > 0 Or secondCell.Order < firstCell.Order And secondCell.Order > 0) Then
            Dim temp As CellBounds
            temp = firstCell
            firstCell = secondCell
            secondCell = temp
        End If
        ParseRangePair = True
        Exit Function
l0:
        errors = Err.Description
    End Function
    ''' <summary>
    ''' Parses an R1C1 reference by splitting at the first "C" into row and column parts. It stores
    ''' the offset text in Title/Label and the absolute row/column in Id/Order. For example,
    ''' "R[-1]C2" at row 5 gives Title "-1" and Id 4, and Label "2" and Order 2.
    ''' </summary>
    Private Function ParseRowColumnRef(ByVal reference As String, ByVal row As Integer, ByVal column As Integer, ByRef cell As CellBounds, Optional ByRef errors As String = "") As Boolean
        On Error GoTo l0
        Dim cPosition As Integer
        Dim rowPart As String = ""
        Dim columnPart As String = ""
        reference = Trim$(reference)
        If reference = "" Then
            Exit Function
        End If

        If UCase$(Left$(reference, 1)) <> "R" Then
            Exit Function
        End If
        cPosition = InStr(reference, "C")
        If cPosition = 0 Then
            Exit Function
        End If
        rowPart = Left$(reference, cPosition - 1)
        columnPart = Mid$(reference, cPosition)
        Dim columnText As String
        Dim rowText As String
        rowText = Mid$(rowPart, 2)
        columnText = Mid$(columnPart, 2)
        ' The limits are the full worksheet grid size, read from a cell's entire column and entire
        ' row.
        If Not ParseIndexPart(rowText, row, TryCast(ExcelHost.ExcelApplication.Cells(1, 1), Excel.Range).EntireColumn.Rows.Count) Then
            Exit Function
        End If
        If Not ParseIndexPart(columnText, column, TryCast(ExcelHost.ExcelApplication.Cells(1, 1), Excel.Range).EntireRow.Columns.Count) Then
            Exit Function
        End If
        cell.Title = rowText
        cell.Label = columnText
        cell.Id = row
        cell.Order = column

        ParseRowColumnRef = True
        Exit Function
l0:
        ParseRowColumnRef = False
        errors = Err.Description

    End Function
    ''' <summary>
    ''' Converts one R1C1 part in place. Empty means the current row or column (index unchanged,
    ''' part "0"). "[n]" is an offset added to index, and a positive offset gets a "+" sign, so
    ''' "[2]" becomes "+2". A bare number is absolute and must be a whole number from 1 to maximum.
    ''' Returns False for anything else.
    ''' </summary>
    Private Function ParseIndexPart(ByRef part As String, ByRef index As Integer, ByVal maximum As Integer) As Boolean
        If Trim$(part) = "" Then
            part = 0
        Else
            If Left$(part, 1) = "[" And Right$(part, 1) = "]" Then
                part = Mid$(part, 2, Len(part) - 2)
                If Not IsNumeric(part) Then
                    Exit Function
                End If
                index = CType(CDbl(part) + index, Integer)
                If CDbl(part) > 0 Then
                    part = "+" & part
                End If
            Else
                If Not IsNumeric(part) Then
                    Exit Function
                End If
                If InStr(part, ".") <> 0 Then
                    Exit Function
                End If
                If CLng(part) < 1 Or CLng(part) > maximum Then
                    Exit Function
                End If
                index = CType(part, Integer)
            End If
        End If
        ParseIndexPart = True


    End Function
    ''' <summary>
    ''' Parses an A1 cell into absolute numbers (Id, Order) and offset text (Title, Label) relative
    ''' to the given row and column. Offsets are applied only to relative parts, and only when the
    ''' result stays at least 1. Example: C3 at row 5, column 2 gives Title "-2" and Label "+1".
    ''' </summary>
    Private Function ParseA1Reference(ByVal reference As String, ByVal row As Integer, ByVal column As Integer, ByRef cell As CellBounds, Optional ByRef errors As String = "", Optional ByVal rowOffset As Integer = 0, Optional ByVal columnOffset As Integer = 0) As Boolean
        On Error GoTo l0
        Dim absoluteColumn As Boolean
        Dim absoluteRow As Boolean
        Dim columnNumber As Integer
        Dim character As String
        Dim i As Integer
        Dim length As Integer
        Dim rowNumber As Integer
        Dim address As String
        address = reference
        absoluteRow = False
        absoluteColumn = False
        ' A leading "$" makes the column absolute. Any "$" that remains after it makes the row
        ' absolute, and then every "$" is removed.
        If Left(address, 1) = "$" Then
            absoluteColumn = True
            address = Mid$(address, 2)
        End If
        If InStr(address, "$") > 0 Then
            absoluteRow = True
            address = Replace(reference, "$", "")
        End If
        length = Len(address)
        If length = 0 Then
            Return False
        End If
        Dim letters As String = ""
        Dim digits As String = ""
        ' Letters are collected until the first digit, and everything from that digit on is taken
        ' as the row number.
        For i = 1 To length
            character = Mid$(address, i, 1)
            If IsNumeric(character) Then
                digits = Mid$(address, i)
                Exit For
            End If
            letters &= character
        Next
        rowNumber = 0
        If Trim$(digits) = "" Then Return False
        If Not IsNumeric(digits) Then Return False
        If InStr(digits, ".") <> 0 Then Return False
        If CLng(digits) < 1 Or CLng(digits) > TryCast(ExcelHost.ExcelApplication.Cells(1, 1), Excel.Range).EntireColumn.Rows.Count Then
            Return False
        End If
        rowNumber = CType(CLng(digits), Integer)
        If rowNumber > TryCast(ExcelHost.ExcelApplication.Cells(1, 1), Excel.Range).EntireColumn.Rows.Count Then
            Return False
        End If
        columnNumber = ColumnLetterToIndex(letters, errors)
        If columnNumber <= 0 Or columnNumber > TryCast(ExcelHost.ExcelApplication.Cells(1, 1), Excel.Range).EntireRow.Columns.Count Then
            Return False '列号超出范围
        End If
        If Not absoluteColumn And columnOffset <> 0 And columnNumber + columnOffset > 0 Then
            columnNumber = columnNumber + columnOffset
        End If
        If Not absoluteRow And rowOffset <> 0 And rowNumber + rowOffset > 0 Then
            rowNumber = rowNumber + rowOffset
        End If
        ' An absolute part is stored as its plain number. A relative part is stored as a signed
        ' distance, or "0" for the same row or column.
        If absoluteRow Then
            cell.Title = CStr(rowNumber)
        Else
            If rowNumber = row Then
                cell.Title = "0"
            ElseIf rowNumber < row Then
                cell.Title = "-" & CStr(row - rowNumber)
            ElseIf rowNumber > row Then
                cell.Title = "+" & CStr(rowNumber - row)
            End If
        End If
        If absoluteColumn Then
            cell.Label = CStr(columnNumber)
        Else
            If columnNumber = column Then
                cell.Label = "0"
            ElseIf columnNumber < column Then
                cell.Label = "-" & CStr(column - columnNumber)
            ElseIf columnNumber > column Then
                cell.Label = "+" & CStr(columnNumber - column)
            End If
        End If

        cell.Id = rowNumber
        cell.Order = columnNumber

        Return True
l0:
        ParseA1Reference = False
        errors = Err.Description
    End Function
    ''' <summary>
    ''' Converts column letters to a 1-based number in base 26 with A = 1. For example, "AB" gives 1
    ''' × 26 + 2 = 28. Numeric text is returned as a number. Returns 0 for empty input and -1 on
    ''' error.
    ''' </summary>
    Private Function ColumnLetterToIndex(ByVal letters As String, Optional ByRef errors As String = "") As Integer
        On Error GoTo l0
        Dim letter As String
        Dim result As Integer
        Dim length As Integer
        Dim i As Integer
        Dim name As String
        name = UCase(Replace(letters, "$", ""))
        If Trim(name) = "" Then
            Return 0
        End If

        If IsNumeric(name) Then
            Return CInt(CLng(name))
        Else
            length = Len(name)
            ' On a 256-column grid, names longer than two letters are rejected and a resource
            ' message naming them is added to errors.
            If length > 2 And TryCast(ExcelHost.ExcelApplication.Cells(1, 1), Excel.Range).EntireRow.Columns.Count = 256 Then
                result = -1
                errors &= Replace(ResourceExternal.LoadResString("R31102"), "@", name)
                Return result
            End If
            Dim total As Long
            total = 0
            For i = 1 To length
                letter = Mid$(name, i, 1)
                total = total * 26 + (Asc(letter) - 65 + 1)
            Next
            Return total
        End If
l0:
        errors = Err.Description
        Return -1
    End Function
    ''' <summary>
    ''' Rebuilds a pc element for each existing pa element. It removes the braces from the pa text,
    ''' parses the range again relative to the given row and column, and copies the pa index i so
    ''' the pair stays linked. Under On Error Resume Next, a failing statement is skipped and the
    ''' loop continues.
    ''' </summary>
    Private Sub InsertPcElements(ByVal paRoot As XmlElement, ByVal pcRoot As XmlElement, ByVal row As Integer, ByVal column As Integer, ByRef errors As String)
        Dim firstCell As CellBounds = Nothing
        Dim secondCell As CellBounds = Nothing
        On Error Resume Next
        '必须使用 paRoot 的 OwnerDocument，否则新建的element会画递归圈圈
        _xmlDocument = paRoot.OwnerDocument
        Dim columnStart As Integer
        Dim columnEnd As Integer
        Dim sheetNumber As Integer
        Dim pcNode As XmlElement
        Dim paNode As XmlElement
        Dim rowStart As Integer
        Dim rowEnd As Integer
        Dim reference As String
        Dim index As String
        For Each paNode In paRoot.ChildNodes
            sheetNumber = CInt(paNode.GetAttribute("sh"))
            reference = paNode.InnerText
            reference = Mid$(reference, 2, Len(reference) - 2)
            index = paNode.GetAttribute("i")
            ' Only the row and column numbers (Id/Order) are used, so the offsets computed here do
            ' not change the pa elements.
            If ParseRangePair(reference, row, column, firstCell, secondCell, errors) Then
                rowStart = firstCell.Id
                rowEnd = CType(IIf(firstCell.Id < secondCell.Id, secondCell.Id, firstCell.Id), Integer)
                columnStart = firstCell.Order
                columnEnd = CType(IIf(firstCell.Order < secondCell.Order, secondCell.Order, firstCell.Order), Integer)

                pcNode = _xmlDocument.CreateElement("pc")
                pcRoot.AppendChild(pcNode)
                With pcNode
                    .SetAttribute("sh", CStr(sheetNumber))
                    .SetAttribute("r1", CStr(rowStart))
                    .SetAttribute("c1", CStr(columnStart))
                    .SetAttribute("r2", CStr(rowEnd))
                    .SetAttribute("c2", CStr(columnEnd))
                    .SetAttribute("i", index)
                End With
            End If
        Next
l0:
        pcNode = Nothing
        paNode = Nothing
        Exit Sub
l1:
        errors &= "fs_insertPc error :" & Err.Description & vbCrLf
        Resume l0
    End Sub
    ''' <summary>
    ''' Loads the sheet XML into the shared _xmlDocument, finds the root's sh child whose n
    ''' attribute equals the name, and returns its i attribute. Returns an empty string when there
    ''' is no match or when loading fails.
    ''' </summary>
    Public Function FindSheetIndex(ByVal sheetName As String, ByVal sheetXml As String, Optional ByRef errors As String = "") As String
        FindSheetIndex = ""
        On Error GoTo l1
        _xmlDocument.LoadXml(sheetXml)
        Dim sheetNode As XmlElement
        Dim root As XmlElement = _xmlDocument.DocumentElement
        ' ToXPathLiteral quotes the name so it can be placed safely in the XPath predicate.
        sheetNode = CType(root.SelectSingleNode("sh[@n=" & ToXPathLiteral(sheetName) & "]"), XmlElement)
        If sheetNode Is Nothing Then
        Else
            FindSheetIndex = sheetNode.GetAttribute("i")
        End If
l0:
        sheetNode = Nothing
        root = Nothing
        Exit Function
l1:
        errors &= "sheet error :" & Err.Description & vbCrLf
        Resume l0
    End Function


End Module
