' Workbook and worksheet protection, cleanup of sheet-level names, per-character font restoring,
' locating field ranges, merging runs of equal cells, and fitting pictures into merged cells for
' the Excel automation object. ProtectBook protects the workbook structure and then calls
' ProtectWorksheet for each requested sheet, leaving the active sheet until last.
' setFldRCByXlsFile finds a field's block through a sheet-level name with the "_ESF" prefix, and
' RemoveDtNames deletes such "_ES" names again. setMerge turns off events and alerts, merges runs
' of equal values in batches, and restores both settings on every path. ResizeShape fits a shape
' inside the merge area of its top-left cell.
Imports Microsoft.Office.Interop.Excel
Imports EXCEL = Microsoft.Office.Interop.Excel

Partial Public Class xlOperator
    Inherits System.Runtime.InteropServices.StandardOleMarshalObject
    Implements IOperator

    '当前表单的保护密码
    '保护表单
    Public Function ProtectBook(ByVal sheetIds As String, ByVal pwd As String, ByVal SelLockedCell As Boolean, ByVal setFormat As Boolean, Optional ByVal fileName As String = "", Optional ByRef sheetIdsProtected As String = "") As Boolean Implements IOperator.ProtectBook
        ' Becomes True once the active sheet's index is among the requested ids, so that sheet can
        ' be protected after all the others.
        Dim bFound As Boolean
        ProtectBook = False
        ' The stored password changes only when a non-empty one is passed.
        If Not String.IsNullOrEmpty(pwd) Then _protectPassword = pwd
        Try
            Dim wb As Excel.Workbook = Nothing
            ' With a file name, an open workbook of that name is looked up and False is returned
            ' if the lookup throws; otherwise the active workbook is used.
            If fileName <> "" Then
                Try
                    wb = ExcelApplication.Workbooks.Item(fileName)
                Catch ex As Exception
                    Return False
                End Try
            Else
                wb = ExcelApplication.ActiveWorkbook
            End If
            ' Protects the workbook structure before any sheet is touched.
            wb.Protect(pwd, True)
            Dim actSheetIndex As Integer = CType(wb.ActiveSheet, Worksheet).Index
            ' In this mode nothing is protected in the loop: the active sheet's index is added to
            ' sheetIdsProtected, and False is returned if it is already there, so each sheet is
            ' handled once per call.
            If bShPtInfMode Then  '记录状态情况下,每次只执行一个隐藏sheet
                If sheetIds = "*" OrElse PubFunc.ItemExists(actSheetIndex, sheetIds, ",") Then
                    If PubFunc.ItemExists(actSheetIndex, sheetIdsProtected, ",") Then Return False
                    bFound = True
                    PubFunc.AppItemToList(actSheetIndex, sheetIdsProtected, ",", False)
                End If
            Else
                ' "*" means every worksheet, walked by 1-based index, skipping the active one.
                If sheetIds = "*" Then
                    For i As Integer = 1 To wb.Worksheets.Count
                        If i <> actSheetIndex Then
                            If Me.ProtectWorksheet(i, pwd, SelLockedCell, setFormat, wb) Then ProtectBook = True
                        Else
                            bFound = True
                        End If
                    Next
                Else
                    ' Ids are comma-separated sheet indexes such as "1,3"; a non-numeric item
                    ' makes CInt throw, which is logged, and the function returns whatever result
                    ' it had set so far.
                    Dim arr() As String = Split(sheetIds, ",")
                    For i As Integer = 0 To UBound(arr)
                        If CInt(arr(i)) <> actSheetIndex Then
                            If Me.ProtectWorksheet(CInt(arr(i)), pwd, SelLockedCell, setFormat, wb) Then ProtectBook = True
                        Else
                            bFound = True
                        End If
                    Next
                End If
                ' Outside the recording mode the whole requested list is reported back as
                ' protected.
                sheetIdsProtected = sheetIds
            End If
            If bFound Then  '当前工作簿最后锁定
                ' The result is True if at least one sheet became protected here, including this
                ' final one.
                If Me.ProtectWorksheet(actSheetIndex, pwd, SelLockedCell, setFormat, wb) Then ProtectBook = True
            End If
        Catch ex As Exception
            ' Errors are logged rather than rethrown.
            WriteLog(ex, "ESClient10 AddIn")
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when this call protects the sheet; a sheet whose contents are already
    ''' protected is left unchanged and yields False.
    ''' </summary>
    Private Function ProtectWorksheet(ByVal shIndex As Integer, ByVal pwd As String, ByVal SelLockedCell As Boolean, ByVal setFormat As Boolean, ByVal wb As Excel.Workbook) As Boolean
        Dim sh As Worksheet = wb.Worksheets(shIndex)
        If sh.ProtectContents Then Exit Function
        ' SelLockedCell True lets any cell be selected; False limits selection to unlocked cells.
        If SelLockedCell Then
            sh.EnableSelection = XlEnableSelection.xlNoRestrictions
        Else
            sh.EnableSelection = XlEnableSelection.xlUnlockedCells
        End If
        Dim dw As Boolean = True
        ' UserInterfaceOnly lets code still edit the sheet while the user cannot. Sorting,
        ' filtering, pivot tables and hyperlinks stay allowed, and formatting of cells, rows and
        ' columns follows setFormat.
        sh.Protect(pwd, _
            DrawingObjects:=dw, _
            Contents:=True, _
            Scenarios:=True, _
            UserInterfaceOnly:=True, _
            AllowFormattingCells:=setFormat, _
            AllowFormattingColumns:=setFormat, _
            AllowFormattingRows:=setFormat, _
            AllowInsertingHyperlinks:=True, _
            AllowSorting:=True, _
            AllowFiltering:=True, _
            AllowUsingPivotTables:=True)
        ' Keeps outline grouping usable on the protected sheet.
        sh.EnableOutlining = True
        If sh.ProtectContents Then Return True
    End Function

    ''' <summary>
    ''' Returns True only if the sheet was protected and is unprotected afterwards; an already
    ''' unprotected sheet yields False.
    ''' </summary>
    Private Function UnprotectWorksheet(ByVal shIndex As Integer, ByVal pwd As String, ByVal wb As Excel.Workbook) As Boolean
        Dim sh As Worksheet = wb.Worksheets(shIndex)
        If Not sh.ProtectContents Then Exit Function   '已取消保护
        ' The active sheet index is recorded first and reactivated if Unprotect changed which
        ' sheet is active.
        Dim actSheetIndex As Integer = TryCast(ExcelApplication.ActiveSheet, Worksheet).Index
        sh.Unprotect(pwd)
        If actSheetIndex <> TryCast(ExcelApplication.ActiveSheet, Worksheet).Index Then
            TryCast(ExcelApplication.ActiveWorkbook.Sheets(actSheetIndex), Worksheet).Activate()
        End If
        If Not sh.ProtectContents Then Return True
    End Function

    '移除es对象-命名区域
    Public Sub RemoveDtNames() Implements IOperator.RemoveDtNames
        Dim names As Excel.Names
        Dim name As Excel.Name
        Dim nm As String
        Dim pos As Integer
        ' Only names scoped to a worksheet are seen here, and these take the form "Sheet!name".
        ' Any that contain "!_ES" are deleted, which includes the "_ESF" field names that
        ' setFldRCByXlsFile looks up.
        For Each sh As Worksheet In ExcelApplication.ActiveWorkbook.Worksheets
            names = sh.Names
            For Each name In names
                nm = name.Name
                pos = InStrRev(nm, "!_ES")
                If pos > 0 Then
                    name.Delete()
                End If
            Next
        Next
    End Sub

    Public Sub ResetReferenceStyle() Implements IOperator.ResetReferenceStyle
        ' The setting is written only when it differs from A1.
        If ExcelApplication.ReferenceStyle <> XlReferenceStyle.xlA1 Then ExcelApplication.ReferenceStyle = XlReferenceStyle.xlA1
    End Sub

    ''' <summary>
    ''' Data holds Font elements keyed by a 1-based character position in attribute i. For example,
    ''' with cell text "abc" and a single Font i='2', only the "b" gets that element's name, style,
    ''' size, effects and color. The result is never set, so the function returns False.
    ''' </summary>
    Public Function setFldFormat(ByVal shIdx As Integer, ByVal r As Integer, ByVal c As Integer, ByVal Data As String) As Boolean Implements IOperator.setFldFormat
        If ExcelApplication.ActiveWorkbook Is Nothing Then Exit Function
        ' Invalid sheet indexes, a missing workbook and an empty cell all leave the cell
        ' untouched.
        If shIdx <= 0 OrElse shIdx > ExcelApplication.ActiveWorkbook.Sheets.Count Then Exit Function
        Dim sh As Worksheet = ExcelApplication.ActiveWorkbook.Sheets(shIdx)
        Dim rg As Range = sh.Cells(r, c)
        If rg Is Nothing Then Exit Function
        Dim traceString As String = CType(rg.Cells(1, 1).Value2, String)
        If traceString Is Nothing Then Exit Function
        Dim txtLength As Integer = traceString.Length
        If txtLength = 0 Then Exit Function
        Try
            ' Clearing the resolver keeps LoadXml from fetching external resources; a parse
            ' failure is swallowed.
            _xmlDocument.XmlResolver = Nothing
            _xmlDocument.LoadXml(Data)
        Catch ex As Exception
        End Try
        Dim txtNodes As Xml.XmlElement = _xmlDocument.DocumentElement
        If txtNodes Is Nothing Then Exit Function
        Dim txtNode As Xml.XmlElement
        ' One lookup per character position; positions with no Font element keep their current
        ' format.
        For i As Integer = 1 To txtLength
            txtNode = txtNodes.SelectSingleNode("Font[@i='" & i & "']")
            If Not txtNode Is Nothing Then
                With rg.Characters(i, 1).Font
                    .Name = txtNode.GetAttribute("Name")
                    .FontStyle = txtNode.GetAttribute("FontStyle")
                    .Size = txtNode.GetAttribute("Size")
                    ' The flag attributes must parse as Booleans, so a missing or malformed
                    ' attribute throws out of the method.
                    .Strikethrough = CBool(txtNode.GetAttribute("Strikethrough"))
                    .Superscript = CBool(txtNode.GetAttribute("Superscript"))
                    .Subscript = CBool(txtNode.GetAttribute("Subscript"))
                    .Color = txtNode.GetAttribute("Color")
                End With
            End If
        Next
    End Function

    '获取当前工作表下模板所在的行列 fldId 填报字段，相当于 fldId = GI_NodeId
    Public Function setFldRCByXlsFile(ByVal shIdx As Integer, ByVal fldId As Integer, ByRef r1 As Integer, ByRef c1 As Integer, ByRef r2 As Integer, ByRef c2 As Integer, ByVal tabStyle As CESEnum_TabStyle, Optional ByVal extRows As Boolean = True, Optional ByRef notFindFld As Boolean = False) As Boolean Implements IOperator.setFldRCByXlsFile
        Dim nm As Name
        Dim rg As Range
        Dim sh As Worksheet
        Try
            sh = ExcelApplication.ActiveWorkbook.Sheets(shIdx)
            ' The field's block is found through the sheet-level name "_ESF" followed by the field
            ' id, so id 7 uses "_ESF7".
            nm = sh.Names.Item("_ESF" & fldId)
            rg = nm.RefersToRange
            With rg
                r1 = .Row
                c1 = .Column
                r2 = .Row + .Rows.Count - 1
                c2 = .Column + .Columns.Count - 1
            End With
            Return True
        Catch ex As Exception
            ' If the name is missing, the ByRef bounds passed in are the starting point. Simple
            ' and cross tables return False; byRow grows r2 and byCol grows c2 while the next cell
            ' holds a value.
            If extRows Then
                If tabStyle = CESEnum_TabStyle.simple OrElse tabStyle = CESEnum_TabStyle.cross Then Return False
                Dim r As Long
                Dim c As Long
                Dim v As Object
                sh = ExcelApplication.ActiveWorkbook.Sheets(shIdx)
                Do
                    Dim bEmpty As Boolean = True
                    If tabStyle = CESEnum_TabStyle.byRow Then
                        r = r2 + 1
                        c = c1
                    ElseIf tabStyle = CESEnum_TabStyle.byCol Then
                        r = r1
                        c = c2 + 1
                    End If
                    rg = sh.Cells(r, c)
                    v = rg.Value2
                    ' A numeric zero counts as empty, so a 0 in the next cell ends the growth just
                    ' like a blank cell.
                    If IsNumeric(v) Then '相同字段在模板中可能填写序号
                        If v <> 0 Then bEmpty = False
                    Else
                        If CStr(v) <> "" Then bEmpty = False
                    End If
                    ' Example (byRow, r2=5): if row 6 in column c1 holds "x" and row 7 is blank,
                    ' r2 becomes 6 and the loop stops.
                    If bEmpty Then
                        Exit Do
                    Else
                        If tabStyle = CESEnum_TabStyle.byRow Then
                            r2 += 1
                        ElseIf tabStyle = CESEnum_TabStyle.byCol Then
                            c2 += 1
                        End If
                    End If
                Loop
            End If
            ' The caller is told the name was missing, yet still gets True with the passed-in or
            ' grown bounds.
            notFindFld = True
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Flag 2 merges vertical runs of equal values in the first column, each block spanning columns
    ''' c1..c2; flag 3 merges horizontal runs in the first row, each block spanning rows r1..r2. An
    ''' optional depend range must also match for rows or columns to join a run.
    ''' </summary>
    Public Sub setMerge(ByVal flag As Integer, ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer, Optional ByVal withLink As Boolean = False, Optional ByVal dependR1 As Integer = 0, Optional ByVal dependC1 As Integer = 0, Optional ByVal dependR2 As Integer = 0, Optional ByVal dependC2 As Integer = 0, Optional ByVal isPicFld As Boolean = False) Implements IOperator.setMerge
        ' Events and alerts are switched off so merging cells that hold several values does not
        ' prompt, and both are restored at the end, including after errors.
        Dim old As Boolean = EnableEvent(False)
        Dim sysDisplayAlert As Boolean = ExcelApplication.DisplayAlerts
        If sysDisplayAlert Then ExcelApplication.DisplayAlerts = False
        Dim rg As Range
        Dim rgFirst As Range
        Dim rgDepend As Range
        Dim isDepend As Boolean
        Dim i As Integer
        Dim j As Integer
        Dim lastI As Integer
        Dim lastJ As Integer
        Dim v As Object
        Dim vDepend As Object
        Dim lastV As Object
        Dim lastVDepend As Object
        Dim vs(,) As Object
        Dim vsDepend(,) As Object
        Dim s As String = ""
        Dim mg As Integer
        Dim sh As Worksheet
        Try
            sh = Nothing
            rg = Nothing
            rgDepend = Nothing
            isDepend = False
            ' With sheetId 0 the current selection on the active sheet is used, and its bounds
            ' replace r1..c2.
            If sheetId <> 0 Then
                sh = ExcelApplication.ActiveWorkbook.Worksheets(sheetId)
                rg = sh.Range(sh.Cells(r1, c1), sh.Cells(r2, c2))
                If dependR1 > 0 Then
                    isDepend = True
                    rgDepend = sh.Range(sh.Cells(dependR1, dependC1), sh.Cells(dependR2, dependC2))
                End If
            Else
                sh = ExcelApplication.ActiveSheet
                rg = ExcelApplication.Selection
                sheetId = sh.Index
                r1 = rg.Row
                c1 = rg.Column
                r2 = r1 + rg.Rows.Count - 1
                c2 = c1 + rg.Columns.Count - 1
                If dependR1 > 0 Then
                    isDepend = True
                    rgDepend = sh.Range(sh.Cells(dependR1, dependC1), sh.Cells(dependR2, dependC2))
                End If
            End If
            ' A single cell cannot be merged, so the settings are restored and the method leaves
            ' early.
            If r1 = r2 AndAlso c1 = c2 Then
                If old Then EnableEvent(True)
                If sysDisplayAlert Then ExcelApplication.DisplayAlerts = True
                Exit Sub
            End If
            '添加图片字段的合并操作 
            rgFirst = rg
            If isPicFld Then
                Me.BeforeMergePics(sh, rgFirst)
            End If
            '用循环条件的方式处理比较快
            lastV = Nothing
            v = Nothing
            lastVDepend = Nothing
            vDepend = Nothing

            ' Value2 of a multi-cell range is a 1-based 2D array, so row i of the sheet is at
            ' index i - r1 + 1.
            vs = rg.Value2
            If isDepend Then
                vsDepend = rgDepend.Value2
            End If
            s = ""  '初始化空
            mg = 0
            If flag = 2 Then
                If isDepend Then
                    ' Only the top-left cell of a merged depend cell holds a value. That value is
                    ' copied into the following rows, so a depend cell merged over three rows
                    ' compares equal on all three.
                    For i = 1 To rgDepend.Cells.Count
                        rg = rgDepend.Cells(i, 1)
                        If rg.MergeArea.Rows.Count > 1 Then
                            For j = 2 To rg.MergeArea.Rows.Count
                                i += 1
                                vsDepend(i, 1) = rg.Value2
                            Next
                        End If
                    Next
                End If
                lastV = ""
                lastVDepend = ""
                lastI = r1
                lastJ = r1
                For i = r1 To r2
                    v = vs(i - r1 + 1, 1)  '是 1。不要用 0 
                    If isDepend Then
                        vDepend = If(dependR1 <= i AndAlso i <= dependR2, vsDepend(i - dependR1 + 1, 1), "")
                    End If
                    ' Equal values extend the current run and only lastJ moves; when a depend
                    ' range is given, its values must match as well.
                    If Not isDepend AndAlso CStr(v) = CStr(lastV) Then
                    ElseIf isDepend AndAlso CStr(v) = CStr(lastV) AndAlso CStr(vDepend) = CStr(lastVDepend) Then
                    Else
                        ' A run is recorded only if it spans more than one row and its value is
                        ' non-empty. Example: values A, A, B in rows 1 to 3 give one block
                        ' covering rows 1 to 2.
                        If lastJ > lastI And Len(CStr(lastV)) > 0 Then
                            rg = sh.Range(sh.Cells(lastI, c1), sh.Cells(lastJ, c2))
                            PubFunc.AppItemToList(rg.Address(ReferenceStyle:=XlReferenceStyle.xlA1), s, ",", False)
                            mg += 1
                            ' Addresses are gathered into one comma-separated A1 string and merged
                            ' ten blocks at a time, so each Merge call covers a batch of ranges.
                            If mg >= 10 AndAlso Not String.IsNullOrEmpty(s) Then
                                sh.Range(s).Merge()
                                mg = 0
                                s = ""
                            End If
                        End If
                        lastV = v
                        If isDepend Then lastVDepend = vDepend
                        lastI = i
                    End If
                    lastJ = i
                Next

                ' Closes the final run, whose value equals v; whatever is left in the batch is
                ' then merged.
                If lastJ > lastI And Len(CStr(v)) > 0 Then
                    rg = sh.Range(sh.Cells(lastI, c1), sh.Cells(lastJ, c2))
                    PubFunc.AppItemToList(rg.Address(ReferenceStyle:=XlReferenceStyle.xlA1), s, ",", False)
                End If
                If Not String.IsNullOrEmpty(s) Then
                    sh.Range(s).Merge()
                    mg = 0
                    s = ""
                End If
            ElseIf flag = 3 Then

                ' Same as the row case, moving across columns of the first row; indexes are j - c1
                ' + 1.
                If isDepend Then
                    For i = 1 To rgDepend.Cells.Count
                        rg = rgDepend.Cells(1, i)
                        If rg.MergeArea.Columns.Count > 1 Then
                            For j = 2 To rg.MergeArea.Columns.Count
                                i += 1
                                vsDepend(1, i) = rg.Value2
                            Next
                        End If
                    Next
                End If
                lastV = ""
                lastVDepend = ""
                lastI = c1
                lastJ = c1
                For j = c1 To c2
                    v = vs(1, j - c1 + 1)
                    If isDepend Then vDepend = If(dependC1 <= j AndAlso j <= dependC2, vsDepend(1, j - dependC1 + 1), "")
                    If Not isDepend AndAlso CStr(v) = CStr(lastV) Then
                    ElseIf isDepend AndAlso CStr(v) = CStr(lastV) AndAlso CStr(vDepend) = CStr(lastVDepend) Then
                    Else
                        If lastJ > lastI AndAlso Len(CStr(lastV)) > 0 Then
                            rg = sh.Range(sh.Cells(r1, lastI), sh.Cells(r2, lastJ))
                            PubFunc.AppItemToList(rg.Address(ReferenceStyle:=XlReferenceStyle.xlA1), s, ",", False)
                            mg += 1
                            If mg >= 10 AndAlso Not String.IsNullOrEmpty(s) Then
                                sh.Range(s).Merge()
                                mg = 0
                                s = ""
                            End If
                        End If
                        lastV = v
                        If isDepend Then lastVDepend = vDepend
                        lastI = j
                    End If
                    lastJ = j
                Next

                If lastJ > lastI And Len(CStr(v)) > 0 Then
                    rg = sh.Range(sh.Cells(r1, lastI), sh.Cells(r2, lastJ))
                    PubFunc.AppItemToList(rg.Address(ReferenceStyle:=XlReferenceStyle.xlA1), s, ",", False)
                End If
                If Not String.IsNullOrEmpty(s) Then
                    sh.Range(s).Merge()
                    mg = 0
                    s = ""
                End If
            End If
            '添加图片
            If isPicFld Then
                ' Pictures are handled against the original range, before and after the merges.
                Me.AfterMergePics(sh, rgFirst)
            End If
        Catch ex As Exception
        End Try
        If old Then EnableEvent(True)
        If sysDisplayAlert Then ExcelApplication.DisplayAlerts = True
    End Sub

    ''' <summary>
    ''' Fits the shape inside the merge area of its top-left cell with a margin of 8 or 5 on each
    ''' side, keeps its aspect ratio and centers it. Example: area 100x50, margin 5 → box 90x40; a
    ''' 200x100 shape (ratio 2 &lt; 2.25) becomes 80x40 at left offset 10, top offset 5.
    ''' </summary>
    Public Sub ResizeShape(ByVal shape As Excel.Shape)
        Dim rg As Excel.Range
        rg = shape.TopLeftCell
        Dim w As Double
        Dim h As Double
        Dim off As Integer = IIf(UseWideMargin, 8, 5)
        w = rg.MergeArea.Width
        h = rg.MergeArea.Height
        Dim wp As Single
        Dim hp As Single
        Dim l As Single
        Dim t As Single
        wp = w - off * 2
        hp = h - off * 2
        ' If the margin leaves no room, the shape shrinks to 1x1 at the center of the area.
        If wp <= 0 OrElse hp <= 0 Then
            wp = 1
            hp = 1
            l = rg.Left + w / 2
            t = rg.Top + h / 2
        Else
            ' A shape wider than the box is bounded by width; otherwise it is bounded by height.
            If shape.Width / shape.Height > wp / hp Then
                hp = shape.Height / shape.Width * wp
            Else
                wp = shape.Width / shape.Height * hp
            End If
            l = rg.Left + (w - wp) / 2
            t = rg.Top + (h - hp) / 2
        End If
        shape.Top = t
        shape.Left = l
        shape.Width = wp
        shape.Height = hp
    End Sub

End Class
