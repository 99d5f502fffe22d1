' Keeps worksheet pictures lined up with cell merges and unmerges, puts hyperlinks on cells
' without losing their look, and caches font details of fill-prompt cells. The merge and unmerge
' handlers come in Before/After pairs that pick out pictures by whether their top-left anchor cell
' lies inside the target range's row and column bounds. The link-cell methods share one saved
' format in _formatBackup, so a save must come before the matching apply or restore. Fill-prompt
' font data is kept in _controlRegistry under keys of the form workbook-sheet-row-column.
Option Explicit On
Imports Microsoft.Office
Imports Microsoft.Office.Interop

Imports System.Collections.Generic

Partial Public Class xlOperator

    Inherits System.Runtime.InteropServices.StandardOleMarshalObject
    Implements IOperator

    ''' <summary>
    ''' Writes each in-range picture's shape name into the Value2 of its own top-left anchor cell,
    ''' so that cell holds the name when the merge runs.
    ''' </summary>
    Public Sub BeforeMergePics(sh As Excel.Worksheet, rng As Excel.Range)
        If sh.Shapes.Count = 0 Then Return
        Dim r As Integer, c As Integer
        r = rng.Row : c = rng.Column
        Dim r1 As Integer, c1 As Integer
        ' r1 and c1 are the last row and column of rng. For example, B2:D5 gives r=2, c=2,
        ' r1=2+4-1=5 and c1=2+3-1=4; a picture is in range when its anchor row is 2..5 and its
        ' anchor column is 2..4.
        r1 = r + rng.Rows.Count - 1 : c1 = c + rng.Columns.Count - 1

        Dim rngPics As Excel.Range
        Dim oShape As Excel.Shape
        For Each oShape In sh.Shapes
            If oShape.Type = Core.MsoShapeType.msoPicture OrElse oShape.Type = Core.MsoShapeType.msoLinkedPicture Then
                rngPics = oShape.TopLeftCell.MergeArea.Cells(1, 1)
                If (oShape.Type = Core.MsoShapeType.msoPicture Or oShape.Type = Core.MsoShapeType.msoLinkedPicture) _
                    AndAlso (oShape.TopLeftCell.Row >= r AndAlso oShape.TopLeftCell.Row <= r1 _
                      AndAlso oShape.TopLeftCell.Column >= c AndAlso oShape.TopLeftCell.Column <= c1) Then
                    oShape.TopLeftCell.Value2 = oShape.Name
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' After a merge, hides pictures anchored inside the merged block but not on its first cell.
    ''' The picture on the first cell is resized by ResizeShape, given a hyperlink over the whole
    ''' merge area and shown.
    ''' </summary>
    Public Sub AfterMergePics(sh As Excel.Worksheet, rng As Excel.Range)
        If sh.Shapes.Count = 0 Then Return
        Dim r As Integer, c As Integer
        r = rng.Row : c = rng.Column
        Dim r1 As Integer, c1 As Integer
        r1 = r + rng.Rows.Count - 1 : c1 = c + rng.Columns.Count - 1

        Dim oShape As Excel.Shape
        For Each oShape In sh.Shapes
            If (oShape.Type = Core.MsoShapeType.msoPicture Or oShape.Type = Core.MsoShapeType.msoLinkedPicture) _
                AndAlso (oShape.TopLeftCell.Row >= r AndAlso oShape.TopLeftCell.Row <= r1 _
                  AndAlso oShape.TopLeftCell.Column >= c AndAlso oShape.TopLeftCell.Column <= c1) Then
                ' The case-insensitive address comparison tells whether the anchor cell is the
                ' first cell of its merge area. Any other anchor means the picture sits under a
                ' cell that the merge swallowed.
                If String.Compare(oShape.TopLeftCell.MergeArea.Cells(1, 1).Address.ToString, oShape.TopLeftCell.Address.ToString, True) <> 0 Then
                    oShape.Visible = Core.MsoTriState.msoFalse
                Else
                    ResizeShape(oShape)
                    ' The hyperlink has an empty address and covers the full merge area rather
                    ' than just the anchor cell.
                    sh.Hyperlinks.Add(oShape.TopLeftCell.MergeArea, "")
                    oShape.Visible = Core.MsoTriState.msoTrue
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Runs before an unmerge in two passes. The first pass moves visible in-range pictures onto
    ''' their merge area's first cell and hides them, and records which merge areas hold a locked
    ''' picture. The second pass locks every picture on the sheet whose merge area was recorded.
    ''' </summary>
    Public Sub BeforeUnMergePics(sh As Excel.Worksheet, rng As Excel.Range)
        If sh.Shapes.Count = 0 Then Return

        Dim r As Integer, c As Integer
        r = rng.Row : c = rng.Column
        Dim r1 As Integer, c1 As Integer
        r1 = r + rng.Rows.Count - 1 : c1 = c + rng.Columns.Count - 1

        Dim dic As New Dictionary(Of String, Boolean)
        Dim rngPics As Excel.Range
        Dim oShape As Excel.Shape
        For Each oShape In sh.Shapes
            If oShape.Type = Core.MsoShapeType.msoPicture OrElse oShape.Type = Core.MsoShapeType.msoLinkedPicture Then
                rngPics = oShape.TopLeftCell.MergeArea.Cells(1, 1)
                If (oShape.Type = Core.MsoShapeType.msoPicture Or oShape.Type = Core.MsoShapeType.msoLinkedPicture) _
                    AndAlso (oShape.TopLeftCell.Row >= r AndAlso oShape.TopLeftCell.Row <= r1 _
                                AndAlso oShape.TopLeftCell.Column >= c AndAlso oShape.TopLeftCell.Column <= c1) Then
                    ' Only visible pictures whose anchor differs from the merge area's first cell
                    ' are moved and hidden; a picture already on the first cell is left in place.
                    If oShape.Visible = Core.MsoTriState.msoTrue AndAlso rngPics.Address.ToString <> oShape.TopLeftCell.Address.ToString Then
                        oShape.Top = rngPics.Top
                        oShape.Left = rngPics.Left
                        oShape.Visible = Core.MsoTriState.msoFalse
                    End If
                    ' The dictionary is keyed by the address of the merge area's first cell, so a
                    ' merge area is recorded once however many locked pictures share it.
                    If oShape.Locked AndAlso (Not dic.ContainsKey(rngPics.Address.ToString)) Then
                        dic.Add(rngPics.Address.ToString, True)
                    End If
                End If
            End If
        Next
        ' This pass checks all pictures, not just those inside rng. A picture outside the range
        ' that shares a recorded merge area is also locked.
        If dic.Count > 0 Then
            For Each oShape In sh.Shapes
                If oShape.Type = Core.MsoShapeType.msoPicture OrElse oShape.Type = Core.MsoShapeType.msoLinkedPicture Then
                    rngPics = oShape.TopLeftCell.MergeArea.Cells(1, 1)
                    If dic.ContainsKey(rngPics.Address.ToString) Then
                        oShape.Locked = True
                    End If
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' After an unmerge, every in-range picture is resized, given an empty-address hyperlink on its
    ''' anchor cell's merge area and made visible again.
    ''' </summary>
    Public Sub AfterUnMergePics(sh As Excel.Worksheet, rng As Excel.Range)
        If sh.Shapes.Count = 0 Then Return
        Dim r As Integer, c As Integer
        r = rng.Row : c = rng.Column
        Dim r1 As Integer, c1 As Integer
        r1 = r + rng.Rows.Count - 1 : c1 = c + rng.Columns.Count - 1

        Dim oShape As Excel.Shape
        For Each oShape In sh.Shapes
            If (oShape.Type = Core.MsoShapeType.msoPicture Or oShape.Type = Core.MsoShapeType.msoLinkedPicture) _
                AndAlso (oShape.TopLeftCell.Row >= r AndAlso oShape.TopLeftCell.Row <= r1 _
                  AndAlso oShape.TopLeftCell.Column >= c AndAlso oShape.TopLeftCell.Column <= c1) Then
                ResizeShape(oShape)
                sh.Hyperlinks.Add(oShape.TopLeftCell.MergeArea, "")
                oShape.Visible = Core.MsoTriState.msoTrue
            End If
        Next
    End Sub

    Private Sub AddHyperlink(ByVal sh As Excel.Worksheet, ByVal rng As Excel.Range, ByVal adds As String, ByVal n As String, _
                            Optional useGivenAdds As Boolean = False, Optional onlySet As Boolean = False)
        '====================================================================================================================
        'Purpose    : 在指定的单元格Cell上设置超级链接
        'Inputs     : sh-拟设置超链接所在的工作表
        '             rng-拟设置超链接的单元格
        '             adds-单元格的内容
        '             n-待显示的内容
        '             useGivenAdds-是否优先使用adds指定的内容作为超链接地址,而不使用n里指定的内容
        'Notes      : 注意：如果要在合并单元格上设置超级链接，确保传入的rng是合并区域的首个单元格
        '             adds总是以文本方式存储
        'Date       : 7/3/06 ， 8/27/08 （修订Changed for Excel 2007）
        '====================================================================================================================
        '下面的代码段,解决对于那些在单元格内已经放置的文本有前导字符'时,
        '在前导字符前插入的是空格,而不是文本.
        If n <> "" Then rng.Value = ""
        ' With onlySet False, the cell's alignment and font are saved into the shared
        ' _formatBackup here and applied back after the link is added. This replaces any format
        ' stored earlier by GetStyleOfLinkCellOnFld.
        If Not onlySet Then SaveCellFormat(_formatBackup, rng)
        Dim addEx As String = "" '为了避免不必要的Excel vba（proc）警告
        If Len(adds) > 0 And adds = n Then
            addEx = adds
            If Not (InStr(LCase(adds), "http") > 0 Or InStr(LCase(adds), "ftp:") > 0 Or InStr(LCase(adds), "mailto:") > 0) Then
                If InStr(LCase(adds), "@") > 0 Then
                    addEx = "mailto:" + adds
                Else
                    addEx = "http://" + adds
                End If
            End If
        ElseIf useGivenAdds Then
            ' In any other case addEx stays empty, so the link gets only display text.
            addEx = adds
        End If
        Dim lnk As Excel.Hyperlink = Nothing
        Try '设置超链接的单元格TipText为非文本n,就无法设置超链接用以打开这些文件或地址,如：文档1-[手持].jpg
            ' n is passed in the TextToDisplay position of Hyperlinks.Add, with SubAddress and
            ' ScreenTip left out.
            lnk = sh.Hyperlinks.Add(rng, addEx, , , n)
        Catch ex As Exception
        End Try
        ' If the first Add threw, the link is added again with an empty address so the cell still
        ' shows n.
        If lnk Is Nothing Then lnk = sh.Hyperlinks.Add(rng, "", , , n)
        If Not onlySet Then ApplyCellFormat(_formatBackup, rng)
    End Sub

    ''' <summary>
    ''' Saves the format of one cell, found by 1-based worksheet index in the active workbook, into
    ''' _formatBackup for a later SetStyleOfLinkCellOnFld.
    ''' </summary>
    Public Sub GetStyleOfLinkCellOnFld(sheetId As Integer, r As Integer, c As Integer)
        Dim sh As Excel.Worksheet = ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(sheetId)
        Dim rng As Excel.Range = sh.Cells(r, c)
        SaveCellFormat(_formatBackup, rng)
    End Sub
    ''' <summary>
    ''' Writes the format saved in _formatBackup onto the rectangle from (r1,c1) to (r2,c2) of the
    ''' same worksheet in the active workbook.
    ''' </summary>
    Public Sub SetStyleOfLinkCellOnFld(sheetId As Integer, r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer)
        Dim sh As Excel.Worksheet = ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(sheetId)
        Dim rng As Excel.Range = sh.Range(sh.Cells(r1, c1), sh.Cells(r2, c2))
        RestoreCellFormat(_formatBackup, rng)
    End Sub
    ''' <summary>
    ''' CellFormat2 fields are reused under unrelated names. Owner holds HorizontalAlignment, Sheet
    ''' holds VerticalAlignment, Parent holds WrapText, Range holds Orientation, Workbook holds
    ''' AddIndent, Shape holds IndentLevel, Application holds ShrinkToFit, Index holds ReadingOrder
    ''' and Window holds MergeCells. ByRef lets these writes reach the caller's variable.
    ''' </summary>
    Private Sub SaveCellFormat(ByRef tc As CellFormat2, ByVal rng As Excel.Range)
        '拷贝超链接单元格的对齐方式和字体样式
        With rng
            tc.Owner = .HorizontalAlignment
            tc.Sheet = .VerticalAlignment
            tc.Parent = .WrapText
            tc.Range = .Orientation
            tc.Workbook = .AddIndent
            tc.Shape = .IndentLevel
            tc.Application = .ShrinkToFit
            tc.Index = .ReadingOrder
            tc.Window = .MergeCells
        End With
        With rng.Font
            ' Font data goes into Zoom for Name, Left for FontStyle, Top for Size, Width for
            ' Strikethrough, Height for Superscript and Tag for Subscript.
            tc.Zoom = .Name
            tc.Left = .FontStyle
            tc.Top = .Size
            tc.Width = .Strikethrough
            tc.Height = .Superscript
            tc.Tag = .Subscript
        End With
    End Sub
    ''' <summary>
    ''' Each property of the range's first cell is compared with the saved value, and the whole
    ''' range is written only when they differ. If the first cell already matches, the other cells
    ''' are not changed. Any exception is swallowed, so a failure partway leaves the earlier
    ''' properties applied.
    ''' </summary>
    Private Sub RestoreCellFormat(ByRef tc As CellFormat2, ByVal rng As Excel.Range)
        Try
            ' The first cell is read because a property read on a multi-cell range returns Null
            ' when the cells hold mixed values.
            Dim rngCopy As Excel.Range = rng.Cells(1, 1)
            With rng
                If Not rngCopy.HorizontalAlignment.Equals(tc.Owner) Then
                    .HorizontalAlignment = tc.Owner
                End If
                If Not rngCopy.VerticalAlignment.Equals(tc.Sheet) Then
                    .VerticalAlignment = tc.Sheet
                End If
                If Not rngCopy.WrapText.Equals(tc.Parent) Then
                    .WrapText = tc.Parent
                End If
                If Not rngCopy.Orientation.Equals(tc.Range) Then
                    .Orientation = tc.Range
                End If
                If Not rngCopy.AddIndent.Equals(tc.Workbook) Then
                    .AddIndent = tc.Workbook
                End If
                If Not rngCopy.IndentLevel.Equals(tc.Shape) Then
                    .IndentLevel = tc.Shape
                End If
                If Not rngCopy.ShrinkToFit.Equals(tc.Application) Then
                    .ShrinkToFit = tc.Application
                End If
                Dim r As Integer = rngCopy.ReadingOrder
                If Not r.Equals(tc.Index) Then .ReadingOrder = tc.Index
            End With
            Dim fontCopy As Excel.Font = rngCopy.Font
            With rng.Font
                If Not fontCopy.Name.Equals(tc.Zoom) Then
                    .Name = tc.Zoom
                End If
                If Not fontCopy.FontStyle.Equals(tc.Left) Then
                    .FontStyle = tc.Left
                End If
                If Not fontCopy.Size.Equals(tc.Top) Then
                    .Size = tc.Top
                End If
                If Not fontCopy.Strikethrough.Equals(tc.Width) Then
                    .Strikethrough = tc.Width
                End If
                If Not fontCopy.Superscript.Equals(tc.Height) Then
                    .Superscript = tc.Height
                End If
                If Not fontCopy.Subscript.Equals(tc.Tag) Then
                    .Subscript = tc.Tag
                End If
            End With
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Same mapping as RestoreCellFormat, but the current values are read from rng itself and there
    ''' is no exception handling. It is used on the single cell that AddHyperlink has just linked,
    ''' and it writes only the properties that differ.
    ''' </summary>
    Private Sub ApplyCellFormat(ByRef tc As CellFormat2, ByVal rng As Excel.Range)
        With rng
            If Not .HorizontalAlignment.Equals(tc.Owner) Then
                .HorizontalAlignment = tc.Owner
            End If
            If Not .VerticalAlignment.Equals(tc.Sheet) Then
                .VerticalAlignment = tc.Sheet
            End If
            If Not .WrapText.Equals(tc.Parent) Then
                .WrapText = tc.Parent
            End If
            If Not .Orientation.Equals(tc.Range) Then
                .Orientation = tc.Range
            End If
            If Not .AddIndent.Equals(tc.Workbook) Then
                .AddIndent = tc.Workbook
            End If
            If Not .IndentLevel.Equals(tc.Shape) Then
                .IndentLevel = tc.Shape
            End If
            If Not .ShrinkToFit.Equals(tc.Application) Then
                .ShrinkToFit = tc.Application
            End If
            Dim r As Integer = .ReadingOrder
            If Not r.Equals(tc.Index) Then .ReadingOrder = tc.Index
        End With
        With rng.Font
            If Not .Name.Equals(tc.Zoom) Then
                .Name = tc.Zoom
            End If
            If Not .FontStyle.Equals(tc.Left) Then
                .FontStyle = tc.Left
            End If
            If Not .Size.Equals(tc.Top) Then
                .Size = tc.Top
            End If
            If Not .Strikethrough.Equals(tc.Width) Then
                .Strikethrough = tc.Width
            End If
            If Not .Superscript.Equals(tc.Height) Then
                .Superscript = tc.Height
            End If
            If Not .Subscript.Equals(tc.Tag) Then
                .Subscript = tc.Tag
            End If
        End With
    End Sub
#Region "对FillPromptCell的操作"
    ''' <summary>
    ''' Drops every cached fill-prompt entry whose key belongs to the given workbook. The last three
    ''' hyphen-separated parts are sheet, row and column, so the rest is joined back into the name.
    ''' For example, "my-book.xlsx-1-3-4" yields "my-book.xlsx".
    ''' </summary>
    Private Sub RemoveCachedStyles(ByVal wbName As String)
        Dim k() As String
        Dim lst As New List(Of String)
        For Each kvp As KeyValuePair(Of String, Tuple(Of String, ControlInfo)) In _controlRegistry
            k = kvp.Key.Split("-"c)
            If String.Join("-", k, 0, k.Length - 3) = wbName Then lst.Add(kvp.Key)
        Next
        ' Keys are gathered first and removed after the loop so the collection is not changed
        ' while it is being enumerated.
        For Each s As String In lst
            _controlRegistry.Remove(s)
        Next
    End Sub
    ''' <summary>
    ''' Stores the cell's italic flag and font color, together with the prompt text, under a key
    ''' built from the active workbook name, sheet index, row and column. A repeated call for the
    ''' same cell replaces the earlier entry.
    ''' </summary>
    Public Sub CacheStyleOfFillPromptCellOnFld(fillPrompt As String, sheetId As Integer, r As Integer, c As Integer)
        Dim sh As Excel.Worksheet = ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(sheetId)
        Dim rng As Excel.Range = sh.Cells(r, c)
        Dim sub_clCopyFont As ControlInfo
        SaveFontFormat(sub_clCopyFont, rng)
        Dim k As String
        k = ExcelHost.ExcelApplication.ActiveWorkbook.Name & "-" & sheetId & "-" & r & "-" & c
        If _controlRegistry.ContainsKey(k) Then
            _controlRegistry(k) = Tuple.Create(fillPrompt, sub_clCopyFont)
        Else
            _controlRegistry.Add(k, Tuple.Create(fillPrompt, sub_clCopyFont))
        End If
    End Sub
    ''' <summary>
    ''' Previous receives Font.Italic and Current receives Font.Color.
    ''' </summary>
    Private Sub SaveFontFormat(ByRef tc As ControlInfo, ByVal rng As Excel.Range)
        With rng.Font
            tc.Previous = .Italic
            tc.Current = .Color
        End With
    End Sub
#End Region

End Class
