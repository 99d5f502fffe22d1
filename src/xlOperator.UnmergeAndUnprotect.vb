' Splits merged cells in the Excel instance reached through ExcelHost.ExcelApplication, lifts
' workbook and sheet protection, and provides helpers for trimming, clearing and copying table
' lines. UnMerge unmerges each merge area, calls CopyEdgeBorders on the whole block, and then
' calls MergeSegments to re-merge it as one strip per row (flag 2) or per column (flag 3). UnMerge
' also temporarily changes the application-wide FindFormat criteria. UnProtectBook and
' UnProtectBookStructure turn screen refresh off through screenRefresh and restore it in a Finally
' block. UnProtectBook unprotects the sheets one by one through UnprotectWorksheet and leaves the
' active sheet for last.
Imports System.Collections.Concurrent
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Vbe.Interop
Imports System.Runtime.InteropServices
Imports ESBasic.Helpers
Imports System.Reflection
Imports ESCore
Imports ESBasic
Imports ESBasic.ObjectManagement
Imports ESBasic.ObjectManagement.ObjectManager
Imports ESBasic.Loggers
Imports ESBasic.CollectionEx
Imports ESBasic.Threading
Imports ESBasic.Security
Imports ChnCharInfo
Imports ESMRTD_Utilities
Imports System.Drawing
Imports ESDm
Imports ESCore.EsfpBitmap
Imports EsBarcode
Imports ESCore.Aop
Imports ESFpCoreProxy


Partial Public Class xlOperator
    Inherits StandardOleMarshalObject
    Implements IOperator


#Region "合并"

