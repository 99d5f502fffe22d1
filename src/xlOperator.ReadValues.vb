Imports System.IO
Imports ESCore3_x64.Lang
Imports ESCore3_x64.Utils
Imports ESCore3_x64.Mvvm.Async
Imports CLDBCommon_x64.Protocol
Imports Excel = Microsoft.Office.Interop.Excel

Partial Public Class xlOperator : Inherits System.Runtime.InteropServices.StandardOleMarshalObject : Implements IOperator

    Public Function SavePdf(path As String) As Boolean
        Dim b As Boolean
        Try
            ' Any other extension is swapped for ".pdf" in the same folder, so
            ' "C:\out\report.xlsx" becomes "C:\out\report.pdf"; a path that already ends in ".pdf"
            ' in any letter case is kept as given.
            If Not path.EndsWith(".pdf", StringComparison.CurrentCultureIgnoreCase) Then
                path = System.IO.Path.GetDirectoryName(path) & "\" & System.IO.Path.GetFileNameWithoutExtension(path) & ".pdf"
            End If
            ' Events are switched off during the export and switched back on in Finally only when
            ' this call returned True, so a failing export still restores them; any exception is
            ' swallowed and the function returns False.
            b = Me.EnableEvent(False)
            ' Format 0 is the PDF member of Excel's fixed-format type enumeration.
            ActiveWorkbook.ExportAsFixedFormat(0, path)
            Return True
        Catch ex As Exception
        Finally
            If b Then Me.EnableEvent(True)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' arrPic is filled column by column: row 0 holds the sheet index, row 1 the anchor cell's
    ''' value or the shape name, row 2 the row and row 3 the column. The array can end up wider than
    ''' the pictures found, so callers must read only the first num columns.
    ''' </summary>
    Public Sub GetPics(ByRef arrPic As Object(,), ByRef num As Int32) Implements IOperator.GetPics
        Dim rng As Excel.Range

        Dim shape As Excel.Shape
        Dim shapes As Excel.Shapes

        Dim sht As Excel.Worksheet
        Dim f As Boolean

        Dim n = 0
        For Each sht In ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets
            shapes = sht.Shapes
            If shapes.Count > 0 Then
                ' Room is reserved for every shape on the sheet before filtering, so a sheet with
                ' 5 shapes of which 2 are pictures widens the array to n+4 while n grows by only
                ' 2; ReDim Preserve can only resize the last dimension, which is why the fixed
                ' dimension comes first.
                If Not IsArray(arrPic) Then
                    ReDim Preserve arrPic(3, n + shapes.Count - 1)
                Else
                    If (n + shapes.Count - 1) > UBound(arrPic, 2) Then
                        ReDim Preserve arrPic(3, n + shapes.Count - 1)
                    End If
                End If
                For i As Int32 = 1 To shapes.Count
                    shape = shapes.Item(i)
                    ' Shapes whose name starts with this prefix are never reported.
                    If shape.Name.StartsWith("_POPICO_") Then Continue For
                    f = True
                    f = shape.Type = Microsoft.Office.Core.MsoShapeType.msoPicture OrElse shape.Type = Microsoft.Office.Core.MsoShapeType.msoLinkedPicture
                    If f Then
                        arrPic(0, n) = sht.Index
                        ' A visible picture is tied to the top-left cell of the merge area it sits
                        ' in, while a hidden one uses its raw top-left cell.
                        If shape.Visible Then
                            rng = CType(CType(shape.TopLeftCell.Cells(1, 1), Excel.Range).MergeArea.Cells(1, 1), Excel.Range)
                        Else
                            rng = CType(shape.TopLeftCell.Cells(1, 1), Excel.Range)
                        End If
                        With rng
                            arrPic(2, n) = .Row
                            arrPic(3, n) = .Column
                            arrPic(1, n) = .Value2
                            ' An empty, editable anchor cell gets the shape name written into it,
                            ' so the cell value and the reported name match on later calls.
                            If String.IsNullOrEmpty(.Value2) AndAlso .AllowEdit Then
                                arrPic(1, n) = shape.Name
                                .Value2 = arrPic(1, n)
                            End If
                        End With
                        n = n + 1
                    End If
                Next
            End If
        Next
        num = n
    End Sub
    ''' <summary>
    ''' The requested corners are widened to their full merge areas, and the resulting address is
    ''' passed back through address. The array returned is always 1-based and two-dimensional, even
    ''' for one cell.
    ''' </summary>
    Public Function GetRngVal_(sheetId As Integer, r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer, Optional ignoreZero As Boolean = False, Optional ByRef address As String = "", Optional asOne As Boolean = False) As Object Implements IOperator.GetRngVal_
        Dim rng As Excel.Range
        Dim sht As Excel.Worksheet
        sht = ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(sheetId)
        rng = sht.Range(CType(sht.Cells(r1, c1), Excel.Range).MergeArea, CType(sht.Cells(r2, c2), Excel.Range).MergeArea)
        Dim rng1 As Excel.Range
        rng1 = sht.Range(CType(sht.Cells(r1, c1), Excel.Range).MergeArea, CType(sht.Cells(r2, c2), Excel.Range).MergeArea)
        address = rng.Address
        Dim arrV As Object(,) = Nothing
        If r1 = r2 And c1 = c2 Then
            ' Value2 of a single cell is a scalar, not an array, so a 1-by-1 array with lower
            ' bounds of 1 is built to give callers the same shape as a multi-cell read.
            arrV = CType(Array.CreateInstance(GetType(Object), {1, 1}, {1, 1}), Object(,))
            arrV(1, 1) = CType(rng.Cells(1, 1), Excel.Range).Value2
        ElseIf asOne Then
            arrV = CType(Array.CreateInstance(GetType(Object), {1, 1}, {1, 1}), Object(,))
            ' With asOne the whole range is read as one value: the anchor of the first cell's
            ' merge area when the range contains merged cells, otherwise simply the first cell.
            If Not IsDBNull(rng.MergeCells) AndAlso CBool(rng.MergeCells) Then
                arrV(1, 1) = CType(CType(rng.Cells(1, 1), Excel.Range).MergeArea.Cells(1, 1), Excel.Range).Value2
            Else
                arrV(1, 1) = CType(rng.Cells(1, 1), Excel.Range).Value2
            End If

        Else
            ' Value2 puts a merge area's value only in its top-left cell and leaves the rest
            ' empty, so FillRangeValues copies each anchor value across the cells it covers.
            arrV = rng.Value2
            FillRangeValues(arrV, sht, rng1, r1, c1, r2, c2)
        End If
        If ignoreZero Then
            If (r1 = r2 And c1 = c2) Or asOne Then
                ' Only a formula result whose text is "0" is blanked; a typed constant 0 is kept.
                If CType(CType(rng.Cells(1, 1), Excel.Range).MergeArea.Cells(1, 1), Excel.Range).HasFormula AndAlso CStr(arrV(1, 1)) = "0" Then arrV(1, 1) = ""
            Else
                Dim rngF = GetSpecialCells(rng, Excel.XlCellType.xlCellTypeFormulas)
                If rngF IsNot Nothing AndAlso rngF.Cells.Count > 0 Then
                    Dim ra As Excel.Range
                    For Each ra In rngF
                        If IsNumeric(ra.Value2) AndAlso CDbl(ra.Value2) = 0 Then
                            ' Array positions are measured from rng, not from r1 and c1, because
                            ' the widened range may start above or left of the requested corner.
                            arrV(ra.Row - rng.Row + 1, ra.Column - rng.Column + 1) = ""
                        End If
                    Next
                End If
            End If
        End If
        Return arrV
    End Function
    ''' <summary>
    ''' Returns a 1-based Integer grid where 1 marks a formula cell and 0 any other cell, or
    ''' VariantType.Empty when formulas are hidden, fully or in part, on a protected sheet.
    ''' </summary>
    Public Function GetRngFormula_(sheetId As Integer, r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer) As Object Implements IOperator.GetRngFormula_
        Dim sht As Excel.Worksheet
        sht = ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(sheetId)
        Dim rng = sht.Range(sht.Cells(r1, c1), sht.Cells(r2, c2))

        ' FormulaHidden is DBNull when the range is mixed, which falls through to the protection
        ' check just as a fully hidden range does.
        If Not CBool(IsDBNull(rng.FormulaHidden)) AndAlso Not CBool(rng.FormulaHidden) Then
        ElseIf CBool(sht.ProtectContents) Then

            Return VariantType.Empty
        End If

        Dim arrF As Integer(,) = CType(Array.CreateInstance(GetType(Integer), {r2 - r1 + 1, c2 - c1 + 1}, {1, 1}), Integer(,))
        Dim rngF = GetSpecialCells(rng, Excel.XlCellType.xlCellTypeFormulas)

        If rngF IsNot Nothing AndAlso rngF.Cells.Count > 0 Then

            Dim sArea As String
            sArea = rngF.Address(False, False)

            ' The unqualified address lists each area of the formula cells, separated by commas;
            ' each area is parsed into its corner rows and columns.
            Dim arr = sArea.Split(","c)

            For Each ar In arr
                Dim r10, c10, r20, c20 As Integer
                Dim rex As String
                rex = ""
                CellAddress.TryParseRange(ar, r10, c10, r20, c20, rex)
                ' Each area is clipped to the requested block. For a request of rows 2 to 5 and
                ' columns 1 to 3, an area B1:B10 becomes rows 2 to 5 in column 2, marking
                ' arrF(1..4, 2).
                r10 = Math.Max(r1, r10)
                c10 = Math.Max(c1, c10)
                r20 = Math.Min(r2, r20)
                c20 = Math.Min(c2, c20)
                For r = r10 To r20
                    For c = c10 To c20
                        arrF(r - r1 + 1, c - c1 + 1) = 1
                    Next
                Next
            Next

        End If

        Return arrF
    End Function

    Private Sub FillRangeValues(ByRef arr As Object(,), ByRef sht As Excel.Worksheet, ByRef rng As Excel.Range, r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer)
        ' When the range is a single merge area, the whole array gets the value of its
        ' anchor.
        If Not IsDBNull(rng.MergeCells) AndAlso CBool(rng.MergeCells) AndAlso CType(rng.Cells(1, 1), Excel.Range).MergeArea.Address = rng.Address Then
            Dim v0 = CType(CType(rng.Cells(1, 1), Excel.Range).MergeArea.Cells(1, 1), Excel.Range).Value2
            Dim rowCount = r2 - r1 + 1
            Dim colCount = c2 - c1 + 1
            For c4 = 1 To colCount
                For r4 = 1 To rowCount
                    arr(r4, c4) = v0
                Next
            Next
            Return
        End If
        ' The application-wide FindFormat is cleared and set to match merged cells, so the Find
        ' calls below with SearchFormat True return only merged cells.
        Dim cf = ExcelHost.ExcelApplication.Application.FindFormat
        Dim v1
        v1 = cf.MergeCells
        cf.Clear()
        cf.MergeCells = True
        Dim ra As Excel.Range
        ra = rng.Find("", rng.Cells(1, 1), , , Excel.XlSearchOrder.xlByColumns, Excel.XlSearchDirection.xlNext, , , True)
        If ra IsNot Nothing Then
            Dim be As String
            be = ","
            Do
                ' Visited addresses are stored in lower case between commas; the loop stops when
                ' Find wraps back to a cell already in this list or returns a cell that is not
                ' merged.
                be = be & LCase(ra.Address) & ","
                Dim r3 = ra.MergeArea.Rows.Count
                Dim c3 = ra.MergeArea.Columns.Count
                ' The first four branches do nothing: a single requested column meeting a one-row
                ' merge, a single requested row meeting a one-column merge, and merges lying
                ' wholly outside the requested columns or rows.
                If c1 = c2 And r3 = 1 Then
                ElseIf r1 = r2 And c3 = 1 Then
                ElseIf c1 > ra.Column + c3 - 1 Or c2 < ra.Column Then
                ElseIf r2 < ra.Row Or r1 > ra.Row + r3 - 1 Then
                Else
                    With CType(ra.Cells(1, 1), Excel.Range)
                        Dim v = .Value2
                        Dim rn = .Row, cn = .Column
                        If r1 <= rn And c1 <= cn Then
                            ' Merge starting inside the block is cut at its bottom and right
                            ' edges. With r1=2, c1=1, r2=5, c2=3 and a 3-row merge anchored at row
                            ' 4, column 2, r3 becomes 2, and arr(3,2) and arr(4,2) receive the
                            ' anchor value.
                            If cn + c3 - 1 > c2 Then c3 = c2 - cn + 1
                            If rn + r3 - 1 > r2 Then r3 = r2 - rn + 1
                        Else
                            ' Merge starting above or left of the block keeps only the rows or
                            ' columns from r1 or c1 onward: an anchor at row 1 spanning 4 rows
                            ' with r1=2 yields r3=3, written from array row 1.
                            If r1 > rn And rn + r3 - 1 >= r1 Then r3 = rn + r3 - r1
                            If c1 > cn And cn + c3 - 1 >= c1 Then c3 = cn + c3 - c1
                        End If


                        For c5 = 1 To c3
                            For r5 = 1 To r3
                                arr(IIf(r1 > rn, r5, rn - r1 + r5), IIf(c1 > cn, c5, cn - c1 + c5)) = v
                            Next
                        Next
                    End With
                End If
                If ra IsNot Nothing Then
                    ra = rng.Find("", ra, , , Excel.XlSearchOrder.xlByRows, Excel.XlSearchDirection.xlNext, , , True)
                Else

                    ra = rng.Find("", rng.Cells(1, 1), , , Excel.XlSearchOrder.xlByRows, Excel.XlSearchDirection.xlNext, , , True)
                End If
            Loop While ra IsNot Nothing AndAlso CBool(ra.MergeCells) AndAlso Not be.Contains("," & LCase(ra.Address) & ",")
        End If
        ' The search setting is written back only when it was not True before, because it was left
        ' True above.
        If Not IsDBNull(v1) AndAlso CBool(v1) Then
        Else
            ExcelHost.ExcelApplication.Application.FindFormat.MergeCells = v1
        End If
    End Sub
    Public Sub lockAllSheets() Implements IOperator.lockAllSheets
        Dim sht As Excel.Worksheet
        ' Every cell on each sheet is marked locked, and a sheet that raises an error is skipped
        ' without stopping the loop.
        For Each sht In ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets
            Try
                sht.Cells.Locked = True
            Catch ex As Exception

            End Try
        Next
    End Sub
    Public Function LockFormula(sheetId As Integer, r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer, isSingleCell As Boolean) As Boolean Implements IOperator.LockFormula
        Dim sht As Excel.Worksheet
        sht = ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(sheetId)
        Dim rng = sht.Range(sht.Cells(r1, c1), sht.Cells(r2, c2))
        Dim rng1 As Excel.Range
        Dim r3 As Boolean
        ' A single cell or a merged area counts as a formula when its top-left cell has one, and
        ' the whole range is then styled.
        If isSingleCell OrElse IsMergedArea(rng) Then
            If CType(rng.Cells(1, 1), Excel.Range).HasFormula Then
                r3 = True
                setRangeColor(rng, True, True, CESEnum_SetPromptStyleType.ByLockChange)
            End If
        Else
            rng1 = GetSpecialCells(rng, Excel.XlCellType.xlCellTypeFormulas)
            If rng1 IsNot Nothing Then
                r3 = True
                ' When every cell in the range holds a formula, the range is styled in one call;
                ' otherwise each formula cell is styled on its own.
                If rng.Address = rng1.Address Then
                    setRangeColor(rng1, False, True, CESEnum_SetPromptStyleType.ByLockChange)
                Else
                    Dim ra As Excel.Range
                    For Each ra In rng1
                        setRangeColor(ra, True, True, CESEnum_SetPromptStyleType.ByLockChange)
                    Next
                End If

            End If

        End If
        ' True means at least one formula cell was found and styled.
        Return r3
    End Function
    Public Function CellIsLocked() As Boolean
        Try
            ' When the selection is not a cell range the cast fails, and the function then returns
            ' the default False.
            Dim rng As Excel.Range = CType(ExcelHost.ExcelApplication.Selection, Excel.Range)
            Return rng.Cells(1, 1).Locked
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Pastes clipboard text as values into the selection, trying value-only paste, then a
    ''' named-format sheet paste, then a plain paste, stopping at the first that succeeds.
    ''' </summary>
    Public Sub PasteVOnly() Implements IOperator.PasteVOnly

        Dim rng As Excel.Range = CType(ExcelHost.ExcelApplication.Selection, Excel.Range)
        Dim f As Boolean

        Dim sht As Excel.Worksheet = CType(ExcelHost.ExcelApplication.ActiveSheet, Excel.Worksheet)
        Dim ss As String
        ss = CesClipBoard.GetClipBoardString()
        If Len(ss) = 0 Then Exit Sub

        f = False
        If Not IsDBNull(rng.MergeCells) AndAlso CBool(rng.MergeCells) Then

            Dim rng1 As Excel.Range
            rng1 = CType(rng.Cells(1, 1), Excel.Range)

            ' A merged selection is unmerged before pasting so the values can go into its separate
            ' cells, and it is merged again afterwards, also before rethrowing when every paste
            ' attempt fails.
            rng.MergeCells = False
            Dim ss2 As String

            ss2 = CesClipBoard.GetClipBoardString()
            ' The clipboard is read again after unmerging, and the original text is put back if it
            ' has changed, so the paste uses what was there on entry.
            If ss2 <> ss And ss <> "" Then
                CesClipBoard.SetClipBoardString(ss)
            End If

            Try
                rng.PasteSpecial(Excel.XlPasteType.xlPasteValues, Excel.XlPasteSpecialOperation.xlPasteSpecialOperationNone, False, False)
                f = True
            Catch ex As Exception

            End Try
            If Not f Then
                Try
                    sht.PasteSpecial(ResourceExternal.LoadResString("R40712"), False, False)
                    f = True
                Catch ex As Exception

                End Try
            End If
            If Not f Then
                Try
                    sht.Paste()
                Catch ex As Exception
                    rng.Merge()
                    Throw New Exception(ex.Message)
                End Try
            End If

            rng.Merge()
        Else
            Try
                rng.PasteSpecial(Excel.XlPasteType.xlPasteValues, Excel.XlPasteSpecialOperation.xlPasteSpecialOperationNone, False, False)
                f = True
            Catch ex As Exception

            End Try
            If Not f Then
                Try
                    sht.PasteSpecial(ResourceExternal.LoadResString("R40712"), False, False)
                    f = True
                Catch ex As Exception

                End Try
            End If
            If Not f Then
                Try
                    sht.Paste()
                Catch ex As Exception
                    Throw New Exception(ex.Message)
                End Try
            End If

        End If


    End Sub

End Class
