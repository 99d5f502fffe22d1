' Reads the print page setup of the visible worksheets into an XML string, and writes values or
' R1C1 formulas into cells of the active workbook, either one cell at a time or over a block taken
' from a two-dimensional table. The table is held in _cellValues: SetTableValsCache must store it
' before SetRngVal_n_ runs, and ClearTableValsCache drops it. A value aimed at a cell that already
' holds a formula can be recorded as a cache entry in _cellEntries instead of being written; the
' entry keeps the old value and the formatted new value. After the cells are written, locking and
' prompt-style helpers are applied.
Imports ClDeclare
Imports CLDBCommon
Imports ESCore3
Imports ESDm
Imports ESFpCore
Imports ESFpCore_x64
Imports ICSharpCode.SharpZipLib.Zip
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports SpireHelper
Imports System.Runtime.InteropServices
Imports System.Xml

Partial Public Class xlOperator
    Inherits StandardOleMarshalObject
    Implements IOperator

    ''' <summary>
    ''' 获取Excel工作表的一些基本的页设置信息，如页边距、纸张
    ''' 空表示没有有效设置
    ''' </summary>
    Public Function Print_GetPageSetup() As String Implements IOperator.Print_GetPageSetup
        ' Holds each property in turn as text; numeric fallback values are converted to strings
        ' when assigned.
        Dim r As String

        Dim ael, se As System.Xml.XmlElement

        ' Root element PageSetups gets one "sheet" child per visible worksheet; its attribute i is
        ' the sheet index, so hidden sheets leave gaps in the numbering.
        Dim s As System.Xml.XmlElement = _xmlDocument.CreateElement("PageSetups")
        For Each os As Microsoft.Office.Interop.Excel.Worksheet In CType(ExcelHost.ExcelApplication, Microsoft.Office.Interop.Excel.Application).Worksheets
            If os.Visible = Microsoft.Office.Interop.Excel.XlSheetVisibility.xlSheetVisible Then
                se = _xmlDocument.CreateElement("sheet")
                se.SetAttribute("i", os.Index)
                s.AppendChild(se)

                With os.PageSetup
                    ael = _xmlDocument.CreateElement("PrintArea")
                    se.AppendChild(ael)
                    ' Each property is read in its own Try, so a failing read only replaces that
                    ' one value with a default and the remaining properties are still recorded.
                    Try
                        r = .PrintArea
                    Catch eR As Exception
                        r = ""
                    End Try
                    ael.SetAttribute("v", r)
                    ael = _xmlDocument.CreateElement("Margin")
                    se.AppendChild(ael)
                    Try
                        ' Margins are in points, joined as "left|top|right|bottom"; if any read
                        ' fails, all four become 0.
                        r = .LeftMargin & "|" & .TopMargin & "|" & .RightMargin & "|" & .BottomMargin
                    Catch eR As Exception
                        r = "0|0|0|0"
                    End Try
                    ael.SetAttribute("v", r)
                    ael = _xmlDocument.CreateElement("Orientation")
                    se.AppendChild(ael)
                    Try
                        r = .Orientation
                    Catch eR As Exception
                        ' 1 is xlPortrait.
                        r = 1
                    End Try
                    ael.SetAttribute("v", r)
                    ael = _xmlDocument.CreateElement("Zoom")
                    se.AppendChild(ael)
                    Try
                        ' Excel returns False for Zoom when fit-to-pages scaling is used; that
                        ' case is stored as 0, so 0 means no percentage zoom applies.
                        r = .Zoom
                        If r = "False" Then r = 0
                    Catch eR As Exception
                        r = 100
                    End Try
                    ael.SetAttribute("v", r)
                    ael = _xmlDocument.CreateElement("FitToPagesWide")
                    se.AppendChild(ael)
                    Try
                        ' FitToPagesWide may be the Boolean False (no limit across) or a page
                        ' count; a Boolean is encoded as "1" or "0", otherwise the count is stored
                        ' as it is.
                        If TypeOf .FitToPagesWide Is Boolean Then
                            r = IIf(CType(.FitToPagesWide, Boolean), "1", "0")
                        Else
                            r = .FitToPagesWide
                        End If
                    Catch eR As Exception
                        r = 1
                    End Try
                    ael.SetAttribute("v", r)
                    ael = _xmlDocument.CreateElement("FitToPagesTall")
                    se.AppendChild(ael)
                    Try
                        ' Same encoding as FitToPagesWide, applied to the page count down.
                        If TypeOf .FitToPagesTall Is Boolean Then
                            r = IIf(CType(.FitToPagesTall, Boolean), "1", "0")
                        Else
                            r = .FitToPagesTall
                        End If
                    Catch eR As Exception
                        r = 1
                    End Try
                    ael.SetAttribute("v", r)

                    ael = _xmlDocument.CreateElement("PaperSize")
                    se.AppendChild(ael)
                    Try
                        r = .PaperSize
                    Catch eR As Exception
                        ' 9 is xlPaperA4.
                        r = 9
                    End Try
                    ael.SetAttribute("v", r)

                    ael = _xmlDocument.CreateElement("IgnoreColor")
                    se.AppendChild(ael)
                    Try
                        ' BlackAndWhite printing is reported as IgnoreColor 1, colour printing as
                        ' 0.
                        r = IIf(.BlackAndWhite, 1, 0)
                    Catch eR As Exception
                        r = 1
                    End Try
                    ael.SetAttribute("v", r)
                End With
            End If
        Next

        ' An empty string tells the caller that no visible sheet was found.
        If s.HasChildNodes Then
            Print_GetPageSetup = s.OuterXml
        Else
            Print_GetPageSetup = ""
        End If
    End Function
    ''' <summary>
    ''' Resolves an address on the active sheet into 1-based corner coordinates; for example "B2:D5"
    ''' gives r1=2, c1=2, r2=2+4-1=5, c2=2+3-1=4.
    ''' </summary>
    Public Sub rngBound(rng As String, ByRef r1 As Integer, ByRef c1 As Integer, ByRef r2 As Integer, ByRef c2 As Integer) Implements IOperator.rngBound
        Dim s As Microsoft.Office.Interop.Excel.Worksheet
        s = CType(ExcelHost.ExcelApplication.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet)

        Dim rg As Microsoft.Office.Interop.Excel.Range
        rg = s.Range(rng)

        With rg

            r1 = .Row
            c1 = .Column

            r2 = r1 + .Rows.Count - 1
            c2 = c1 + .Columns.Count - 1

        End With
    End Sub
    '默认不缓存含公式单元格的值
    Public Sub SetRangeValue(va As Object, sheetId As Integer, r1 As Integer, c1 As Integer, bt As Integer, Optional CacheVOnFormuCell As Boolean = False, Optional setFormula As Boolean = False, Optional doLock As Boolean = False, Optional nullLock As Boolean = False, Optional unLock As Boolean = False) Implements IOperator.SetRangeValue
        Dim s As Microsoft.Office.Interop.Excel.Worksheet


        ' sheetId indexes the Worksheets collection of the active workbook.
        s = CType(ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(sheetId), Microsoft.Office.Interop.Excel.Worksheet)

        Dim rg As Microsoft.Office.Interop.Excel.Range
        rg = CType(s.Cells(r1, c1), Microsoft.Office.Interop.Excel.Range)

        ' In a merged cell only the top-left cell holds the value, so writes, caching and locking
        ' all go to that anchor.
        If Not IsDBNull(rg.MergeCells) AndAlso CBool(rg.MergeCells) Then rg = rg.MergeArea.Cells(1, 1)

        If Not setFormula Then
            ' For a cell that already has a formula, either its incoming value is cached (using
            ' the anchor's coordinates) or the cell is left alone when TmpPropLockFormula is set;
            ' in both cases the method returns early and the Este lock below is skipped. Otherwise
            ' the formula is overwritten.
            If Not IsDBNull(rg.HasFormula) AndAlso CBool(rg.HasFormula) Then
                If CacheVOnFormuCell Then
                    AddCacheEntry(va, sheetId, rg.Row, rg.Column, bt)
                    Return
                ElseIf CustomUIState.TmpPropLockFormula Then
                    Return
                End If
            End If
        End If

        If setFormula Then
            '避免 设置日期时，值变为日期值而非公式
            If CStr(rg.NumberFormat) = "@" Then
                ' A text-formatted ("@") cell would keep the formula as literal text, so it is
                ' switched to the locale's General format name first.
                rg.NumberFormatLocal = ExcelHost.ExcelApplication.International(Microsoft.Office.Interop.Excel.XlApplicationInternational.xlGeneralFormatName)
            End If
            rg.FormulaR1C1 = va
        Else
            ' FormatCellValue may prefix an apostrophe so that Edit and Memo text is not converted
            ' by Excel.
            rg.Value2 = FormatCellValue(va, bt)
            SetStyleOfFillPromptCell(sheetId, r1, c1, 0, 0, False)

            ' For types other than Este, unLock takes precedence over doLock; doLock locks only
            ' non-empty values unless nullLock also locks empty ones.
            If bt <> ESFpCore_x64.CESEnum_EsApp.CES_Este Then
                If unLock Then
                    SetelLocked(rg, True, False, CESEnum_SetPromptStyleType.ByLockChange)
                ElseIf doLock Then
                    If nullLock OrElse Not String.IsNullOrEmpty(va) Then
                        SetelLocked(rg, True, True, CESEnum_SetPromptStyleType.ByLockChange)
                    End If
                End If
            End If

        End If

        ' Este cells get this lock call on every path that reaches here, whether a value or a
        ' formula was written.
        If bt = ESFpCore_x64.CESEnum_EsApp.CES_Este Then
            SetelLocked(rg, True, False, CESEnum_SetPromptStyleType.No)
        End If
    End Sub
    ''' <summary>
    ''' For Edit and Memo, a value that looks numeric or like a date, or that starts with "=", is
    ''' returned with a leading apostrophe, so "00123" becomes "'00123" and keeps its zeros, and
    ''' "=A1" stays text. For Date, a date earlier than 1 March 1900 is replaced by ToExcelSerial of
    ''' its text. All other values pass through unchanged.
    ''' </summary>
    Private Function FormatCellValue(ByVal b As Object, ByVal c As Integer) As Object
        'Excel必须把数字、OLE日期值当字符串才不会再转型
        If (c = ESFpCore_x64.CESEnum_EsApp.CES_Edit Or c = ESFpCore_x64.CESEnum_EsApp.CES_Memo) Then
            If IsNumeric(b) OrElse ExcelFileUtils.IsDateValue(b) Then
                If Not b Is Nothing Then
                    Return "'" & b
                End If
            End If
        End If
        If (c = ESFpCore_x64.CESEnum_EsApp.CES_Edit Or c = ESFpCore_x64.CESEnum_EsApp.CES_Memo) And Microsoft.VisualBasic.Len(b) > 0 Then
            If Microsoft.VisualBasic.Left(b, 1) = "=" Then
                Return "'" & b
            Else
                Return b
            End If
        Else
            If c = ESFpCore_x64.CESEnum_EsApp.CES_Date AndAlso Not b Is Nothing AndAlso ExcelFileUtils.IsDateValue(b) AndAlso b < #3/1/1900# Then b = ExcelFileUtils.ToExcelSerial(CStr(b))

            Return b
        End If
    End Function
    ''' <summary>
    ''' Stores the table used by SetRngVal_n_. The first index selects a row of the table: row
    ''' idxOnVals holds the values, and in matched mode rows 0 and 1 hold positions. The second
    ''' index runs over the entries.
    ''' </summary>
    Public Sub SetTableValsCache(ByVal val As Object(,))
        _cellValues = val
    End Sub
    Public Sub ClearTableValsCache()
        If _cellValues Is Nothing Then Exit Sub
        _cellValues = Nothing
    End Sub
    '区域 先使用FormulaR1C1设置内容，再设置默认样式
    Public Sub SetRngVal_n_(sheetId As Integer, r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer, idxOnVals As Integer, style As Integer, bt As Integer, matchSetV As Boolean, Optional strFldLen As Integer = 0, Optional CacheVOnFormuCell As Boolean = False, Optional setFormula As Boolean = False, Optional doLock As Boolean = False, Optional startRn As Integer = 1, Optional startCn As Integer = 1, Optional fldCanEdit As Boolean = True, Optional nullLock As Boolean = False, Optional unLock As Boolean = False, Optional setFormulaVal As Boolean = False) Implements IOperator.SetRngVal_n_
        ' Without a table set by SetTableValsCache the call does nothing.
        If _cellValues Is Nothing Then Exit Sub
        Dim sfb As Boolean
        Dim fb As Boolean
        Dim lb, cb As Boolean
        Dim rn, cn As Integer
        Dim tv As Object
        Dim ftv As Object

        Dim os As Microsoft.Office.Interop.Excel.Worksheet
        Dim rg As Microsoft.Office.Interop.Excel.Range
        Dim rgc As Microsoft.Office.Interop.Excel.Range
        Dim v As Object(,)
        Dim ln As Integer

        os = CType(ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(sheetId), Microsoft.Office.Interop.Excel.Worksheet)
        ' Removes an active filter so that cells hidden by it are written too; this also clears
        ' the user's filter.
        If os.FilterMode Then os.ShowAllData()

        rg = os.Range(os.Cells(r1, c1), os.Cells(r2, c2))

        ' Entries run from 0 to ln, so there are ln+1 values.
        ln = UBound(_cellValues, 2)

        ' In positional mode, formula cells are cached up front for the whole range; in matched
        ' mode the check happens per cell inside the loop.
        If CacheVOnFormuCell And Not matchSetV Then
            CacheFormulaCells(rg, _cellValues, idxOnVals, style, bt, sheetId)
        End If

        ' lb selects a bulk write: the block's R1C1 formulas are read once, changed in memory and
        ' written back once. Up to 21 entries (ln <= 20), and for Edit or long Memo (>2000) values
        ' when not setting formulas, cells are written one at a time instead.
        lb = True
        If ln <= 20 Then
            lb = False
        ElseIf Not setFormula Then
            If bt = ESFpCore_x64.CESEnum_EsApp.CES_Edit OrElse (bt = ESFpCore_x64.CESEnum_EsApp.CES_Memo AndAlso strFldLen > 2000) Then
                lb = False
            End If
        End If

        ' A one-cell range returns a scalar rather than an array, so it is wrapped in a 1-based
        ' 1x1 array to keep v(1,1) indexing uniform.
        Dim fv As Object = rg.FormulaR1C1
        If TypeOf fv Is Object(,) Then
            v = CType(fv, Object(,))
        Else
            v = CType(ArrayInstance.CreateWithBounds(1, 1, 1, 1), Object(,))
            v(1, 1) = fv
        End If

        If Not matchSetV Then
            If setFormula Then
                rg.NumberFormatLocal = ExcelHost.ExcelApplication.International(Microsoft.Office.Interop.Excel.XlApplicationInternational.xlGeneralFormatName)
            End If
        End If


        cn = 1
        rn = 1
        ' The first index of v and rg.Cells is the row offset, held in cn; the second is the
        ' column offset, held in rn. Style 2 therefore fills down the rows, and other styles fill
        ' across the columns.
        For i As Integer = 0 To ln
            cb = True
            fb = False
            tv = _cellValues(idxOnVals, i)

            If Not matchSetV Then
                If style = 2 Then
                    cn = i + 1
                Else
                    rn = i + 1
                End If
            Else
                ' Matched mode places each value by its position in table row 0 (and row 1),
                ' relative to startRn or startCn; for example startRn=5 and a position of 7 give
                ' offset 7-5+1=3, the third row of the range. The offsets must fall inside the
                ' range, or the indexing into v fails.
                If style = 2 Then
                    cn = CInt(_cellValues(0, i)) - startRn + 1
                ElseIf style = 3 Then
                    rn = CInt(_cellValues(0, i)) - startRn + 1
                Else
                    cn = CInt(_cellValues(0, i)) - startRn + 1
                    rn = CInt(_cellValues(1, i)) - startCn + 1
                End If
            End If


            If Not setFormula Then

                ' The formula text already read into v is checked for a leading "=" first, so
                ' HasFormula is queried on the cell only when that text suggests a formula.
                ftv = v(cn, rn)
                If Microsoft.VisualBasic.Len(ftv) > 0 AndAlso Microsoft.VisualBasic.Left(ftv, 1) = "=" Then
                    fb = CBool(If(Not IsDBNull(CType(rg.Cells(cn, rn), Microsoft.Office.Interop.Excel.Range).HasFormula) AndAlso CBool(CType(rg.Cells(cn, rn), Microsoft.Office.Interop.Excel.Range).HasFormula), 1, 0))
                End If
            End If

            ' In matched mode a formula cell's value is cached at its absolute sheet position, and
            ' both writing and locking are skipped for it.
            If CacheVOnFormuCell And matchSetV And fb Then
                AddCacheEntry(tv, sheetId, r1 + cn - 1, c1 + rn - 1, bt)
                Continue For
            End If

            ' A cell is written when formulas are being set, when it has no formula, or when
            ' setFormulaVal forces formula cells to be overwritten.
            If setFormula OrElse Not fb OrElse setFormulaVal Then
                If Not setFormula Then
                    If (bt = ESFpCore_x64.CESEnum_EsApp.CES_Edit OrElse bt = ESFpCore_x64.CESEnum_EsApp.CES_Memo) Then tv = FormatCellValue(tv, bt)

                End If


                ' In the bulk array, untouched elements keep their existing formula text, so
                ' writing the array back preserves them; sfb records that at least one element
                ' changed.
                If lb Then
                    sfb = True
                    v(cn, rn) = tv
                Else

                    rgc = CType(rg.Cells(cn, rn), Microsoft.Office.Interop.Excel.Range)
                    If setFormula Then
                        ' Resetting a text format is best effort: a failed read or write is
                        ' ignored and the formula is still assigned.
                        Try
                            If rgc.NumberFormatLocal = "@" Then
                                rgc.NumberFormatLocal = ExcelHost.ExcelApplication.International(Microsoft.Office.Interop.Excel.XlApplicationInternational.xlGeneralFormatName)
                            End If
                        Catch eR As Exception

                        End Try

                        rgc.FormulaR1C1 = tv
                    Else
                        rgc.Value2 = tv
                    End If
                End If
            End If

            ' Locking per cell happens only in matched mode; positional mode locks or unlocks the
            ' whole range after the loop.
            If Not doLock AndAlso Not unLock Then Continue For

            If matchSetV Then
                rgc = CType(rg.Cells(cn, rn), Microsoft.Office.Interop.Excel.Range)
                If doLock Then
                    If matchSetV Then
                        SetelLocked(rgc, True, True, CESEnum_SetPromptStyleType.ByLockChange)
                    End If
                End If
                If unLock Then
                    If matchSetV Then
                        SetelLocked(rgc, True, False, CESEnum_SetPromptStyleType.ByLockChange)
                    End If
                End If
            End If

        Next

        If lb Then
            If sfb Then
                ' A single assignment writes the whole changed block back.
                rg.FormulaR1C1 = v
            End If
        End If

        SetStyleOfFillPromptCell(sheetId, r1, c1, r2, c2, False)

        ' doLock takes precedence over unLock for the whole range.
        If doLock AndAlso Not matchSetV Then
            SetelLocked(rg, False, True, CESEnum_SetPromptStyleType.ByLockChange)
        ElseIf unLock And Not matchSetV Then
            SetelLocked(rg, False, False, CESEnum_SetPromptStyleType.ByLockChange)
        End If
    End Sub
    ''' <summary>
    ''' Caches the incoming values for formula cells in rg. For a merged area this is done only when
    ''' its top-left cell has a formula; otherwise GetSpecialCells selects the formula cells. The
    ''' table index is the 0-based row offset for style 2 and the column offset otherwise; for
    ''' example, a range starting at C5 with a formula in C8 under style 2 uses v(vsIdx, 3).
    ''' </summary>
    Private Sub CacheFormulaCells(ByRef rg As Microsoft.Office.Interop.Excel.Range, ByRef v As Object(,), vsIdx As Integer, ByVal s0 As Integer, ByVal dt As Integer, ByVal SheetId As Integer)
        Dim rf As Microsoft.Office.Interop.Excel.Range
        Dim r, c As Integer
        Dim av As Object
        Dim r0 As Integer
        Dim c0 As Integer
        rf = Nothing
        r0 = rg.Row
        c0 = rg.Column
        If IsMergedArea(rg) Then
            If Not IsDBNull(CType(rg.Cells(1, 1), Microsoft.Office.Interop.Excel.Range).HasFormula) AndAlso CBool(CType(rg.Cells(1, 1), Microsoft.Office.Interop.Excel.Range).HasFormula) Then rf = rg
        Else
            ' With On Error Resume Next, a failing GetSpecialCells leaves rf as Nothing and
            ' nothing is cached; later errors in this procedure are skipped as well.
            On Error Resume Next
            rf = GetSpecialCells(rg, Microsoft.Office.Interop.Excel.XlCellType.xlCellTypeFormulas)
        End If
        If Not rf Is Nothing Then
            If rf.Cells.Count > 0 Then
                For Each rge As Microsoft.Office.Interop.Excel.Range In rf
                    r = rge.Row - r0
                    c = rge.Column - c0
                    av = v(vsIdx, CInt(IIf(s0 = 2, r, c)))
                    AddCacheEntry(av, SheetId, rge.Row, rge.Column, dt)
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Empty values are never cached. The entry records the cell position, the old value, and the
    ''' new value as FormatCellValue would write it, and is appended to _cellEntries.
    ''' </summary>
    Private Sub AddCacheEntry(ByVal v As Object, ByVal SheetId As Integer, ByVal r As Integer, ByVal c As Integer, ByVal dt As Integer)
        If Microsoft.VisualBasic.Len(v) = 0 Then Exit Sub
        '数字0的设置不作缓存，避免用户在同一页面修改为Null，但是0与Null不等效的情况
        If dt = 1 AndAlso CStr(v) = "0" Then Exit Sub
        Dim ByM As ExcelHost.CacheEntry
        ByM.CellSheetId = SheetId
        ByM.CellRow = r
        ByM.CellCol = c
        ' Date-type values that parse as dates are stored as an OLE Automation double rather than
        ' as the original value.
        If dt = ESFpCore_x64.CESEnum_EsApp.CES_Date AndAlso Microsoft.VisualBasic.Len(v) > 0 AndAlso ExcelFileUtils.IsDateValue(v) Then
            'v有可能会是日期非近似样式的，而不是OLEDate值
            ByM.CellOldFormula = CDate(v).ToOADate
        Else
            ByM.CellOldFormula = v
        End If

        ByM.CellNewFormula = FormatCellValue(v, dt)
        _cellEntries.Add(ByM)
    End Sub



    ''' <summary>
    ''' True for an Edit value that is neither numeric nor a date, or a Date value that is not a
    ''' date.
    ''' </summary>
    Private Function IsPriType(v As Object, tp As Integer) As Boolean
        Return (tp = ESFpCore_x64.CESEnum_EsApp.CES_Edit AndAlso Not IsNumeric(v) AndAlso Not ExcelFileUtils.IsDateValue(v)) OrElse (tp = ESFpCore_x64.CESEnum_EsApp.CES_Date AndAlso Not ExcelFileUtils.IsDateValue(v))
    End Function
    Private Function CpvVal(v As Object, tp As Integer) As Object
        Return FormatCellValue(v, tp)
    End Function

    ''' <summary>
    ''' HasFormula gives DBNull for a multi-cell range that mixes formula and plain cells, so only a
    ''' range made entirely of formulas counts.
    ''' </summary>
    Private Function IsFmlCell(c As Microsoft.Office.Interop.Excel.Range) As Boolean
        Return Not IsDBNull(c.HasFormula) AndAlso CBool(c.HasFormula)
    End Function
    ''' <summary>
    ''' Returns the formula cells of f: for a merged area, the whole area when its top-left cell has
    ''' a formula, otherwise Nothing; for other ranges, GetSpecialCells is called without error
    ''' handling.
    ''' </summary>
    Private Function FmlParentRng(f As Microsoft.Office.Interop.Excel.Range) As Microsoft.Office.Interop.Excel.Range
        Dim rf As Microsoft.Office.Interop.Excel.Range
        If Not IsMergedArea(f) Then
            rf = GetSpecialCells(f, Microsoft.Office.Interop.Excel.XlCellType.xlCellTypeFormulas)
        Else
            rf = Nothing
            If Not IsDBNull(CType(f.Cells(1, 1), Microsoft.Office.Interop.Excel.Range).HasFormula) AndAlso _
                CBool(CType(f.Cells(1, 1), Microsoft.Office.Interop.Excel.Range).HasFormula) Then rf = f
        End If
        Return rf
    End Function

    ''' <summary>
    ''' Only the top-left cell is checked, and a Validation read that throws is reported as no
    ''' validation.
    ''' </summary>
    Private Function HasDataValidation(ByVal e As Microsoft.Office.Interop.Excel.Range) As Boolean
        Try
            HasDataValidation = CType(e.Cells(1, 1), Microsoft.Office.Interop.Excel.Range).Validation.Type <> 0
        Catch ex As Exception
            HasDataValidation = False
        End Try
    End Function
End Class