#Region "取消合并"
    ''' <summary>
    ''' Splits merged areas inside a rectangle into per-line merges that each repeat the original
    ''' value. Flag 2 gives one strip per row and flag 3 one strip per column. A sheetId of 0 means
    ''' the active sheet's current selection; any other value means that sheet index with corners
    ''' (r1,c1)-(r2,c2).
    ''' </summary>
    Public Sub UnMerge(ByVal flag As Integer, ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, _
                       ByVal r2 As Integer, ByVal c2 As Integer, Optional ByVal isPicFld As Boolean = False) Implements IOperator.UnMerge
        Dim wks As Worksheet = Nothing
        Dim rng As Range = Nothing
        If sheetId <> 0 Then
            wks = ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(sheetId)
            rng = wks.Range(wks.Cells(r1, c1), wks.Cells(r2, c2))
        Else
            wks = ExcelHost.ExcelApplication.ActiveSheet
            rng = ExcelHost.ExcelApplication.Selection
            ' Selection bounds are derived from the range itself. For example, a selection B3:D7
            ' gives r1=3, c1=2, r2=3+5-1=7 and c2=2+3-1=4.
            sheetId = wks.Index
            r1 = rng.Row
            c1 = rng.Column
            r2 = r1 + rng.Rows.Count - 1
            c2 = c1 + rng.Columns.Count - 1
        End If
        ' Turns the filter off so that every row in the range is visible before merge areas are
        ' read or changed.
        If wks.FilterMode Then
            wks.ShowAllData()

        End If
        ' A single cell has nothing to split, so the method returns before either picture hook
        ' runs.
        If r1 = r2 AndAlso c1 = c2 Then
            Return
        End If
        Dim backRange As Range = rng

        ' The original range is kept in backRange so that AfterUnMergePics gets the same range on
        ' both exit paths, even after rng has been reassigned.
        If isPicFld Then
            Me.BeforeUnMergePics(wks, backRange)
        End If


        ' Captured before anything is unmerged; this is a 1-based 2-D array that the loops below
        ' index by offset from r1 or c1.
        Dim values(,) As Object = rng.Value2
        ' MergeCells gives True when the whole range is merged, False when none of it is, and
        ' DBNull when it is mixed, which is why IsDBNull is tested first.
        Dim m As Object = rng.MergeCells

        If ((Not IsDBNull(m)) AndAlso m) OrElse (rng.Rows.Count = 1 AndAlso flag = 2) OrElse (rng.Columns.Count = 1 AndAlso flag = 3) Then

            Dim cell1 As Range = rng.Cells(1, 1)
            ' Fast path: the merge area of the first cell must cover the whole span in the split
            ' direction and be more than one line. Example: flag 2 with rows 2..5 needs a merge
            ' area of at least 4 rows.
            If flag = 2 AndAlso cell1.MergeArea.Rows.Count >= r2 - r1 + 1 AndAlso cell1.MergeArea.Rows.Count > 1 _
            OrElse flag = 3 AndAlso cell1.MergeArea.Columns.Count >= c2 - c1 + 1 AndAlso cell1.MergeArea.Columns.Count > 1 Then

                Dim value As Object = cell1.Value2
                ' The value and the apostrophe prefix are read while the area is still merged, so
                ' they can be written back into every piece afterwards.
                Dim prefixCharacter As String = cell1.PrefixCharacter

                rng = cell1.MergeArea
                Dim wrapText As Boolean = rng.WrapText

                ' Text wrapping is switched off during the split and switched back on afterwards.
                If wrapText Then
                    rng.WrapText = False
                End If

                rng.MergeCells = False

                ' Borders are copied while the block is fully unmerged; MergeSegments then
                ' re-merges each line inside that block.
                CopyEdgeBorders(rng, flag)
                MergeSegments(rng, flag, wks)


                If wrapText Then
                    rng.WrapText = True
                End If

                ' Assigning to the whole unmerged block writes the value into every cell, so each
                ' new strip shows it. Adding the apostrophe again keeps text such as '001 stored
                ' as text.
                If prefixCharacter = "'" Then
                    rng.Value2 = "'" & value
                Else
                    rng.Value2 = value
                End If

                If isPicFld Then
                    Me.AfterUnMergePics(wks, backRange)
                End If
                Return
            End If
        End If
        ' FindFormat is shared by the whole application. Clear() discards any other search-format
        ' criteria, and only MergeCells is saved and restored at the end.
        Dim oldValue As Object
        With ExcelHost.ExcelApplication.Application
            .FindFormat.Clear()
            oldValue = .FindFormat.MergeCells
            .FindFormat.MergeCells = True
        End With
        Dim r0 As Range
        Dim i As Integer

        Dim newR As Integer
        Dim newVt As Object
        ' The ninth argument is SearchFormat, so this finds a merged cell in rng. Nothing means
        ' the range has no merged cells, and the split loops are skipped.
        r0 = rng.Find("", , , , , XlSearchDirection.xlNext, , , True)
        If r0 Is Nothing Then
        Else
            ' Walks down column c1 and jumps past each merge area. Example: r1=2, r2=7, merges at
            ' 2-4 and 6-7: i=2 splits and jumps to 5, i=5 is unmerged, i=6 splits and jumps to 8,
            ' and the loop ends.
            If flag = 2 Then
                i = r1
                newR = r1
                Do While i <= r2
                    r0 = wks.Cells(i, c1)
                    If r0.MergeArea.Rows.Count > 1 Then
                        Dim vi As Integer = i - r1 + 1
                        ' The value is taken from the cached first column at this row's offset,
                        ' not from the sheet.
                        newVt = values(vi, 1)
                        newR = i + r0.Cells(1, 1).MergeArea.Rows.Count - 1
                        Dim prefixCharacter As String = r0.PrefixCharacter


                        rng = r0.MergeArea
                        Dim wrapText As Boolean = rng.WrapText
                        If wrapText Then
                            rng.WrapText = False
                        End If

                        rng.MergeCells = False

                        CopyEdgeBorders(rng, flag)
                        MergeSegments(rng, flag, wks)

                        If wrapText Then
                            rng.WrapText = True
                        End If

                        If prefixCharacter = "'" Then
                            rng.Value2 = "'" & newVt
                        Else
                            rng.Value2 = newVt
                        End If
                        ' Continues on the row just below the merge area that was processed.
                        i = newR + 1
                    Else
                        i += 1
                    End If
                Loop
                If newR > r2 Then
                    r2 = newR
                End If
            ElseIf flag = 3 Then
                ' This mirrors the row walk, moving along row r1 column by column and reading the
                ' cached first row.
                i = c1
                newR = c1
                Do While i <= c2
                    r0 = wks.Cells(r1, i)
                    If r0.MergeArea.Columns.Count > 1 Then
                        Dim vi As Integer = i - c1 + 1
                        newVt = values(1, vi)
                        newR = i + wks.Cells(r1, i).MergeArea.Columns.Count - 1
                        Dim prefixCharacter As String = r0.PrefixCharacter
                        rng = r0.MergeArea
                        Dim wrapText As Boolean = rng.WrapText
                        If wrapText Then
                            rng.WrapText = False
                        End If

                        rng.MergeCells = False


                        CopyEdgeBorders(rng, flag)
                        MergeSegments(rng, flag, wks)
                        If wrapText Then
                            rng.WrapText = True
                        End If

                        If prefixCharacter = "'" Then
                            rng.Value2 = "'" & newVt
                        Else
                            rng.Value2 = newVt
                        End If
                        i = newR + 1
                    Else
                        i += 1
                    End If
                Loop
                If newR > c2 Then
                    c2 = newR
                End If
            End If
        End If

        If isPicFld Then
            Me.AfterUnMergePics(wks, backRange)
        End If

        ' FindFormat.MergeCells is written back only when the saved value was not True, because in
        ' that case it was already True before this method set it.
        If (Not IsDBNull(oldValue)) AndAlso oldValue Then
        Else
            ExcelHost.ExcelApplication.Application.FindFormat.MergeCells = oldValue

        End If

    End Sub

    ''' <summary>
    ''' Re-merges an unmerged block into strips: for flag 2, one merge per row across all its
    ''' columns; for any other flag, one merge per column down all its rows.
    ''' </summary>
    Private Sub MergeSegments(ByVal rng As Range, ByVal flag As Integer, ByVal wks As Worksheet)
        ' A one-column block under flag 2, or a one-row block under flag 3, would yield
        ' single-cell strips, so nothing is merged.
        If flag = 2 AndAlso rng.Columns.Count = 1 Then
            Return
        ElseIf flag = 3 And rng.Rows.Count = 1 Then
            Return
        End If


        Dim cell As Range


        Dim first As Integer
        ' first and last are sheet row numbers for flag 2 and sheet column numbers otherwise.
        ' Example: block B2:D4 with flag 2 gives first=2 and last=4, and the loop merges B2:D2,
        ' B3:D3 and B4:D4.
        first = IIf(flag = 2, rng.Row, rng.Column)
        Dim last As Integer
        last = first + IIf(flag = 2, rng.Rows.Count, rng.Columns.Count) - 1


        For i As Integer = first To last
            If flag = 2 Then
                cell = wks.Range(wks.Cells(i, rng.Column), wks.Cells(i, rng.Column + rng.Columns.Count - 1))
            Else
                cell = wks.Range(wks.Cells(rng.Row, i), wks.Cells(rng.Row + rng.Rows.Count - 1, i))
            End If

            cell.Merge()
        Next
    End Sub

    ''' <summary>
    ''' Sets the outer edges of an unmerged block from its corner cells, and draws the inner
    ''' dividers with the same line as the first cell's leading edge. Flag 3 handles the left, right
    ''' and inside-vertical borders; every other flag handles the top, bottom and inside-horizontal
    ''' borders.
    ''' </summary>
    Private Sub CopyEdgeBorders(ByRef rng As Range, ByVal flag As Integer)
        Dim first As Range = rng.Cells(1, 1)
        Dim last As Range = rng.Cells(rng.Rows.Count, rng.Columns.Count)
        If flag = 3 Then
            With rng.Borders(XlBordersIndex.xlEdgeLeft)
                .LineStyle = first.Borders(XlBordersIndex.xlEdgeLeft).LineStyle
                ' Weight and ColorIndex are copied only when a line exists; when the style is
                ' none, only the style is set.
                If first.Borders(XlBordersIndex.xlEdgeLeft).LineStyle <> XlLineStyle.xlLineStyleNone Then
                    .Weight = first.Borders(XlBordersIndex.xlEdgeLeft).Weight
                    .ColorIndex = first.Borders(XlBordersIndex.xlEdgeLeft).ColorIndex
                End If
            End With

            With rng.Borders(XlBordersIndex.xlEdgeRight)
                .LineStyle = last.Borders(XlBordersIndex.xlEdgeRight).LineStyle
                If last.Borders(XlBordersIndex.xlEdgeRight).LineStyle <> XlLineStyle.xlLineStyleNone Then
                    .Weight = last.Borders(XlBordersIndex.xlEdgeRight).Weight
                    .ColorIndex = last.Borders(XlBordersIndex.xlEdgeRight).ColorIndex
                End If
            End With

            ' The new vertical dividers copy the left edge of the first cell.
            With rng.Borders(XlBordersIndex.xlInsideVertical)
                .LineStyle = first.Borders(XlBordersIndex.xlEdgeLeft).LineStyle
                If first.Borders(XlBordersIndex.xlEdgeLeft).LineStyle <> XlLineStyle.xlLineStyleNone Then
                    .Weight = first.Borders(XlBordersIndex.xlEdgeLeft).Weight
                    .ColorIndex = first.Borders(XlBordersIndex.xlEdgeLeft).ColorIndex
                End If
            End With

        Else
            ' This branch covers flag 2 and any other flag that is not 3.
            With rng.Borders(XlBordersIndex.xlEdgeTop)
                .LineStyle = first.Borders(XlBordersIndex.xlEdgeTop).LineStyle
                If first.Borders(XlBordersIndex.xlEdgeTop).LineStyle <> XlLineStyle.xlLineStyleNone Then
                    .Weight = first.Borders(XlBordersIndex.xlEdgeTop).Weight
                    .ColorIndex = first.Borders(XlBordersIndex.xlEdgeTop).ColorIndex
                End If
            End With

            With rng.Borders(XlBordersIndex.xlEdgeBottom)
                .LineStyle = last.Borders(XlBordersIndex.xlEdgeBottom).LineStyle
                If last.Borders(XlBordersIndex.xlEdgeBottom).LineStyle <> XlLineStyle.xlLineStyleNone Then
                    .Weight = last.Borders(XlBordersIndex.xlEdgeBottom).Weight
                    .ColorIndex = last.Borders(XlBordersIndex.xlEdgeBottom).ColorIndex
                End If
            End With

            With rng.Borders(XlBordersIndex.xlInsideHorizontal)
                .LineStyle = first.Borders(XlBordersIndex.xlEdgeTop).LineStyle
                If first.Borders(XlBordersIndex.xlEdgeTop).LineStyle <> XlLineStyle.xlLineStyleNone Then
                    .Weight = first.Borders(XlBordersIndex.xlEdgeTop).Weight
                    .ColorIndex = first.Borders(XlBordersIndex.xlEdgeTop).ColorIndex
                End If
            End With

        End If

    End Sub

