Imports System.IO
Imports Microsoft.Office.Core
Imports Excel = Microsoft.Office.Interop.Excel

Partial Public Class xlOperator

    ''' <summary>
    ''' Italic grey text shows a cell's fill prompt until a value is typed.
    ''' </summary>
    Private Const PromptColor As Integer = &H808080

    ''' <summary>
    ''' The active cell ("Sheet!$A$1") before a run of row inserts; AfterInsertRow selects it again.
    ''' </summary>
    Private _insertStartCell As String = ""

    ''' <summary>
    ''' Hosts from Excel 2007 on, and WPS, print a book straight away; older Excel prints through the
    ''' printBook macro of the function add-in.
    ''' </summary>
    Private ReadOnly Property xlReportSpeed As Boolean
        Get
            Return ExcelHost.IsExcel2007OrGreater OrElse ExcelHost.IsWps
        End Get
    End Property

    ''' <summary>
    ''' WPS cannot protect a sheet that is not shown: sheets are protected one at a time as they become
    ''' active, and the ones done are recorded.
    ''' </summary>
    Private ReadOnly Property bShPtInfMode As Boolean
        Get
            Return ExcelHost.IsWps
        End Get
    End Property

    ''' <summary>
    ''' WPS draws cell borders inside the cell, so pictures keep a wider margin there.
    ''' </summary>
    Private ReadOnly Property UseWideMargin As Boolean
        Get
            Return ExcelHost.IsWps
        End Get
    End Property

    Private Sub ReportError(ByVal ex As Exception, ByVal source As String)
        ExcelHost.HandleError(ex, source)
    End Sub

    Private Sub WriteLog(ByVal ex As Exception, ByVal source As String)
        Trace.WriteLine(source & ": " & ex.Message)
    End Sub

    ''' <summary>
    ''' The host's main window, which holds the workbook windows.
    ''' </summary>
    Private Function GetWinContainerHwnd() As Integer
        Return MyHwnd()
    End Function

