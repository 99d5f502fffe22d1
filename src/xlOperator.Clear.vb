' Handles Excel-side clearing and inspection for the add-in's IOperator interface: circling
' invalid data, caching formula cells and writing them back, clearing values, dropdowns,
' hyperlinks and pictures, and reading cell values. Sheets are addressed by index in the active
' workbook, and ranges by row and column bounds. The formula cache in _cellEntries has to be
' created by CacheFormulaCell_init before CacheFormulaCell_InsertRow or CacheFormulaCell_show read
' its Count, and CacheFormulaCell_show resets it when done. GetSpecialCells wraps SpecialCells so
' that "no matching cells" comes back as Nothing rather than as an error.
Imports Microsoft.Office.Core
Imports ESCore3_x64
Imports System.Runtime.InteropServices
Imports ESDm_x64
Imports ClESNfs_x64
Imports Microsoft.Office.Interop

Partial Public Class xlOperator
    Inherits StandardOleMarshalObject
    Implements IOperator
#Region "CircleInvalid"
    ''' <summary>
    ''' 圈释无效数据，返回第一个含无效数据的工作表名
    ''' </summary>
    Public Function AddValidationCircles(ByRef sheetName As String) As Boolean Implements IOperator.AddValidationCircles
        ' The prompt-cell fill style is removed before circling and restored in Finally, even when
        ' an exception is swallowed; the result stays False if no invalid cell is found or an
        ' error occurs.
        Try
            Dim rng As Excel.Range
            ClearStyleOfFillPromptCell_All()
            sheetName = ""
            ' The first pass redraws the circles on every sheet, and the second pass looks for the
            ' first sheet that has a failing cell.
            For Each sht0 As Excel.Worksheet In ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets
                sht0.ClearCircles()
                sht0.CircleInvalid()
            Next
            For Each sht0 As Excel.Worksheet In ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets
                rng = Nothing
                rng = GetSpecialCells(sht0.UsedRange, Excel.XlCellType.xlCellTypeAllValidation)
                If Not rng Is Nothing Then
                    For Each c As Excel.Range In rng
                        ' Failing cells whose alert style is Information do not count, so a
                        ' workbook whose only failures are of that kind returns False with an
                        ' empty sheetName.
                        If c.Validation.Value = False AndAlso c.Validation.AlertStyle <> Excel.XlDVAlertStyle.xlValidAlertInformation Then
                            sheetName = sht0.Name
                            AddValidationCircles = True
                            Exit Function
                        End If
                    Next c
                End If
            Next
        Catch ex As Exception
        Finally
            SetStyleOfFillPromptCell_All()
        End Try
    End Function
    ''' <summary>
    ''' SpecialCells raises an error when no cell matches, and the catch turns that into Nothing.
    ''' Events are switched off for the call and switched back on only when EnableEvent(False)
    ''' returned True.
    ''' </summary>
    Private Function GetSpecialCells(ByRef rng As Excel.Range, cellType As Excel.XlCellType) As Excel.Range
        Dim eveFlag As Boolean = EnableEvent(False)
        Try
            GetSpecialCells = rng.SpecialCells(cellType)
        Catch ex As Exception
            GetSpecialCells = Nothing
        Finally
            If eveFlag Then EnableEvent(True)
        End Try
    End Function
#End Region