#End Region

#End Region


#Region "取消保护"

    ''' <summary>
    ''' Unprotects a workbook and a set of its sheets, found by file name or else the active
    ''' workbook. sheetIds is either "*" or a comma-separated list of sheet indexes. Returns True
    ''' when at least one UnprotectWorksheet call returned True.
    ''' </summary>
    Public Function UnProtectBook(ByVal sheetIds As String, ByVal pwd As String, Optional ByVal fileName As String = "", Optional ByVal forSaveFile As Boolean = False) As Boolean Implements IOperator.UnProtectBook
        Dim bRet As Boolean, i As Integer
        Dim book As Workbook = Nothing
        If fileName <> "" Then
            book = ExcelHost.ExcelApplication.Workbooks(fileName)
        Else
            book = ExcelHost.ExcelApplication.ActiveWorkbook
        End If
        Dim actsheetId As Integer
        Dim actFlag As Boolean

        Dim bFlag As Boolean = Me.screenRefresh(False) '合并单元格太多时，界面会跳动，所以需要停止刷新
        Try

        ' Book-level protection is lifted unless ExcelHost.KeepBookProtected is set; forSaveFile
        ' overrides that setting.
        If (Not ExcelHost.KeepBookProtected) OrElse forSaveFile Then
            book.Unprotect(pwd)
        End If
        ' DirectCast requires the active sheet to be a Worksheet; any other kind of active sheet
        ' makes the cast throw.
        actsheetId = DirectCast(book.ActiveSheet, Worksheet).Index

        ' With "*", every sheet index from 1 to Count is visited, except the active one, which
        ' only sets actFlag.
        If sheetIds = "*" Then
            For i = 1 To book.Worksheets.Count
                If i <> actsheetId Then
                    If Me.UnprotectWorksheet(i, pwd, book) Then
                        bRet = True
                    End If
                Else
                    actFlag = True

                End If
            Next

        Else
            ' Each entry is converted with CInt, so an empty or non-numeric entry throws. An index
            ' listed twice is unprotected twice, except the active sheet, which is only flagged.
            Dim ws() As String = Split(sheetIds, ",")
            For i = 0 To UBound(ws)
                If actsheetId <> CInt(ws(i)) Then
                    If Me.UnprotectWorksheet(CInt(ws(i)), pwd, book) Then
                        bRet = True
                    End If
                Else
                    actFlag = True
                End If
            Next

        End If

        ' The active sheet is unprotected after all the others, and only once.
        If actFlag Then
            If Me.UnprotectWorksheet(actsheetId, pwd, book) Then
                bRet = True
            End If
        End If
        Finally
        ' Refresh is switched back on only when screenRefresh(False) reported True, and this still
        ' happens when an exception is thrown.
        If bFlag Then
            Me.screenRefresh(True)
        End If
        End Try

        Return bRet

    End Function

    ''' <summary>
    ''' Lifts book-level protection unconditionally, without the KeepBookProtected check that
    ''' UnProtectBook makes. Screen refresh is handled the same way as in UnProtectBook.
    ''' </summary>
    Public Sub UnProtectBookStructure(ByVal pwd As String, ByVal fileName As String) Implements IOperator.UnProtectBookStructure
        Dim book As Workbook = Nothing
        If fileName <> "" Then
            book = ExcelHost.ExcelApplication.Workbooks(fileName)
        Else
            book = ExcelHost.ExcelApplication.ActiveWorkbook
        End If
        Dim bFlag As Boolean = Me.screenRefresh(False)
        Try
        book.Unprotect(pwd)
        Finally
        If bFlag Then
            Me.screenRefresh(True)
        End If
        End Try

    End Sub

#End Region


#Region "清空多余单元格"

    ''' <summary>
    ''' Shrinks a selected span of lines so that it excludes the first and last lines of the used
    ''' span, sliding the window instead of narrowing it where it can. selCount comes back as the
    ''' new length, or 0 when there is nothing to act on.
    ''' </summary>
    Private Sub ComputeSpanBounds(ByVal selStart As Integer, ByRef selCount As Integer, ByVal usedStart As Integer, ByVal usedEnd As Integer, ByRef ReCalcStart As Boolean, ByRef ReCalcEnd As Boolean, ByRef selHasStartDif As Integer, ByRef selStartMoved As Boolean, ByRef selStartNew As Integer, ByRef selEndNew As Integer, ByRef selHasEndDif As Integer)


        selStartNew = selStart
        selEndNew = selStart + selCount - 1
        selHasStartDif = 0
        selHasEndDif = 0
        ' A span that starts on the first used line is moved forward one line. Its end moves as
        ' well while there is room, so the length is kept.
        If selStartNew = usedStart Then
            ReCalcStart = True
            selStartNew = selStartNew + 1
            If selEndNew < usedEnd Then
                selEndNew = selEndNew + 1
                selHasStartDif = selEndNew
            End If
        Else
            ReCalcStart = False
        End If
        ' A span that reaches the last used line or beyond is pulled back to usedEnd-1. Its start
        ' moves back one line when that stays below the first used line.
        If selEndNew >= usedEnd Then
            ReCalcEnd = True
            selEndNew = usedEnd - 1
            If selStartNew > usedStart + 1 Then
                selStartNew = selStartNew - 1
                selHasEndDif = selStartNew
            End If
        Else
            ReCalcEnd = False
        End If


        ' The span is rejected when it starts above the used span, when it is empty, or when fewer
        ' than two used lines would remain outside it.
        If (selStartNew < usedStart + 1) And (selEndNew <= usedEnd - 1) Then
            selStartMoved = False
            selCount = 0
        ElseIf selStartNew > selEndNew Then
            selStartMoved = False
            selCount = 0
        Else
            If (usedEnd - usedStart + 1 - (selEndNew - selStartNew + 1)) < 2 Then
                selStartMoved = False
                selCount = 0
            Else
                selStartMoved = True

                selCount = selEndNew - selStartNew + 1
            End If
        End If


    End Sub

    ''' <summary>
    ''' Scans a block of the used range and, for each unmerged cell or merge-area top-left cell
    ''' without a formula, deletes the shapes tied to it and optionally clears its contents.
    ''' usedstart and usedEnd are rows for byRow and columns otherwise. selStart bounds the other
    ''' axis from below.
    ''' </summary>
    Private Sub ClearLinesAndShapes(ByVal tabStyle As ESBasic.CESEnum_TabStyle, ByRef wks As Worksheet, ByVal usedstart As Integer, ByVal usedEnd As Integer, ByVal selStart As Integer, Optional ByVal clearValue As Boolean = True)
        Dim usedRange As Range
        Dim picFlag As Boolean

        If tabStyle = CESEnum_TabStyle.byRow Then
            ' Starts at selStart or at the first used column, whichever is greater, and runs to
            ' the last used column.
            Dim usedColS As Integer = IIf(selStart >= wks.UsedRange.Column, selStart, wks.UsedRange.Column)
            Dim usedColE As Integer = wks.UsedRange.Column + wks.UsedRange.Columns.Count - 1

            usedRange = wks.Range(wks.Cells(usedstart, usedColS), wks.Cells(usedEnd, usedColE))
        Else
            Dim usedRowS As Integer = IIf(selStart >= wks.UsedRange.Row, selStart, wks.UsedRange.Row)
            Dim usedRowE As Integer = wks.UsedRange.Row + wks.UsedRange.Rows.Count - 1

            usedRange = wks.Range(wks.Cells(usedRowS, usedstart), wks.Cells(usedRowE, usedEnd))

        End If
        picFlag = wks.Shapes.Count > 0

        For Each c As Range In usedRange.Cells
            ' Only unmerged cells and the top-left cells of merge areas are processed, so each
            ' merge area is handled once. Formula cells are skipped entirely.
            If c.Row = c.MergeArea.Row And c.Column = c.MergeArea.Column AndAlso Not c.HasFormula Then

                ' The cell's value is treated as a shape name. Error values are skipped because
                ' they cannot be read as text.
                If picFlag AndAlso (Not IsError(c.Cells(1, 1).Value(Missing.Value))) Then
                    Dim picName As String = c.Cells(1, 1).Value(Missing.Value)
                    For Each shp As Microsoft.Office.Interop.Excel.Shape In wks.Shapes
                        ' AndAlso binds tighter than OrElse. A picture must match the name, but
                        ' any form control whose name starts with "ESControl_" qualifies whatever
                        ' the cell says.
                        If shp.Name = picName AndAlso (shp.Type = MsoShapeType.msoPicture OrElse shp.Type = MsoShapeType.msoLinkedPicture) OrElse ((shp.Type = Microsoft.Office.Core.MsoShapeType.msoFormControl AndAlso shp.Name.StartsWith("ESControl_"))) Then
                            ' The shape is acted on only when its top-left cell lies in this
                            ' cell's merge area.
                            If shp.TopLeftCell.MergeArea.Cells(1, 1).Row = c.Row And shp.TopLeftCell.MergeArea.Cells(1, 1).Column = c.Column Then
                                c.Cells(1, 1).Value(Missing.Value) = ""

                                Dim msoShapeptr As MsoShapeType = shp.Type
                                shp.Delete()
                                ' The search stops after the first picture deleted, but keeps
                                ' going after a form control so that other controls in the cell
                                ' are also removed.
                                If msoShapeptr <> Microsoft.Office.Core.MsoShapeType.msoFormControl Then
                                    Exit For


                                End If


                            End If
                        End If

                    Next
                End If


                If clearValue Then
                    ' For a merged cell, the whole merge area is cleared.
                    If (Not c.MergeCells Is Nothing) AndAlso c.MergeCells Then
                        c.MergeArea.ClearContents()
                    Else
                        c.ClearContents()
                    End If
                End If


            End If
        Next

    End Sub

    ''' <summary>
    ''' Copies one whole row or column (usedIndex) onto another (selIndex), including values and
    ''' formats. It then brings row bottom borders into line and finishes with
    ''' ClearCellsAndMoveShapes.
    ''' </summary>
    Private Sub CopyLineFormat(ByVal tabStyle As ESBasic.CESEnum_TabStyle, ByVal wks As Worksheet, ByVal selIndex As Integer, ByVal usedIndex As Integer)
        If tabStyle = CESEnum_TabStyle.byRow Then
            With DirectCast(wks.Rows(usedIndex), Microsoft.Office.Interop.Excel.Range)
                .Copy(wks.Rows(selIndex))
            End With
        Else
            With DirectCast(wks.Columns(usedIndex), Microsoft.Office.Interop.Excel.Range)
                .Copy(wks.Columns(selIndex))
            End With
        End If
        Dim cSel As Range
        If tabStyle = CESEnum_TabStyle.byRow Then
            ' This converts a sheet row number to a 1-based row inside UsedRange. For example,
            ' with UsedRange starting at row 3, usedIndex 5 gives Rows(3).
            For Each cUse As Range In DirectCast(wks.UsedRange.Rows(usedIndex - wks.UsedRange.Row + 1), Microsoft.Office.Interop.Excel.Range).Cells
                cSel = wks.Cells(selIndex, cUse.Column)

                ' Only a bottom border whose style differs after the copy is rewritten, and only
                ' its style and colour are set. Columns skip this step.
                If cSel.Borders(XlBordersIndex.xlEdgeBottom).LineStyle <> cUse.Borders(XlBordersIndex.xlEdgeBottom).LineStyle Then
                    cSel.Borders(XlBordersIndex.xlEdgeBottom).LineStyle = cUse.Borders(XlBordersIndex.xlEdgeBottom).LineStyle
                    cSel.Borders(XlBordersIndex.xlEdgeBottom).ColorIndex = cUse.Borders(XlBordersIndex.xlEdgeBottom).ColorIndex
                End If

            Next
        End If


        ' Runs after the copy, with the same tabStyle, sheet and indexes.
        Me.ClearCellsAndMoveShapes(tabStyle, wks, selIndex, usedIndex)


    End Sub

#End Region


End Class