#Region "插入行列"
    ''' <summary>
    ''' Inserts num rows (byRow) or columns at base, or after base when baseStick is set. The new lines
    ''' take the formats and formulas of line baseCopyToInsRng, or of the base line when it is 0, but
    ''' none of its values. The active cell is selected again afterwards, or by AfterInsertRow after a
    ''' batch (isInBatch).
    ''' </summary>
    Public Function InsertRC(ByVal rcFlag As CESEnum_TabStyle, ByVal sheetId As Integer, ByVal base As Integer, ByVal num As Integer,
                             Optional ByVal baseStick As Boolean = False, Optional ByVal baseCopyToInsRng As Integer = 0,
                             Optional ByVal isInBatch As Boolean = False) As Boolean Implements IOperator.InsertRC
        If num <= 0 Then Return True
        Dim byRow As Boolean = (rcFlag <> CESEnum_TabStyle.byCol)
        Dim sh As Excel.Worksheet = ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(sheetId)
        If _insertStartCell = "" Then
            _insertStartCell = "'" & CType(ExcelHost.ExcelApplication.ActiveSheet, Excel.Worksheet).Name & "'!" & ExcelHost.ExcelApplication.ActiveCell.Address()
        End If
        Try
            Dim at As Integer = If(baseStick, base + 1, base)
            Dim source As Integer = If(baseCopyToInsRng > 0, baseCopyToInsRng, base)
            LinesOf(sh, byRow, at, at + num - 1).Insert(If(byRow, Excel.XlDirection.xlDown, Excel.XlDirection.xlToRight))
            If baseStick Then GrowNamesEndingAt(sh, byRow, base, num)
            If source >= at Then source += num
            For i As Integer = at To at + num - 1
                LinesOf(sh, byRow, source, source).Copy(LinesOf(sh, byRow, i, i))
            Next
            ClearLinesAndShapes(rcFlag, sh, at, at + num - 1, 0, True)
            CacheFormulaCell_InsertRow(rcFlag, sheetId, at, num)
            Return True
        Catch ex As Exception
            WriteLog(ex, "InsertRC")
            Return False
        Finally
            If Not isInBatch Then AfterInsertRow()
        End Try
    End Function

    ''' <summary>
    ''' The sheet's names that end on line base (a table's fields and the table) grow over the num lines
    ''' inserted after it, as they would had the lines gone in inside them: a reopened case finds its
    ''' tables' rows by these names. So do the ranges of the sheet's formulas that end on it (a total
    ''' =SUM(D8:D9) below the table).
    ''' </summary>
    Private Sub GrowNamesEndingAt(ByVal sh As Excel.Worksheet, ByVal byRow As Boolean, ByVal base As Integer, ByVal num As Integer)
        For Each nm As Excel.Name In sh.Names
            Dim rg As Excel.Range = nm.RefersToRange
            If byRow AndAlso rg.Row + rg.Rows.Count - 1 = base Then
                nm.RefersTo = "='" & sh.Name & "'!" & rg.Resize(rg.Rows.Count + num, rg.Columns.Count).Address()
            ElseIf Not byRow AndAlso rg.Column + rg.Columns.Count - 1 = base Then
                nm.RefersTo = "='" & sh.Name & "'!" & rg.Resize(rg.Rows.Count, rg.Columns.Count + num).Address()
            End If
        Next
        Dim formulas As Excel.Range = GetSpecialCells(sh.UsedRange, Excel.XlCellType.xlCellTypeFormulas)
        If formulas Is Nothing Then Exit Sub
        ' A range of the sheet: first column (2), first row (3), last column (4), last row (6).
        Dim refs As New Text.RegularExpressions.Regex("(?<![!\w$])(\$?([A-Z]{1,3})\$?(\d+):\$?)([A-Z]{1,3})(\$?)(\d+)(?![\w(])")
        For Each cell As Excel.Range In formulas
            Dim grown As String = refs.Replace(CStr(cell.Formula), Function(m)
                                                                       Dim first As Integer = If(byRow, CInt(m.Groups(3).Value), CellAddress.ColumnLettersToNumber(m.Groups(2).Value))
                                                                       Dim last As Integer = If(byRow, CInt(m.Groups(6).Value), CellAddress.ColumnLettersToNumber(m.Groups(4).Value))
                                                                       If last <> base OrElse first > base Then Return m.Value
                                                                       Return m.Groups(1).Value & If(byRow, m.Groups(4).Value & m.Groups(5).Value & (base + num), CellAddress.NumberToColumnLetters(base + num) & m.Groups(5).Value & m.Groups(6).Value)
                                                                   End Function)
            If grown <> CStr(cell.Formula) Then cell.Formula = grown
        Next
    End Sub

    Private Function LinesOf(ByVal sh As Excel.Worksheet, ByVal byRow As Boolean, ByVal first As Integer, ByVal last As Integer) As Excel.Range
        If byRow Then Return sh.Range(sh.Cells(first, 1), sh.Cells(last, 1)).EntireRow
        Return sh.Range(sh.Cells(1, first), sh.Cells(1, last)).EntireColumn
    End Function

    ''' <summary>
    ''' Ends a run of inserts: the cell that was active before it is selected again.
    ''' </summary>
    Public Sub AfterInsertRow()
        If _insertStartCell = "" Then Exit Sub
        SetRangeFocus(_insertStartCell)
        _insertStartCell = ""
    End Sub
#End Region

#Region "单元格值与格式"
    ''' <summary>
    ''' Writes one cell, as SetRngVal_n_ writes a range.
    ''' </summary>
    Public Sub setRngVal_1(ByVal va As Object, ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByVal bt As Integer,
                           Optional ByVal CacheVOnFormuCell As Boolean = False, Optional ByVal setFormula As Boolean = False,
                           Optional ByVal doLock As Boolean = False, Optional ByVal nullLock As Boolean = False, Optional ByVal unLock As Boolean = False)
        SetRangeValue(va, sheetId, r1, c1, bt, CacheVOnFormuCell, setFormula, doLock, nullLock, unLock)
    End Sub

    ''' <summary>
    ''' Reads the fields of a simple table, as getData_rc and getData_x read row and cross tables.
    ''' </summary>
    Public Function getData_1(ByVal t As String, ByRef d As String) As Boolean
        Return GetSheetData(t, d)
    End Function

    Private Function RangeOf(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal r2 As Integer, ByVal c1 As Integer, ByVal c2 As Integer, ByVal isSingleCell As Boolean) As Excel.Range
        Dim sh As Excel.Worksheet = ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(sheetId)
        If isSingleCell Then Return CType(sh.Cells(r1, c1), Excel.Range).MergeArea
        Return sh.Range(sh.Cells(r1, c1), sh.Cells(r2, c2))
    End Function

    Public Sub SetRngLocked(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal r2 As Integer, ByVal c1 As Integer, ByVal c2 As Integer,
                            ByVal locked As Boolean, ByVal isSingleCell As Boolean,
                            Optional ByVal setPromptStyleType As CESEnum_SetPromptStyleType = CESEnum_SetPromptStyleType.ByLockChange) Implements IOperator.SetRngLocked
        SetelLocked(RangeOf(sheetId, r1, r2, c1, c2, isSingleCell), False, locked, setPromptStyleType)
    End Sub

    ''' <summary>
    ''' Locks or unlocks rng (the merge area of its first cell when isSingleCell) and gives it the work
    ''' section style of editable or locked cells: always, only when the lock changed, or never.
    ''' </summary>
    Private Sub SetelLocked(ByVal rg As Excel.Range, ByVal isSingleCell As Boolean, ByVal locked As Boolean, ByVal promptStyle As CESEnum_SetPromptStyleType)
        If isSingleCell Then rg = CType(rg.Cells(1, 1), Excel.Range).MergeArea
        Dim changed As Boolean = IsDBNull(rg.Locked) OrElse CBool(rg.Locked) <> locked
        If changed Then rg.Locked = locked
        If promptStyle = CESEnum_SetPromptStyleType.Always OrElse (promptStyle = CESEnum_SetPromptStyleType.ByLockChange AndAlso changed) Then
            SetWorkSectionPromptStyle(rg, Not locked)
        End If
    End Sub

    Private Sub UnlockRange(ByVal rng As Excel.Range, ByVal isSingleCell As Boolean, ByVal locked As Boolean, ByVal promptStyle As CESEnum_SetPromptStyleType)
        SetelLocked(rng, isSingleCell, locked, promptStyle)
    End Sub

    Private Sub setRangeColor(ByVal rng As Excel.Range, ByVal isSingleCell As Boolean, ByVal locked As Boolean, ByVal promptStyle As CESEnum_SetPromptStyleType)
        SetelLocked(rng, isSingleCell, locked, promptStyle)
    End Sub

    ''' <summary>
    ''' Gives rng the home's work section style (LoadCellStyles) of editable cells when isEnable, or of
    ''' locked cells; the fill and borders of the other style are taken away.
    ''' </summary>
    Public Sub SetWorkSectionPromptStyle(ByVal rng As Excel.Range, ByVal isEnable As Boolean) Implements IOperator.SetWorkSectionPromptStyle
        Dim target As String = If(isEnable, _cellStyles.Key, _cellStyles.Text)
        Dim other As String = If(isEnable, _cellStyles.Text, _cellStyles.Key)
        If String.IsNullOrEmpty(target) AndAlso String.IsNullOrEmpty(other) Then Exit Sub
        ApplyCellStyle(rng, other, False)
        ApplyCellStyle(rng, target, True)
    End Sub

    ''' <summary>
    ''' Applies (or, with apply False, takes away) a cellstyle element: its border lines and colours and
    ''' its fill colour.
    ''' </summary>
    Private Sub ApplyCellStyle(ByVal rng As Excel.Range, ByVal styleXml As String, ByVal apply As Boolean)
        If String.IsNullOrEmpty(styleXml) Then Exit Sub
        Dim doc As New XmlDocument With {.XmlResolver = Nothing}
        doc.LoadXml(styleXml)
        Dim edges() As Excel.XlBordersIndex = {Excel.XlBordersIndex.xlEdgeTop, Excel.XlBordersIndex.xlEdgeRight, Excel.XlBordersIndex.xlEdgeBottom, Excel.XlBordersIndex.xlEdgeLeft}
        Dim i As Integer = 0
        For Each b As Xml.XmlElement In doc.SelectNodes("//border")
            Dim edge As Excel.XlBordersIndex = edges(i Mod 4)
            If b.GetAttribute("position") <> "" Then edge = edges(Array.IndexOf({"Top", "Right", "Bottom", "Left"}, b.GetAttribute("position")))
            With rng.Borders(edge)
                If Not apply Then
                    .LineStyle = Excel.XlLineStyle.xlLineStyleNone
                Else
                    If b.GetAttribute("linestyle") <> "" Then .LineStyle = CInt(b.GetAttribute("linestyle"))
                    If b.GetAttribute("weight") <> "" Then .Weight = CInt(b.GetAttribute("weight"))
                    If b.GetAttribute("color") <> "" Then .Color = CDbl(b.GetAttribute("color"))
                End If
            End With
            i += 1
        Next
        Dim fill As Xml.XmlElement = doc.SelectSingleNode("//fill")
        If fill IsNot Nothing Then
            If apply Then rng.Interior.Color = CDbl(fill.GetAttribute("color")) Else rng.Interior.ColorIndex = Excel.Constants.xlNone
        End If
    End Sub

    ''' <summary>
    ''' Hides the values of the range (a hidden field, or one shown by form controls) and locks it
    ''' unless ignoreLock.
    ''' </summary>
    Public Sub SetRngHidden(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal r2 As Integer, ByVal c1 As Integer, ByVal c2 As Integer,
                            ByVal isSingleCell As Boolean, Optional ByVal ignoreLock As Boolean = False) Implements IOperator.SetRngHidden
        Dim rng As Excel.Range = RangeOf(sheetId, r1, r2, c1, c2, isSingleCell)
        rng.NumberFormat = ";;;"
        rng.FormulaHidden = True
        If Not ignoreLock Then SetelLocked(rng, False, True, CESEnum_SetPromptStyleType.ByLockChange)
    End Sub

    ''' <summary>
    ''' The number format of a date and time field: date, time or both; DateOrTime keeps the template's.
    ''' </summary>
    Public Sub SetRngFormat(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal r2 As Integer, ByVal c1 As Integer, ByVal c2 As Integer, ByVal TimeFmt As CESEnum_TimeFmt) Implements IOperator.SetRngFormat
        Dim rng As Excel.Range = RangeOf(sheetId, r1, r2, c1, c2, False)
        Select Case TimeFmt
            Case CESEnum_TimeFmt.PureDate
                rng.NumberFormat = "yyyy-mm-dd"
            Case CESEnum_TimeFmt.PureTime
                rng.NumberFormat = "hh:mm:ss"
            Case CESEnum_TimeFmt.DateTime
                rng.NumberFormat = "yyyy-mm-dd hh:mm:ss"
        End Select
    End Sub

    ''' <summary>
    ''' A text field keeps what is typed as text.
    ''' </summary>
    Public Sub SetRngPattern(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer) Implements IOperator.SetRngPattern
        RangeOf(sheetId, r1, r2, c1, c2, False).NumberFormatLocal = "@"
    End Sub

    ''' <summary>
    ''' Names the range on its sheet ("_EST7" for a table, "_ESF12" for a field); chgUsedRange makes the
    ''' sheet's used range reach the range's last cell.
    ''' </summary>
    Public Sub setRngName(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer, ByVal Name As String,
                          Optional ByVal chgUsedRange As Boolean = False) Implements IOperator.setRngName
        Dim sh As Excel.Worksheet = ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(sheetId)
        Dim rng As Excel.Range = RangeOf(sheetId, r1, r2, c1, c2, False)
        sh.Names.Add(Name, "='" & sh.Name & "'!" & rng.Address)
        If chgUsedRange Then
            With CType(sh.Cells(r2, c2), Excel.Range)
                .NumberFormat = .NumberFormat
            End With
        End If
    End Sub
#End Region

#Region "下拉列表"
    ''' <summary>
    ''' Binds the list nameOnSheet ("=_lst_..." from dd_create, or the items themselves) to the range.
    ''' A list that cannot be edited refuses other values; on opening a case (CallOnOpenCase) a value
    ''' not in such a list is cleared, and bClear tells so.
    ''' </summary>
    Public Sub dd_bind(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal r2 As Integer, ByVal c1 As Integer, ByVal c2 As Integer,
                       ByVal nameOnSheet As String, ByVal canEdit As Boolean, ByVal isSingleCell As Boolean,
                       Optional ByVal CallOnOpenCase As Boolean = True, Optional ByRef bClear As Boolean = False,
                       Optional ByVal withLink As Boolean = False, Optional ByVal IgnoreBlank As Boolean = True) Implements IOperator.dd_bind
        bClear = False
        If String.IsNullOrEmpty(nameOnSheet) Then Exit Sub
        Dim sh As Excel.Worksheet = ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(sheetId)
        Dim rng As Excel.Range = RangeOf(sheetId, r1, r2, c1, c2, isSingleCell)
        With rng.Validation
            .Delete()
            .Add(Excel.XlDVType.xlValidateList, If(canEdit, Excel.XlDVAlertStyle.xlValidAlertInformation, Excel.XlDVAlertStyle.xlValidAlertStop), Excel.XlFormatConditionOperator.xlBetween, nameOnSheet)
            .IgnoreBlank = IgnoreBlank
            .InCellDropdown = True
        End With
        If canEdit OrElse Not CallOnOpenCase Then Exit Sub

        Dim items As New List(Of String)
        If nameOnSheet.StartsWith("=") Then
            For Each c As Excel.Range In ExcelHost.ExcelApplication.ActiveWorkbook.Names.Item(nameOnSheet.Substring(1)).RefersToRange
                items.Add(CStr(c.Value2).TrimStart("'"c))
            Next
        Else
            items.AddRange(nameOnSheet.TrimStart("'"c).Split(","c))
        End If
        For Each c As Excel.Range In rng
            Dim v As String = CStr(c.Value2)
            If v <> "" AndAlso Not items.Contains(v) AndAlso c.Row = c.MergeArea.Row AndAlso c.Column = c.MergeArea.Column Then
                c.MergeArea.ClearContents()
                If withLink Then AddHyperlink(sh, c, "", "", False, False)
                bClear = True
            End If
        Next
    End Sub
#End Region

#Region "链接"
    ''' <summary>
    ''' Gives the cell (or r,c to r2,c2) a hyperlink showing display. The address is path when linkFile,
    ''' otherwise empty: the add-in opens the cell's link itself. notSetStyle keeps the cell's style for
    ''' the caller to set; otherwise the link keeps the cell's alignment and font and, unless
    ''' setPromptStyleType is No, the work section style.
    ''' </summary>
    Public Function AddLink(ByVal shIdx As Integer, ByVal r As Integer, ByVal c As Integer, Optional ByVal path As String = "",
                            Optional ByVal display As String = "", Optional ByVal linkFile As Boolean = False,
                            Optional ByVal notSetStyle As Boolean = False, Optional ByVal r2 As Integer = 0, Optional ByVal c2 As Integer = 0,
                            Optional ByVal setPromptStyleType As CESEnum_SetPromptStyleType = CESEnum_SetPromptStyleType.ByLockChange) As Boolean Implements IOperator.AddLink
        Try
            Dim sh As Excel.Worksheet = ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(shIdx)
            Dim rng As Excel.Range
            If r2 > 0 AndAlso c2 > 0 Then
                rng = sh.Range(sh.Cells(r, c), sh.Cells(r2, c2))
            Else
                rng = CType(CType(sh.Cells(r, c), Excel.Range).MergeArea.Cells(1, 1), Excel.Range)
            End If
            AddHyperlink(sh, rng, path, display, linkFile, notSetStyle)
            If setPromptStyleType <> CESEnum_SetPromptStyleType.No Then
                SetWorkSectionPromptStyle(rng, Not IsDBNull(rng.Locked) AndAlso Not CBool(rng.Locked))
            End If
            Return True
        Catch ex As Exception
            WriteLog(ex, "AddLink")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Clears a link cell's value; it keeps an empty link, by which the add-in opens it.
    ''' </summary>
    Private Sub deleteLink(ByVal mergeArea As Excel.Range)
        mergeArea.ClearContents()
        AddHyperlink(mergeArea.Worksheet, mergeArea.Cells(1, 1), "", "", False, False)
    End Sub
#End Region

#Region "图片"
    ''' <summary>
    ''' Places the picture file on the cell, fitted inside its merge area, and writes the picture's name
    ''' into the cell: a name of the add-in's own, not Excel's "Picture n", which deletePics leaves to the
    ''' person who placed it. w and h give its size in pixels. doUnlock lets the user select it on a protected
    ''' sheet; a signature stays locked.
    ''' </summary>
    Public Function AddPicture(ByVal shIdx As Integer, ByVal r As Integer, ByVal c As Integer, ByVal path As String, ByRef picName As String,
                               Optional ByVal visible As Boolean = True, Optional ByVal isBarcode As Boolean = False,
                               Optional ByVal fld2dBarcodeType As Integer = 0, Optional ByVal doUnlock As Boolean = True,
                               Optional ByRef w As Integer = 0, Optional ByRef h As Integer = 0) As Boolean Implements IOperator.AddPicture
        Try
            If Not File.Exists(path) Then Return False
            Dim sh As Excel.Worksheet = ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(shIdx)
            Dim cell As Excel.Range = CType(CType(sh.Cells(r, c), Excel.Range).MergeArea.Cells(1, 1), Excel.Range)
            Dim shp As Excel.Shape = sh.Shapes.AddPicture(path, MsoTriState.msoFalse, MsoTriState.msoTrue, CSng(cell.Left), CSng(cell.Top), -1, -1)
            ResizeShape(shp)
            shp.Locked = Not doUnlock
            shp.Visible = If(visible, MsoTriState.msoTrue, MsoTriState.msoFalse)
            shp.Name = "ESPic " & shp.ID
            picName = shp.Name
            cell.Value2 = picName
            w = CInt(shp.Width / DefaultRatio)
            h = CInt(shp.Height / DefaultRatio)
            Return True
        Catch ex As Exception
            WriteLog(ex, "AddPicture")
            Return False
        End Try
    End Function

    Public Function ActiveCellHasPic() As Boolean Implements IOperator.ActiveCellHasPic
        Dim cell As Excel.Range = CType(ExcelHost.ExcelApplication.ActiveCell.MergeArea.Cells(1, 1), Excel.Range)
        For Each shp As Excel.Shape In CType(ExcelHost.ExcelApplication.ActiveSheet, Excel.Worksheet).Shapes
            If (shp.Type = MsoShapeType.msoPicture OrElse shp.Type = MsoShapeType.msoLinkedPicture) AndAlso
               CType(shp.TopLeftCell.MergeArea.Cells(1, 1), Excel.Range).Address = cell.Address Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Saves the picture on the clipboard to a file, for the active cell.
    ''' </summary>
    Public Function PastePicFromClipboard(ByRef filePath As String, ByRef RowNum As Integer, ByRef ColNum As Integer, ByRef PicIndex As Integer) As Boolean
        Dim img As Image = System.Windows.Forms.Clipboard.GetImage()
        If img Is Nothing Then Return False
        filePath = System.IO.Path.Combine(System.IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".png")
        img.Save(filePath, System.Drawing.Imaging.ImageFormat.Png)
        Return True
    End Function

    ''' <summary>
    ''' The MD5 of a picture file, which a recalculated picture cell holds; "" when there is no file.
    ''' </summary>
    Public Function GetFileHashCode(ByVal filePath As String) As Object
        If String.IsNullOrEmpty(filePath) OrElse Not File.Exists(filePath) Then Return ""
        Using md5 = System.Security.Cryptography.MD5.Create(), fs As FileStream = File.OpenRead(filePath)
            Return BitConverter.ToString(md5.ComputeHash(fs)).Replace("-", "")
        End Using
    End Function

    ''' <summary>
    ''' The size in pixels of a barcode picture for the cell: its merge area less the margin AddPicture
    ''' leaves round a picture.
    ''' </summary>
    Public Sub GetCellSizeForBarCode(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByRef width As Integer, ByRef height As Integer) Implements IOperator.GetCellSizeForBarCode
        GetCellSize(sheetId, r1, c1, width, height)
        Dim margin As Integer = CInt(2 * If(UseWideMargin, 8, 5) / DefaultRatio)
        width = Math.Max(1, width - margin)
        height = Math.Max(1, height - margin)
    End Sub
#End Region

#Region "填写提示"
    ''' <summary>
    ''' Shows the fill prompts cached by CacheStyleOfFillPromptCellOnFld in the range (one cell when r2 or
    ''' c2 is 0) of the active book: an empty cell shows its prompt in italic grey, a filled one gets its
    ''' font back. clear takes the prompts away.
    ''' </summary>
    Public Sub SetStyleOfFillPromptCell(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer, ByVal clear As Boolean)
        If r2 <= 0 Then r2 = r1
        If c2 <= 0 Then c2 = c1
        ForEachPromptCell(Function(sh, r, c) sh = sheetId AndAlso r >= r1 AndAlso r <= r2 AndAlso c >= c1 AndAlso c <= c2, clear)
    End Sub

    Public Sub SetStyleOfFillPromptCell_All()
        ForEachPromptCell(Function(sh, r, c) True, False)
    End Sub

    ''' <summary>
    ''' Takes every fill prompt away, so the book is saved or read without them.
    ''' </summary>
    Public Sub ClearStyleOfFillPromptCell_All()
        ForEachPromptCell(Function(sh, r, c) True, True)
    End Sub

    Private Sub ForEachPromptCell(ByVal inScope As Func(Of Integer, Integer, Integer, Boolean), ByVal clear As Boolean)
        If _controlRegistry.Count = 0 OrElse ExcelHost.ExcelApplication.ActiveWorkbook Is Nothing Then Exit Sub
        Dim book As Excel.Workbook = ExcelHost.ExcelApplication.ActiveWorkbook
        Dim eventsOff As Boolean = EnableEvent(False)
        Try
            For Each kvp As KeyValuePair(Of String, Tuple(Of String, ControlInfo)) In _controlRegistry
                ' The key is "book-sheet-row-column"; the book name may itself hold "-".
                Dim k() As String = kvp.Key.Split("-"c)
                Dim n As Integer = k.Length
                If String.Join("-", k, 0, n - 3) <> book.Name Then Continue For
                If Not inScope(CInt(k(n - 3)), CInt(k(n - 2)), CInt(k(n - 1))) Then Continue For
                Dim prompt As String = kvp.Value.Item1
                Dim cell As Excel.Range = CType(CType(book.Worksheets(CInt(k(n - 3))), Excel.Worksheet).Cells(CInt(k(n - 2)), CInt(k(n - 1))), Excel.Range).MergeArea
                Dim v As String = CStr(CType(cell.Cells(1, 1), Excel.Range).Value2)
                Dim shown As Boolean = (v = prompt AndAlso CBool(cell.Font.Italic))
                If clear OrElse (v <> "" AndAlso Not shown) Then
                    If shown Then cell.ClearContents()
                    cell.Font.Italic = kvp.Value.Item2.Previous
                    cell.Font.Color = kvp.Value.Item2.Current
                ElseIf v = "" Then
                    CType(cell.Cells(1, 1), Excel.Range).Value2 = prompt
                    cell.Font.Italic = True
                    cell.Font.Color = PromptColor
                End If
            Next
        Finally
            If eventsOff Then EnableEvent(True)
        End Try
    End Sub
#End Region

#Region "窗体定位"
    ''' <summary>
    ''' The top and left, in points, of the first cell the active window shows.
    ''' </summary>
    Private Sub getRangeRealLoc(ByVal rngCurr As Excel.Range, ByRef rTop As Double, ByRef rLeft As Double)
        Dim win As Excel.Window = ExcelHost.ExcelApplication.ActiveWindow
        Dim first As Excel.Range = CType(rngCurr.Worksheet.Cells(win.ScrollRow, win.ScrollColumn), Excel.Range)
        rTop = CDbl(first.Top)
        rLeft = CDbl(first.Left)
    End Sub

    ''' <summary>
    ''' For books filled from the right: the form goes to the screen point at the right edge of the active
    ''' cell, beside rngCurr.
    ''' </summary>
    Private Sub MoveFormToCellFromRight(ByVal rngCurr As Excel.Range, ByRef left As Double, ByRef top As Double, ByVal dpiX As Single, ByVal dpiY As Single)
        Dim rect As ExcelHost.CellRect = GetCellScreenBounds()
        left = rect.Right
        top = rect.Top
    End Sub