#Region "缓存公式"
    ''' <summary>
    ''' Replaces the cache with an empty Collection, and the other cache methods depend on this
    ''' having run.
    ''' </summary>
    Public Sub CacheFormulaCell_init() Implements IOperator.CacheFormulaCell_init
        _cellEntries = Nothing
        _cellEntries = New Collection
    End Sub
    ''' <summary>
    ''' Shifts cached cells on the given sheet that sit at or beyond base by num positions. For
    ''' example, with byRow, base 5 and num 2, an entry on row 7 moves to row 9 and one on row 4 is
    ''' unchanged. A base or num of zero or less does nothing.
    ''' </summary>
    Public Sub CacheFormulaCell_InsertRow(
              rcFlag As CESEnum_TabStyle,
              sheetId As Integer,
              base As Integer,
              num As Integer) Implements IOperator.CacheFormulaCell_InsertRow
        Try
            Dim cnt As Integer, cfc As ExcelHost.CacheEntry
            If _cellEntries.Count = 0 Then Exit Sub
            If base <= 0 Then Exit Sub
            If num <= 0 Then Exit Sub
            cnt = _cellEntries.Count
            For i As Integer = 1 To cnt
                cfc = _cellEntries(i)
                If cfc.CellSheetId = sheetId Then
                    If (rcFlag = CESEnum_TabStyle.byRow AndAlso cfc.CellRow >= base) OrElse
                      (rcFlag = CESEnum_TabStyle.byCol AndAlso cfc.CellCol >= base) Then
                        If rcFlag = CESEnum_TabStyle.byRow Then
                            cfc.CellRow += num
                        Else
                            cfc.CellCol += num
                        End If
                        ' The entry is removed and then re-added at 1-based position i so the
                        ' collection keeps its order; when i is past the new end, it is appended
                        ' instead.
                        _cellEntries.Remove(i)
                        If i > _cellEntries.Count Then
                            _cellEntries.Add(cfc)
                        Else
                            _cellEntries.Add(cfc, , i)
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            ExcelHost.ExceptionDeal(ex, "ESClient10 AddIn")
        End Try
    End Sub

    ''' <summary>
    ''' For each cached entry, the new formula is written only when the cell's current Value2 text
    ''' differs from the old value. A boolean cell is treated as unchanged when the old value is
    ''' numeric and converts to the same boolean, so a cell showing TRUE with old value 1 is
    ''' skipped.
    ''' </summary>
    Public Sub CacheFormulaCell_show() Implements IOperator.CacheFormulaCell_show
        If _cellEntries.Count = 0 Then Exit Sub
        Dim cnt As Integer = 0, oRng As Excel.Range, cfc As ExcelHost.CacheEntry
        Dim sht As Excel.Worksheet
        For Each cfc In _cellEntries
            cnt += 1
            sht = ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(cfc.CellSheetId)
            oRng = sht.Cells(cfc.CellRow, cfc.CellCol)
            If CStr(oRng.Value2) <> CStr(cfc.CellOldFormula) Then
                If LCase(CStr(oRng.Value2)) = "true" Or LCase(CStr(oRng.Value2)) = "false" Then
                    If (IsNumeric(cfc.CellOldFormula)) Then
                        If CBool(oRng.Value2) = CBool(cfc.CellOldFormula) Then
                            Continue For
                        End If
                    End If
                End If
                oRng.Value2 = cfc.CellNewFormula
            End If
        Next
        ' Reinitialising after the write-back means a second call finds an empty cache and returns
        ' at once.
        CacheFormulaCell_init()
    End Sub
#End Region
#Region "RangeHasFormula"
    Public Function CellHasFormula(sheetId As Integer, r1 As Integer, c1 As Integer) As Boolean Implements IOperator.CellHasFormula
        Dim sht As Excel.Worksheet = ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(sheetId)
        Dim oRng As Excel.Range = sht.Cells(r1, c1)
        CellHasFormula = oRng.HasFormula
    End Function
#End Region
#Region "清除下拉列表"
    ''' <summary>
    ''' Any error, such as a bad sheet index, is swallowed, leaving the validation in place.
    ''' </summary>
    Public Sub ClearRngDropDown(sheetId As Integer, r1 As Integer, r2 As Integer, c1 As Integer, c2 As Integer) Implements IOperator.ClearRngDropDown
        Try
            Dim rng0 As Excel.Range
            Dim sht As Excel.Worksheet = ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(sheetId)
            rng0 = sht.Range(sht.Cells(r1, c1), sht.Cells(r2, c2))
            rng0.Validation.Delete()
        Catch
        End Try
    End Sub
