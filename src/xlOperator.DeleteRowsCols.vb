' Deletes or clears rows or columns of a worksheet through Excel interop, and also gathers
' per-character font data and row and column sizes as XML, caches shapes, and toggles window
' display settings. DeleteRC gets span bounds from ComputeSpanBounds, clears the first and last
' lines with ClearLinesAndShapes, copies a line format onto them, and only when bBorder is set
' removes lines through DeleteAndRestoreFormulas, then reselects the cell that was active before.
' GetShapeXml refills _cellCache, which GetShapeObject reads, so GetShapeXml must run before any
' lookup. AdjustUi_ saves clipboard text before changing display settings and writes it back if
' anything changed.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel


Partial Public Class xlOperator
    Inherits System.Runtime.InteropServices.StandardOleMarshalObject

#Region "IOperator"

#Region "与调整菜单的界面相关"

    ''' <summary>
    ''' 移动与单元格内容同名的图片并清除该单元格
    ''' </summary>
    Private Sub ClearCellsAndMoveShapes(ByVal rcFlag As CESEnum_TabStyle, ByVal c As Worksheet, ByVal fr As Integer, ByVal toR As Integer)
        Dim rng As Range
        Dim shp As Shape
        ' A sheet with no shapes has no picture to move, so the scan is skipped.
        If c.Shapes.Count = 0 Then
            Return
        End If
        ' The sign of step1 sets the move direction: +1 (down or right) when fr > toR, otherwise
        ' -1.
        Dim step1 As Integer = IIf(fr > toR, 1, -1)
        Dim rng1 As Excel.Range
        ' Only line toR is scanned, across the used range, so cells outside the used area are
        ' never checked.
        If (rcFlag = CESEnum_TabStyle.byRow) Then
            Dim sC As Integer = c.UsedRange.Column
            Dim eC As Integer = sC + c.UsedRange.Columns.Count - 1
            rng1 = c.Range(c.Cells(toR, sC), c.Cells(toR, eC))
        Else
            Dim sR As Integer = c.UsedRange.Row
            Dim eR As Integer = sR + c.UsedRange.Rows.Count - 1
            rng1 = c.Range(c.Cells(sR, toR), c.Cells(eR, toR))
        End If
        For Each rng In rng1.Cells
            ' Only the top-left cell of a merged block passes, so each merged block is handled
            ' once.
            If rng.Row = rng.MergeArea.Row And rng.Column = rng.MergeArea.Column Then
                If rng.HasFormula Then
                    Continue For
                End If
                ' Error values are skipped because they cannot be converted into a shape name.
                If IsError(DirectCast(rng.Cells(1, 1), Range).Value) Then
                    Continue For
                End If
                Dim cmtName As String = DirectCast(rng.Cells(1, 1), Range).Value
                For Each shp In c.Shapes
                    If shp.Name = cmtName Then
                        If (shp.Type = Microsoft.Office.Core.MsoShapeType.msoPicture) OrElse (shp.Type = Microsoft.Office.Core.MsoShapeType.msoLinkedPicture) Then
                            ' A picture counts only if its anchor cell's merge area starts at this
                            ' cell, so a same-named picture elsewhere is left alone.
                            If DirectCast(shp.TopLeftCell.MergeArea.Cells(1, 1), Range).Row = DirectCast(rng.Cells(1, 1), Range).Row AndAlso DirectCast(shp.TopLeftCell.MergeArea.Cells(1, 1), Range).Column = DirectCast(rng.Cells(1, 1), Range).Column Then
                                If rcFlag = CESEnum_TabStyle.byRow Then
                                    ' Distance is the height of rows fr through toR+step1,
                                    ' truncated by CInt. Example: fr=10, toR=5 gives step1=1, so
                                    ' the range is rows 6 to 10 and the picture moves down by
                                    ' their height.
                                    shp.IncrementTop(CInt((DirectCast(c.Rows(fr & ":" & toR + step1), Range).Height)) * step1)
                                Else
                                    shp.IncrementLeft(CInt(c.Range(c.Columns(fr), c.Columns(toR + step1)).Width) * step1)
                                End If
                                If rng.MergeCells Then
                                    rng.MergeArea.ClearContents()
                                Else
                                    rng.ClearContents()
                                End If
                                ' Only the first matching picture is moved and cleared for each
                                ' cell.
                                Exit For
                            End If
                        End If
                    End If
                Next
            End If
        Next

    End Sub


    Public Function DeleteRC(ByVal rcFlag As CESEnum_TabStyle, ByVal shIdx As Integer, _
                             ByVal baseRc As Integer, ByRef num As Integer, ByVal topRC As Integer, ByVal bottomRC As Integer, ByVal StartRC As Integer, _
                             Optional ByRef bclearFstRow As Boolean = False, Optional ByRef bclearLstRow As Boolean = False, _
                             Optional ByRef RCForCopytoFstRow As Integer = 0, Optional ByRef RCForCopytoLstRow As Integer = 0) As Boolean Implements IOperator.DeleteRC
        Dim bBorder = False

        Dim newBottomRC As Integer
        Dim baseBorderRc As Integer
        ' The active cell is recorded before any deletion so that it can be reselected afterwards.
        Dim addr As String = ExcelHost.ExcelApplication.ActiveCell.Address()
        ' The flags and bounds tested below (bBorder, baseBorderRc, newBottomRC and the clear and
        ' copy settings) are the values passed in this call.
        ComputeSpanBounds(baseRc, num, topRC, bottomRC, bclearFstRow, bclearLstRow, RCForCopytoFstRow, bBorder, baseBorderRc, newBottomRC, RCForCopytoLstRow)
        Dim c As Worksheet = ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(shIdx)

        If bclearFstRow = True Then
            ClearLinesAndShapes(rcFlag, c, topRC, topRC, StartRC, True)
        End If

        ' A format copy happens only when a positive source line was supplied; zero means the
        ' cleared line keeps no copied format.
        If bclearFstRow = True And RCForCopytoFstRow > 0 Then
            CopyLineFormat(rcFlag, c, topRC, RCForCopytoFstRow)
        End If

        If bclearLstRow = True Then
            ClearLinesAndShapes(rcFlag, c, bottomRC, bottomRC, StartRC, True)
            If (RCForCopytoLstRow > 0) Then
                CopyLineFormat(rcFlag, c, bottomRC, RCForCopytoLstRow)
            End If
        End If

        ' With no border span, the result comes from clearing alone and no rows or columns are
        ' deleted.
        If bBorder = False Then
            Return True
        Else
            If Not DeleteAndRestoreFormulas(rcFlag, c, baseBorderRc, newBottomRC, bottomRC, StartRC) Then
                Return False
            End If
            ' Reselection errors are swallowed; if the active sheet is not a Worksheet, TryCast
            ' gives Nothing and the failure is caught here.
            Try
                With TryCast(ExcelHost.ExcelApplication.ActiveSheet, Worksheet)
                    .Range(addr).Select()
                End With
            Catch ex As System.Exception
            End Try
        End If
        Return True
    End Function

    Private Function DeleteAndRestoreFormulas(ByVal rcFlag As CESEnum_TabStyle, ByVal c As Worksheet, ByVal baseBorderRc As Integer, ByVal newBottomRC As Integer, ByVal bottomRC As Integer, ByVal StartRC As Integer) As Boolean

        Dim j As Integer
        Dim k As Integer
        Dim formula As String
        Dim bArry As Boolean
        Dim rng As Range
        Dim shtC As Integer
        Dim shtR As Integer

        ' Despite their names, shtC..shtR hold the cross-axis range: columns in row mode and rows
        ' in column mode, from max(StartRC, first used) to the last used index.
        If rcFlag = CESEnum_TabStyle.byRow Then ''行模式
            shtC = IIf((StartRC >= c.UsedRange.Column), StartRC, c.UsedRange.Column)
            shtR = c.UsedRange.Column + c.UsedRange.Columns.Count - 1
        ElseIf rcFlag = CESEnum_TabStyle.byCol Then
            shtC = IIf((StartRC >= c.UsedRange.Row), StartRC, c.UsedRange.Row)
            shtR = c.UsedRange.Row + c.UsedRange.Rows.Count - 1
        End If
        ' Row 0 holds the cross-axis position, row 1 the R1C1 formula and row 2 the array flag.
        ' There is one slot per position plus one spare.
        Dim arries(,) As Object = New Object(2, shtR - shtC + 1) {}
        ' count stays -1 when no formula is found, so the restore loop below runs zero times.
        Dim count As Integer = -1

        For k = shtC To shtR

            If rcFlag = CESEnum_TabStyle.byRow Then
                rng = c.Cells(baseBorderRc, k)
            Else
                rng = c.Cells(k, baseBorderRc)
            End If

            ' Formulas are kept in R1C1 form so that, when applied to other lines, they keep the
            ' same relative references.
            If rng.HasFormula Then
                count += 1
                arries(0, count) = k
                arries(1, count) = rng.FormulaR1C1
                arries(2, count) = rng.HasArray
            End If
        Next k

        ' Lines baseBorderRc..newBottomRC are cleared before deletion, with StartRC passed as 0.
        ClearLinesAndShapes(rcFlag, c, baseBorderRc, newBottomRC, 0, False)

        Dim rng2 As Excel.Range
        If rcFlag = CESEnum_TabStyle.byRow Then
            rng2 = c.Rows(baseBorderRc & ":" & newBottomRC)
        Else
            rng2 = c.Range(c.Columns(baseBorderRc), c.Columns(newBottomRC))
        End If
        ' Deletion shifts the later lines up or left by newBottomRC - baseBorderRc + 1.
        rng2.Delete()
        Dim flag = True
        ' Clamps the restore range to bottomRC minus the deleted count. Example: base 5 and end 7
        ' delete 3 lines; with bottomRC 20 the limit is 17, so the end stays 7.
        If (newBottomRC > bottomRC - (newBottomRC - baseBorderRc + 1)) Then
            newBottomRC = bottomRC - (newBottomRC - baseBorderRc + 1)
        End If
        For k = 0 To count
            Dim n As Integer = CInt(arries(0, k))
            formula = CStr(arries(1, k))
            bArry = CBool(arries(2, k))
            For j = baseBorderRc To newBottomRC
                If rcFlag = CESEnum_TabStyle.byRow Then
                    rng = CType(c.Cells(j, n), Excel.Range)
                Else
                    rng = CType(c.Cells(n, j), Excel.Range)
                End If
                ' Only cells that already hold a formula are overwritten. A plain formula is
                ' replaced only when its A1 text contains no "$".
                If rng.HasFormula Then
                    If bArry = True Then
                        rng.FormulaArray = formula
                    ElseIf (rng.Formula.ToString.IndexOf("$") < 0) Then
                        rng.FormulaR1C1 = formula
                    End If
                End If
            Next j

        Next k

        ExcelHost.ExcelApplication.CutCopyMode = XlCutCopyMode.xlCopy
        If IsArray(arries) Then
            arries = Nothing
        End If
        ' flag is never changed, so the function returns True whenever it finishes without an
        ' exception.
        Return flag
    End Function

    ''' <summary>获取设置过字体的单元格信息</summary>
    ''' <param name="arrFormat">字体信息</param>
    ''' <param name="num">符合条件的信息个数</param>
    Public Sub getFont(ByVal rcFlag As CESEnum_TabStyle, ByVal sheetId As Integer, _
                       ByVal r1 As Integer, ByVal r2 As Integer, ByVal c1 As Integer, ByVal c2 As Integer, ByRef arrFormat(,) As Object, ByRef num As Integer) Implements IOperator.getFont
        Dim c As Worksheet
        Dim b As Boolean
        Dim len As Integer
        Dim i As Integer
        Dim rng As Excel.Range
        Dim root As Xml.XmlElement
        Dim childRoot As Xml.XmlElement
        c = CType(ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(sheetId), Worksheet)
        rng = c.Range(c.Cells(r1, c1), c.Cells(r2, c2))
        Dim Xnum As Integer = 0

        ' b is True in simple mode or when the range is one cell; then only the first non-empty
        ' cell is recorded.
        b = If(Not (rcFlag = CESEnum_TabStyle.simple) AndAlso ((r1 <> r2) OrElse (c1 <> c2)), False, True)
        Dim OnlyChecktheFirstcell As Boolean = False
        For Each rngCell As Range In rng
            ' The value always comes from the top-left cell of the merge area, so every cell in a
            ' merged block sees that block's text.
            If (OnlyChecktheFirstcell = False AndAlso (DirectCast(rngCell.MergeArea.Cells(1, 1), Range).Value2 IsNot Nothing AndAlso Not String.IsNullOrEmpty(CStr(DirectCast(rngCell.MergeArea.Cells(1, 1), Excel.Range).Value2)))) Then
                ' In row mode only cells in their merge area's first column qualify, and in column
                ' mode only cells in its first row, so a merged block is not recorded once per
                ' spanned cell.
                If (b = True) Or (rcFlag = CESEnum_TabStyle.byRow And rngCell.MergeArea.Column = rngCell.Column) Or (rcFlag = CESEnum_TabStyle.byCol And rngCell.MergeArea.Row = rngCell.Row) Then
                    childRoot = _xmlDocument.CreateElement("Fonts")
                    len = CStr(DirectCast(rngCell.MergeArea.Cells(1, 1), Excel.Range).Value2).Length
                    Xnum += 1
                    ' ReDim Preserve widens the second dimension only. Because Xnum starts at 1,
                    ' index 0 is never filled.
                    ReDim Preserve arrFormat(2, Xnum)
                    ' One Font element is written for each character, with a 1-based position
                    ' stored in attribute i.
                    For i = 1 To len
                        root = _xmlDocument.CreateElement("Font")
                        childRoot.AppendChild(root)
                        With DirectCast(rngCell.MergeArea.Cells(1, 1), Excel.Range).Characters(i, 1).Font
                            root.SetAttribute("Name", .Name) '获取字体名称
                            root.SetAttribute("FontStyle", .FontStyle) '字体风格
                            root.SetAttribute("Size", .Size) '字体大小
                            root.SetAttribute("Strikethrough", IIf(.Strikethrough, 1, 0)) '是否有删除水平线
                            root.SetAttribute("Superscript", IIf(.Superscript, 1, 0)) '是否是上标
                            root.SetAttribute("Subscript", IIf(.Subscript, 1, 0)) '是否做下标
                            root.SetAttribute("Color", .Color) '颜色
                            root.SetAttribute("i", i)
                        End With
                    Next

                    arrFormat(0, Xnum) = rngCell.Row
                    arrFormat(1, Xnum) = rngCell.Column
                    ' Row and column are those of the scanned cell, not of its merge area's
                    ' top-left cell.
                    arrFormat(2, Xnum) = CStr(childRoot.OuterXml)
                    If b = True Then
                        OnlyChecktheFirstcell = True
                        Exit For
                    End If

                End If

            End If

        Next rngCell
        ' num reports how many entries were filled, at indexes 1 through num.
        num = Xnum
    End Sub

    ''' <summary>
    ''' 获取行高，列宽
    ''' </summary>
    Public Sub GetRowColSize(ByRef root As String, ByVal sh As Integer) Implements IOperator.GetRowColSize
        Dim OwnXmlDoc As Xml.XmlDocument
        Dim cnode As Xml.XmlNode
        Dim sheet1 As Worksheet
        OwnXmlDoc = New Xml.XmlDocument
        OwnXmlDoc.LoadXml(root)
        Dim rootEl As Xml.XmlElement = OwnXmlDoc.DocumentElement
        ' The XPath picks the att element whose parent sh has attribute i equal to the sheet
        ' index.
        Dim parent As Xml.XmlElement = CType(rootEl.SelectSingleNode("WebContent/bk/sh/att[../@i=" & sh & "]"), Xml.XmlElement)

        sheet1 = CType(ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(sh), Worksheet)

        ''获取标准行信息
        cnode = parent.SelectSingleNode("standard")
        ' The height and width on the standard node are passed as the default sizes.
        ChartXmlExporter.WriteRowHeights(parent, sheet1, CDbl(cnode.Attributes.GetNamedItem("height").Value), rootEl.OwnerDocument)
        ChartXmlExporter.WriteColumnWidths(parent, sheet1, CDbl(cnode.Attributes.GetNamedItem("width").Value), rootEl.OwnerDocument)
        ' The ByRef input string is replaced with the updated XML.
        root = rootEl.OuterXml
        OwnXmlDoc = Nothing
    End Sub

    Public Function GetShapeXml(ByVal IsAll As Boolean) As String Implements IOperator.GetShapeXml
        ' The cache is cleared on every rebuild, so entries from earlier calls cannot be returned.
        _cellCache.Clear()
        Return OfficeAddInHelper.BuildShapeXml(IsAll, _cellCache)
    End Function

    Public Function GetShapeObject(ByVal id As String) As Object Implements IOperator.GetShapeObject
        ' An empty cache returns Nothing rather than looking up the key.
        If _cellCache.Count = 0 Then
            Return Nothing
        End If
        Return _cellCache(id)
    End Function

    Public Sub AdjustUi_(ByVal hideHead As Boolean, ByVal hideGrid As Boolean, Optional ByVal hideEditBox As Boolean = False)
        Dim changed As Boolean = False
        Dim hasClipboard As Boolean
        ' A non-zero CutCopyMode means a copy or cut is pending; its text is saved so it can be
        ' written back if a setting changes.
        Dim cutMode As XlCutCopyMode = ExcelHost.ExcelApplication.Application.CutCopyMode
        Dim clipText As String = ""
        If cutMode <> 0 Then
            clipText = CesClipBoard.GetClipboardText()
            hasClipboard = True
        End If
        Dim needsChange As Boolean
        Dim refreshWasOn As Boolean
        Dim eventsWereOn As Boolean
        Dim sheetIndex As Integer
        Dim sheet As Worksheet
        Dim activeWin As Excel.Window
        ' Only case books change headings and gridlines on each sheet; other books only sync the
        ' formula bar with _toolbarState.Locked.
        If CustomUIState.BookType = CESEnum_BookType.BkCase Then
            activeWin = ExcelHost.ExcelApplication.ActiveWindow
            ' The active window is checked first, so sheets are cycled only when its settings
            ' differ from the target.
            If activeWin.DisplayHeadings <> (Not hideHead) OrElse activeWin.DisplayGridlines <> (Not hideGrid) Then
                needsChange = True
            End If
            activeWin = Nothing
            If needsChange Then
                ' Events and screen updating are turned off while sheets are activated, and are
                ' turned back on later only if they were on before.
                eventsWereOn = EnableEvent(False)
                refreshWasOn = screenRefresh(False)
                sheetIndex = CType(ExcelHost.ExcelApplication.ActiveSheet, Worksheet).Index
                For Each sheet In ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets
                    ' Headings and gridlines apply to the sheet shown in the window, so each sheet
                    ' must be activated before it is set.
                    DirectCast(sheet, _Worksheet).Activate()
                    With ExcelHost.ExcelApplication.ActiveWindow
                        If .DisplayHeadings <> (Not hideHead) Then
                            .DisplayHeadings = Not hideHead
                            changed = True
                        End If
                        If .DisplayGridlines <> (Not hideGrid) Then
                            .DisplayGridlines = Not hideGrid
                            changed = True
                        End If
                    End With
                Next
                ' The sheet that was active before the loop is activated again.
                If TryCast(ExcelHost.ExcelApplication.ActiveSheet, Worksheet).Index <> sheetIndex Then
                    TryCast(ExcelHost.ExcelApplication.ActiveWorkbook.Sheets(sheetIndex), _Worksheet).Activate()
                End If
                If eventsWereOn Then
                    EnableEvent(True)
                End If
                If refreshWasOn Then
                    screenRefresh(True)
                End If
            End If
            If ExcelHost.ExcelApplication.Application.DisplayFormulaBar <> (Not hideEditBox) Then
                ExcelHost.ExcelApplication.Application.DisplayFormulaBar = Not hideEditBox
                changed = True
            End If
        ElseIf ExcelHost.ExcelApplication.Application.DisplayFormulaBar <> _toolbarState.Locked Then
            ExcelHost.ExcelApplication.Application.DisplayFormulaBar = _toolbarState.Locked
            changed = True
        End If
        If changed Then
            If hasClipboard Then
                CesClipBoard.SetClipboardText(clipText)
            End If
        End If
    End Sub
#End Region


#End Region


End Class