#End Region

#Region "单元格描述"
    ''' <summary>
    ''' The fields the selection can make as a row table, a column table and a cross table.
    ''' </summary>
    Private Sub GetSimpleCellSpec(ByVal sh As Excel.Worksheet, ByVal rg As Excel.Range, ByVal bkeNode As Xml.XmlElement)
        AppendRowFields(sh, rg, bkeNode)
        AppendColumnFields(sh, rg, bkeNode)
        AppendCrossRange(sh, rg, bkeNode)
    End Sub

    ''' <summary>
    ''' The template's tables (_EST names) and fields (_ESF names) that the selection touches.
    ''' </summary>
    Private Sub GetTemplateCellSpec(ByVal sh As Excel.Worksheet, ByVal rg As Excel.Range, ByVal bkeNode As Xml.XmlElement)
        Dim tmpNode As Xml.XmlElement = _xmlDocument.CreateElement("tmp")
        bkeNode.AppendChild(tmpNode)
        For Each nm As Excel.Name In sh.Names
            Dim p As Integer = InStrRev(nm.Name, "!_ES")
            If p = 0 OrElse Right(CStr(nm.RefersTo), 5) = "#REF!" Then Continue For
            Dim target As Excel.Range = nm.RefersToRange
            If target.Row > rg.Row + rg.Rows.Count - 1 OrElse rg.Row > target.Row + target.Rows.Count - 1 OrElse
               target.Column > rg.Column + rg.Columns.Count - 1 OrElse rg.Column > target.Column + target.Columns.Count - 1 Then Continue For
            Dim e As Xml.XmlElement = _xmlDocument.CreateElement(If(Mid(nm.Name, p + 4, 1) = "T", "t", "f"))
            e.SetAttribute("id", Mid(nm.Name, p + 5))
            e.SetAttribute("rng", Replace(target.Address, "$", ""))
            tmpNode.AppendChild(e)
        Next
    End Sub

    ''' <summary>
    ''' The lock, hidden, number format and merge of the selection's first cell.
    ''' </summary>
    Private Sub GetPropCellSpec(ByVal sh As Excel.Worksheet, ByVal rg As Excel.Range, ByVal bkeNode As Xml.XmlElement)
        Dim cell As Excel.Range = CType(rg.Cells(1, 1), Excel.Range)
        Dim propNode As Xml.XmlElement = _xmlDocument.CreateElement("prop")
        propNode.SetAttribute("locked", If(CBool(cell.Locked), "1", "0"))
        propNode.SetAttribute("hidden", If(CBool(cell.FormulaHidden), "1", "0"))
        propNode.SetAttribute("nf", CStr(cell.NumberFormat))
        propNode.SetAttribute("merge", Replace(cell.MergeArea.Address, "$", ""))
        bkeNode.AppendChild(propNode)
    End Sub

    ''' <summary>
    ''' The formulas in the selection, one element a cell.
    ''' </summary>
    Private Sub GetFormulaCellSpec(ByVal sh As Excel.Worksheet, ByVal rg As Excel.Range, ByVal bkeNode As Xml.XmlElement)
        Dim fmlNode As Xml.XmlElement = _xmlDocument.CreateElement("fmls")
        bkeNode.AppendChild(fmlNode)
        Dim cells As Excel.Range = GetSpecialCells(rg, Excel.XlCellType.xlCellTypeFormulas)
        If cells Is Nothing Then Exit Sub
        For Each c As Excel.Range In cells
            Dim e As Xml.XmlElement = _xmlDocument.CreateElement("fm")
            e.SetAttribute("rng", Replace(c.Address, "$", ""))
            e.SetAttribute("f", CStr(c.Formula))
            fmlNode.AppendChild(e)
        Next
    End Sub

    ''' <summary>
    ''' The level-th non-empty text above the cell in its column (1 the nearest): a row field's heading.
    ''' </summary>
    Private Function RowFieldHeading(ByVal sheet As Excel.Worksheet, ByVal Row As Integer, ByVal Column As Integer, ByVal level As Integer) As Object
        Return HeadingText(sheet, Row, Column, level, -1, 0)
    End Function

    ''' <summary>
    ''' The level-th non-empty text left of the cell in its row: a column field's heading.
    ''' </summary>
    Private Function ColumnFieldHeading(ByVal sheet As Excel.Worksheet, ByVal Row As Integer, ByVal Column As Integer, ByVal level As Integer) As Object
        Return HeadingText(sheet, Row, Column, level, 0, -1)
    End Function

    Private Function HeadingText(ByVal sheet As Excel.Worksheet, ByVal r As Integer, ByVal c As Integer, ByVal level As Integer, ByVal dr As Integer, ByVal dc As Integer) As String
        Dim found As Integer = 0
        Dim last As String = ""
        r += dr : c += dc
        Do While r >= 1 AndAlso c >= 1
            Dim cell As Excel.Range = CType(sheet.Cells(r, c), Excel.Range).MergeArea
            Dim text As String = CStr(CType(cell.Cells(1, 1), Excel.Range).Value2)
            If text <> "" AndAlso cell.Address <> last Then
                found += 1
                If found = level Then Return text
            End If
            last = cell.Address
            r += dr : c += dc
        Loop
        Return ""
    End Function
#End Region

    ''' <summary>
    ''' Prints the active book, or its sheet sheetName, on printerName or the current printer.
    ''' </summary>
    Public Sub PrintBook(Optional ByVal sheetName As String = "", Optional ByVal printerName As String = "") Implements IOperator.PrintBook
        Dim book As Excel.Workbook = ExcelHost.ExcelApplication.ActiveWorkbook
        Dim target As Object = If(sheetName = "", CObj(book), book.Worksheets(sheetName))
        If printerName = "" Then
            target.PrintOut()
        Else
            target.PrintOut(ActivePrinter:=printerName)
        End If
    End Sub

End Class