#End Region
#Region "清空单元格值"
    ''' <summary>
    ''' Compares the range's size with the merge area of its first cell. A single unmerged cell also
    ''' counts, because 1 row by 1 column matches its own 1 by 1 merge area.
    ''' </summary>
    Private Function IsMergedArea(ByRef rng As Excel.Range) As Boolean
        IsMergedArea = (rng.Rows.Count = rng.Cells(1, 1).MergeArea.Rows.Count) And (rng.Columns.Count = rng.Cells(1, 1).MergeArea.Columns.Count)
    End Function
    Public Sub ClearRngVal(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal r2 As Integer,
                           ByVal c1 As Integer, ByVal c2 As Integer,
                           Optional ByVal unlockRng As Boolean = False, Optional ByVal isSingleCell As Boolean = False,
                           Optional clearPic As Boolean = False,
                           Optional ByRef picNames As String = "",
                           Optional ByVal withLink As Boolean = False,
                           Optional ByRef valChanged As Boolean = False,
                           Optional clearVal As Boolean = False) Implements IOperator.ClearRngVal
        ' Zero or negative start coordinates abort the call, and a non-positive end falls back to
        ' the start, so (r1=3, r2=0) clears row 3 only.
        If r1 <= 0 OrElse c1 <= 0 Then Exit Sub
        If r2 <= 0 Then r2 = r1
        If c2 <= 0 Then c2 = c1
        Dim ai As Integer, aj As Integer
        Dim txt As String
        Dim sht As Excel.Worksheet = ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(sheetId)
        Dim Rng As Excel.Range = sht.Range(sht.Cells(r1, c1), sht.Cells(r2, c2))
        ' Contents and pictures are touched only when clearVal is set, while unlocking below runs
        ' regardless.
        If clearVal Then
            valChanged = False
            If clearPic Then
                If sht.Shapes.Count > 0 Then
                    Dim ss As String = ""
                    ' The removed pictures are reported as "name:row:col" entries joined by
                    ' commas.
                    Dim pics As List(Of String) = RemovePicturesInRange(sht, Rng, False)
                    ss = String.Join(",", pics.ToArray())
                    picNames = ss
                End If
            End If
            ' On this path a single cell outside a matching merge area is widened to its merge
            ' area. A first cell holding a formula is left alone, and valChanged becomes True only
            ' if there was content to clear.
            If isSingleCell Or IsMergedArea(Rng) Then
                If Not IsMergedArea(Rng) Then
                    Rng = Rng.Cells(1, 1).MergeArea
                End If
                If Not (Rng.Cells(1, 1).HasFormula) Then
                    If Len(Rng.Cells(1, 1).Value2) > 0 Then
                        Rng.ClearContents()
                        If withLink Then AddHyperlink(sht, Rng.Cells(1, 1), "", "", False, False)
                        valChanged = True
                    End If
                End If
            Else
                Dim ct As Integer = 0
                On Error Resume Next
                ' When no formulas exist, GetSpecialCells returns Nothing and reading Count raises
                ' an error; Resume Next swallows it and leaves ct at 0.
                ct = GetSpecialCells(Rng, Excel.XlCellType.xlCellTypeFormulas).Count
                On Error GoTo 0
                If ct > 0 Then
                    ' Rng has several cells here, so Formula is a 1-based two-dimensional array.
                    ' Constants are blanked and formulas kept, then the array is written back; for
                    ' example, {"=A1","5"} becomes {"=A1",""}.
                    Dim v1 = Rng.Formula
                    For ai = 1 To UBound(v1, 1)
                        For aj = 1 To UBound(v1, 2)
                            txt = v1(ai, aj)
                            If Not txt.StartsWith("=") Then
                                v1(ai, aj) = ""
                            End If
                        Next aj
                    Next ai
                    Rng.ClearContents()
                    Rng.Formula = v1
                    valChanged = True
                    If withLink Then AddHyperlink(sht, Rng, "", "", False, False)
                Else
                    Rng.ClearContents()
                    If withLink Then ClearHyperlinks(sht, Rng, "", "")
                    valChanged = True
                End If
            End If
            ' The prompt style is reapplied using the original coordinates, not the widened merge
            ' area.
            SetStyleOfFillPromptCell(sheetId, r1, c1, r2, c2, False)
        End If
        If unlockRng Then
            UnlockRange(Rng, isSingleCell, False, CESEnum_SetPromptStyleType.ByLockChange)
        End If
    End Sub
    ''' <summary>
    ''' Only the top-left cell of each merge area is passed on, so a merged block is handled once
    ''' rather than once per cell.
    ''' </summary>
    Private Sub ClearHyperlinks(sht As Excel.Worksheet, rng As Excel.Range, title As String, link As String)
        Dim c As Excel.Range
        For Each c In rng
            If c.Row = c.MergeArea.Row AndAlso c.Column = c.MergeArea.Column Then
                AddHyperlink(sht, c.MergeArea.Cells(1, 1), "", "", False, False)
            End If
        Next
    End Sub
    ''' <summary>
    ''' A merged or single-cell range checks its first cell directly; any other range is True when
    ''' SpecialCells finds at least one formula cell.
    ''' </summary>
    Private Function HasFormulaInRange(ByVal rng As Excel.Range) As Boolean
        If IsMergedArea(rng) Then
            HasFormulaInRange = rng.Cells(1, 1).HasFormula
        Else
            Dim rng0 = GetSpecialCells(rng, Excel.XlCellType.xlCellTypeFormulas)
            If Not (rng0 Is Nothing) Then
                HasFormulaInRange = True
            End If
        End If
    End Function
    ''' <summary>
    ''' Calls deleteLink once for each merge area whose top-left cell in the range holds a non-empty
    ''' value.
    ''' </summary>
    Public Sub deleteLinks(sheetId As Integer, r1 As Integer, r2 As Integer, c1 As Integer, c2 As Integer) Implements IOperator.deleteLinks
        Dim c1Rng, rng As Excel.Range
        Dim sht As Excel.Worksheet = ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(sheetId)
        rng = sht.Range(sht.Cells(r1, c1), sht.Cells(r2, c2))
        c1Rng = Nothing
        For Each c As Excel.Range In rng
            c1Rng = c.MergeArea.Cells(1, 1)
            If (Not String.IsNullOrEmpty(c1Rng.Value2)) AndAlso c.Row = c1Rng.Row AndAlso c.Column = c1Rng.Column Then
                deleteLink(c.MergeArea)
            End If
        Next
    End Sub
#End Region

#Region "清空图片"
    ''' <summary>
    ''' Shapes are scanned from last to first. The anchor is the top-left cell of the picture's
    ''' merge area when the picture is visible or chkVisible is set, and otherwise its raw
    ''' TopLeftCell. The anchor's value and hyperlinks are cleared, but the shapes are deleted only
    ''' after the scan. For example, with B2:D5, a picture anchored at C6 is kept because row 6 is
    ''' beyond row 5.
    ''' </summary>
    Private Function RemovePicturesInRange(sht As Excel.Worksheet, ByVal rng As Excel.Range, Optional ByRef chkVisible As Boolean = False) As List(Of String)
        RemovePicturesInRange = New List(Of String)
        If sht.Shapes.Count = 0 Then Exit Function
        Dim ls As New List(Of Excel.Shape)
        Dim pic As Excel.Shape, tl As Excel.Range
        For i As Integer = sht.Shapes.Count To 1 Step -1
            pic = sht.Shapes.Item(i)
            If pic.Type = MsoShapeType.msoPicture Or pic.Type = MsoShapeType.msoLinkedPicture Then
                If pic.Visible OrElse chkVisible Then
                    tl = pic.TopLeftCell.MergeArea.Cells(1, 1)
                Else
                    tl = pic.TopLeftCell
                End If
                Dim isPicBeyondRng As Boolean = False
                If tl.Row >= rng.Row And tl.Column >= rng.Column Then
                    If tl.Row <= (rng.Row + rng.Rows.Count - 1) Then
                        isPicBeyondRng = 1
                    End If
                End If
                If isPicBeyondRng Then
                    If tl.Column <= rng.Column + rng.Columns.Count - 1 Then
                        ls.Add(pic)
                        RemovePicturesInRange.Add(pic.Name & ":" & tl.Row & ":" & tl.Column)
                        tl.Value2 = ""
                        tl.Hyperlinks.Delete()
                    End If
                End If
            End If
        Next i
        If ls.Count > 0 Then
            For i As Integer = ls.Count - 1 To 0 Step -1
                ls.Item(i).Delete()
            Next
        End If
    End Function
    ''' <summary>
    ''' A sheetId of 0 uses the active sheet and overwrites r and c with the active cell's position.
    ''' A picture is deleted only when both its name and its anchor position match, and its anchor
    ''' cell is cleared and its lock removed first.
    ''' </summary>
    Public Sub deletePic(Name As String, Optional sheetId As Integer = 0, Optional r As Integer = 0, Optional c As Integer = 0) Implements IOperator.deletePic
        If Len(Name) = 0 Then Exit Sub
        Dim sht As Excel.Worksheet = Nothing, pic As Excel.Shape
        If sheetId = 0 Then
            sht = ExcelHost.ExcelApplication.ActiveSheet
            r = ExcelHost.ExcelApplication.ActiveCell.Row
            c = ExcelHost.ExcelApplication.ActiveCell.Column
        Else
            sht = ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(sheetId)
        End If
        If sht.Shapes.Count = 0 Then Exit Sub
        For i As Integer = sht.Shapes.Count To 1 Step -1
            pic = sht.Shapes.Item(i)
            If ((pic.Type = MsoShapeType.msoPicture) Or (pic.Type = MsoShapeType.msoLinkedPicture)) Then
                If pic.Name = Name Then
                    If pic.TopLeftCell.MergeArea.Cells(1, 1).Row = r And pic.TopLeftCell.MergeArea.Cells(1, 1).Column = c Then
                        pic.TopLeftCell.MergeArea.Cells(1, 1).Value2 = ""
                        If pic.Locked = True Then
                            pic.Locked = False
                        End If
                        pic.Delete()
                    End If
                End If
            End If
        Next i
    End Sub
    ''' <summary>
    ''' Across every sheet, the value of each picture's anchor cell is split on "_", and the picture
    ''' is deleted when the last part equals its name; for example, "abc_Pic1" matches a picture
    ''' named Pic1. The cell value itself is left in place.
    ''' </summary>
    Public Sub deletePics() Implements IOperator.deletePics
        Dim pic As Excel.Shape, v As String, chk As Boolean, tst() As String, cU As Integer
        For Each sht As Excel.Worksheet In ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets
            If sht.Shapes.Count > 0 Then
                For i As Integer = sht.Shapes.Count To 1 Step -1
                    pic = sht.Shapes.Item(i)
                    chk = ((pic.Type = MsoShapeType.msoPicture) Or (pic.Type = MsoShapeType.msoLinkedPicture))
                    If chk Then
                        v = pic.TopLeftCell.MergeArea.Cells(1, 1).Value2
                        If v <> "" Then
                            If v.IndexOf("_") <> -1 OrElse v.IndexOf("Picture") = -1 Then
                                tst = Split(v, "_")
                                cU = UBound(tst)
                                If tst(cU) = pic.Name Then
                                    pic.Delete()
                                End If
                            End If
                        End If
                    End If
                Next i
            End If
        Next
    End Sub
#End Region

#Region "取单元格的值"
    ''' <summary>
    ''' Returns the raw Value2 and passes back through txt the formatted text as the cell displays
    ''' it.
    ''' </summary>
    Public Function GetCellVal(sheetId As Integer, r1 As Integer, c1 As Integer, Optional ByRef txt As String = "") As Object Implements IOperator.GetCellVal
        Dim sht As Excel.Worksheet = ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(sheetId)
        Dim oRng As Excel.Range = sht.Cells(r1, c1)
        txt = oRng.Text
        GetCellVal = oRng.Value2
    End Function

#End Region
End Class
