' Drives the host Excel application for dialogs, page setup and report export. AutoCalStart,
' EnableExcel and the active-cell cache restore or toggle application state that other members of
' the class keep in shared fields. EchoMsg and EchoQuestion show dialogs inside a
' StartPendingExcelEvents/StopPendingExcelEvents bracket. The export routines turn flat arrays of
' (values, text-flags, hyperlink map) triples into worksheets and save the workbook through
' saveBook. Each export turns workbook events off while it runs and turns them back on in a
' Finally block.
Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop.Excel
Imports Excel = Microsoft.Office.Interop.Excel

Partial Public Class xlOperator
    Inherits StandardOleMarshalObject
    Implements IOperator

    ''' <summary>
    ''' Restores the calculation mode held in _savedCalcMode, where -1 means no mode was saved. If
    ''' FullCalcOnStart is set, it then forces a full recalculation. Any COM error is swallowed, so
    ''' a failed restore leaves the current mode in place.
    ''' </summary>
    Public Sub AutoCalStart()
        Try
            ' Nothing was saved, so there is nothing to restore.
            If _savedCalcMode = -1 Then Exit Sub
            ' Already in the saved mode, so it skips both the write and the full recalculation.
            If _savedCalcMode = ExcelHost.ExcelApplication.Application.Calculation Then Exit Sub
            ExcelHost.ExcelApplication.Application.Calculation = _savedCalcMode
            If ExcelHost.FullCalcOnStart Then
                ExcelHost.ExcelApplication.Application.CalculateFull()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when this call actually changed Interactive. _eventsPending mirrors the
    ''' last known state so repeated calls cost no COM round trip. Example: enable=False with
    ''' _eventsPending=True and Interactive=True sets Interactive to False, stores False and returns
    ''' True.
    ''' </summary>
    Public Function EnableExcel(ByVal enable As Boolean) As Boolean
        If _eventsPending = enable Then
            Return False 'no effected
        End If
        ' The field was out of step with Excel; resync it without touching Excel.
        If ExcelHost.ExcelApplication.Interactive = enable Then
            _eventsPending = enable
            Return False 'no effected
        End If
        ExcelHost.ExcelApplication.Interactive = enable
        ' Reads the state back from Excel rather than trusting the requested value.
        _eventsPending = ExcelHost.ExcelApplication.Interactive
        Return True 'effected
    End Function

    ''' <summary>
    ''' Pairs with CachedActiveCellReselect; the stored Range stays in the field until this is
    ''' called again.
    ''' </summary>
    Public Sub CacheActiveCell()
        _cachedActiveCell = ExcelHost.ExcelApplication.ActiveCell
    End Sub

    Public Sub CachedActiveCellReselect()
        If _cachedActiveCell Is Nothing Then Exit Sub
        SelectRange(_cachedActiveCell)
    End Sub

    ''' <summary>
    ''' 顯示訊息到excel視窗
    ''' </summary>
    ''' <param name="msg"></param>
    Public Sub EchoMsg(ByVal msg As String, Optional ByVal icon As System.Windows.Forms.MessageBoxIcon = System.Windows.Forms.MessageBoxIcon.Information)
        ' Remembers whether this call started pending mode, so only the caller that started it
        ' stops it and nested dialogs don't end it early.
        Dim isStartPendingExcelEvents As Boolean = False
        Try
            isStartPendingExcelEvents = StartPendingExcelEvents()
        Catch ex As Exception
            MsgBox(ex.Message)
            ' On failure the pending state is forced off, and the flag stays False so it isn't
            ' stopped twice below.
            StopPendingExcelEvents()
        End Try
        ' Hiding and showing the cursor makes sure it is visible over the dialog.
        System.Windows.Forms.Cursor.Hide()
        System.Windows.Forms.Cursor.Show()
        MyMessageBox.EchoMsg(msg, icon)
        If isStartPendingExcelEvents Then
            StopPendingExcelEvents()
        End If
    End Sub

    ''' <summary>
    ''' 顯示詢問視窗
    ''' </summary>
    ''' <param name="msg"></param>
    ''' <param name="buttons"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EchoQuestion(ByVal msg As String, ByVal buttons As System.Windows.Forms.MessageBoxButtons, Optional ByVal defaultButton As System.Windows.Forms.MessageBoxDefaultButton = System.Windows.Forms.MessageBoxDefaultButton.Button2) As System.Windows.Forms.DialogResult
        ' Same pending-events bracket as EchoMsg; the dialog result is captured before the bracket
        ' is closed.
        Dim isStartPendingExcelEvents As Boolean = False
        Dim dlgResult As System.Windows.Forms.DialogResult
        Try
            isStartPendingExcelEvents = StartPendingExcelEvents()
        Catch ex As Exception
            MsgBox(ex.Message)
            StopPendingExcelEvents()
        End Try
        System.Windows.Forms.Cursor.Hide()
        System.Windows.Forms.Cursor.Show()
        ' The default button is Button2 unless the caller passes another, so pressing Enter picks
        ' the second choice.
        dlgResult = MyMessageBox.EchoMsg(msg, buttons, defaultButton)
        If isStartPendingExcelEvents Then
            StopPendingExcelEvents()
        End If
        Return dlgResult
    End Function

    Public Sub shellDoc(ByVal path As String) Implements IOperator.shellDoc
        ' Errors are checked by hand through Err.Number, so each statement after a failure still
        ' runs, including the DisplayAlerts restore at the end.
        On Error Resume Next
        Dim bDisplayAlerts As Boolean = ExcelHost.ExcelApplication.DisplayAlerts
        If bDisplayAlerts Then ExcelHost.ExcelApplication.DisplayAlerts = False
        ExcelHost.ExcelApplication.ActiveWorkbook.FollowHyperlink(path)
        ' Any error from FollowHyperlink other than the one code excluded below opens the Windows
        ' "Open With" dialog instead.
        If Err.Number Then
            Dim bOpenAs As Boolean = (Err.Number <> -2147467260)
            Err.Clear()
            If bOpenAs Then
                Dim dLen As Integer, dir As String
                ' GetSystemDirectory fills a 260-character buffer and returns the length it used;
                ' Left trims the padding. The result is the working directory for RUNDLL32.
                dir = Space(260)
                dLen = GetSystemDirectory(dir, Len(dir))
                dir = Left$(dir, dLen)
                Call ShellExecute(0, vbNullString, "RUNDLL32.EXE", "shell32.dll,OpenAs_RunDLL " & path, dir, 1)
            End If
        End If
        If bDisplayAlerts Then ExcelHost.ExcelApplication.DisplayAlerts = True
    End Sub

    ''' <summary>
    ''' Each setting is applied only when its argument is usable and differs from the current value,
    ''' so unchanged settings cause no PageSetup write. Events stay off for the whole update and are
    ''' turned back on in Finally even if a write fails.
    ''' </summary>
    Public Sub refreshExcelPageSetup(ByVal Orientation As String, ByVal Margin As String,
                                            ByVal BlackAndWhite As String, ByVal PaperSize As String) Implements IOperator.refreshExcelPageSetup

        ExcelHost.ExcelApplication.EnableEvents = False
        Try
        ' TryCast yields Nothing for a chart sheet, so the PageSetup access below throws; Finally
        ' still restores events.
        Dim objSheet As Excel.Worksheet = TryCast(ExcelHost.ExcelApplication.ActiveSheet, Excel.Worksheet)
        Dim objPageSetup As Excel.PageSetup
        objPageSetup = objSheet.PageSetup

        'Orientation
        If IsNumeric(Orientation) Then
            If objPageSetup.Orientation <> CInt(Orientation) Then
                objPageSetup.Orientation = CInt(Orientation)
            End If
        End If


        'Margin
        If Len(Margin) > 0 Then
            Dim sMargin As String()
            sMargin = Split(Margin, "|", -1, vbBinaryCompare)

            If objPageSetup.LeftMargin <> sMargin(0) Then
                objPageSetup.LeftMargin = sMargin(0)
            End If

            If objPageSetup.TopMargin <> sMargin(1) Then
                objPageSetup.TopMargin = sMargin(1)
            End If

            If objPageSetup.RightMargin <> sMargin(2) Then
                objPageSetup.RightMargin = sMargin(2)
            End If

            If objPageSetup.BottomMargin <> sMargin(3) Then
                objPageSetup.BottomMargin = sMargin(3)
            End If

        End If

        'BlackAndWhite
        If IsNumeric(BlackAndWhite) Then
            If objPageSetup.BlackAndWhite <> CBool(BlackAndWhite) Then
                objPageSetup.BlackAndWhite = CBool(BlackAndWhite)
            End If
        End If

        'PaperSize
        If Not String.IsNullOrEmpty(PaperSize) Then
            ' If the driver rejects the requested size, A4 is used instead.
            If objPageSetup.PaperSize <> CDbl(PaperSize) Then
                Try
                    objPageSetup.PaperSize = CInt(PaperSize)
                Catch ex As Exception
                    objPageSetup.PaperSize = XlPaperSize.xlPaperA4
                End Try
            End If
        End If


        objPageSetup = Nothing
        Finally
        ExcelHost.ExcelApplication.EnableEvents = True
        End Try

    End Sub

    ''' <summary>
    ''' Probes support by setting the size and putting the old one back; an unsupported size, or a
    ''' non-worksheet active sheet, throws and yields False.
    ''' </summary>
    Public Function IsSupportPaperSize(pageSize As Excel.XlPaperSize) As Boolean
        Try
            Dim oldPageSize As Excel.XlPaperSize
            Dim objSheet As Excel.Worksheet = TryCast(ExcelHost.ExcelApplication.ActiveSheet, Excel.Worksheet)

            oldPageSize = objSheet.PageSetup.PaperSize
            objSheet.PageSetup.PaperSize = pageSize
            objSheet.PageSetup.PaperSize = oldPageSize
        Catch ex As Exception
            Return False
        End Try
        Return True

    End Function

    ''' <summary>
    ''' 顯示輸入視窗
    ''' </summary>
    ''' <param name="prompt"></param>
    ''' <param name="title"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <example>
    ''' 'Input Box is a function. It takes in a prompt, an optional title, and an optional default value. 
    ''' Dim str As String = CallByName(owner:=host, Name:="InputBox", _
    ''' CallType:=CallType.Method, Args:="How many lines discount?", Title:="Quantity", DefaultValue:="3")
    ''' </example>
    Public Function InputBox(ByVal prompt As String, ByVal title As String, ByVal defaultValue As String) As String Implements IOperator.InputBox
        ' Application.InputBox returns the Boolean False on Cancel, which is mapped to an empty
        ' string; any other result is returned as text.
        Dim msg = ExcelHost.ExcelApplication.Application.InputBox(prompt:=prompt, title:=title, Default:=defaultValue)
        If TypeOf msg Is Boolean Then
            Return ""
        End If
        Return msg.ToString()
    End Function

    Public Sub OpenCellSelector(ByRef address As String) Implements IOperator.OpenCellSelector
        ' Type 8 makes Excel return a Range that the user picks on the sheet, or False on Cancel.
        Dim selector = ExcelHost.ExcelApplication.Application.InputBox(Prompt:=ResourceExternal.LoadResString("R40720") _
            , Type:=(0 Or 8))
        If TypeOf selector Is Boolean Then
            address = ""
        Else
            Dim sel = TryCast(selector, Excel.Range)
            ' Builds a sheet-qualified address such as Sheet1!$A$1; Cancel sets address to "".
            address = DirectCast(sel.Worksheet, Excel.Worksheet).Name & "!" & sel.Address
        End If
    End Sub

    ''' <summary>
    ''' 轉成網頁內容
    ''' </summary>	
    ''' <param name="webNode">舊的html<br/></param>
    ''' <param name="sBk">xml Book</param>
    ''' <param name="tabs">tab別</param>
    ''' <param name="sPath"> .filters 檔案所在的path </param>
    ''' <param name="errMsg">錯誤訊息</param>
    ''' <returns>ture or false</returns>
    ''' <example>
    ''' createWebContent("", ActiveWorkbook.Name, "XP|元件保固資料_xxxxxxx")
    ''' </example><remarks></remarks>
    Public Function tmp_createWebContent(ByRef webNode As String, ByVal sBk As String, ByVal tabs As String, Optional ByVal sPath As String = "", Optional ByRef errMsg As String = "") As Boolean Implements IOperator.tmp_createWebContent
        Return ChartXmlExporter.ExportWorkbook(webNode, sBk, tabs, sPath, errMsg)
    End Function
    ''' <summary>
    ''' 匯出Excel報表
    ''' </summary>
    ''' <param name="fileName"></param>
    ''' <param name="shNames"></param>
    ''' <param name="data"></param>
    ''' <remarks></remarks>
    Public Sub ExportExl(ByVal fileName As String, ByVal shNames As Object, ByVal data As Object) Implements IOperator.ExportExl
        ' data is a flat array of triples: a 2-D value array, a 1-based per-column text-flag array
        ' and a hyperlink dictionary. Triple n goes to sheet n, which is named shNames(n-1). For
        ' example, six elements give two sheets. The file is replaced, saved, and the workbook is
        ' closed without saving again.
        Dim oBk As Excel.Workbook = Nothing
        Dim oSh As Excel.Worksheet = Nothing
        Dim iRow As Integer
        Dim iCount As Integer
        Dim iSheetCount As Integer
        Dim vData As System.Array = TryCast(data, System.Array)
        Dim sDir As String
        Dim vTemp As System.Array
        Dim vHyp As System.Array
        Dim dictHyp As Dictionary(Of String, String)
        Dim oRng As Excel.Range
        ' Lowercased folder of the target with a trailing backslash; it is stripped from link
        ' targets to make them relative to the saved file.
        sDir = Path.GetDirectoryName(fileName).ToLower() & "\"
        vTemp = Nothing
        vHyp = Nothing
        dictHyp = Nothing
        oRng = Nothing
        ExcelHost.ExcelApplication.EnableEvents = False
        Try
        oBk = ExcelHost.ExcelApplication.Workbooks.Add
        '設定隱藏
        iSheetCount = oBk.Worksheets.Count
        ' Every sheet after the first in the new workbook is hidden, and each one is shown again
        ' only when a triple writes to it.
        If iSheetCount > 1 Then
            For k = 2 To iSheetCount
                TryCast(oBk.Worksheets(k), Excel.Worksheet).Visible = XlSheetVisibility.xlSheetHidden
            Next
        End If
        iCount = 0
        oRng = Nothing
        For i = 1 To vData.Length - 1 Step 3
            iCount = iCount + 1
            If iCount > oBk.Worksheets.Count Then
                ' When the default sheets run out, the new sheet is placed after the previous one
                ' so sheet order follows triple order.
                oSh = oBk.Worksheets.Add(, oBk.Worksheets(iCount - 1))
            Else
                oSh = oBk.Worksheets(iCount)
                oSh.Visible = XlSheetVisibility.xlSheetVisible
            End If
            oSh.Name = shNames(iCount - 1)
            '設定資料 vdata = site runtime
            vTemp = vData(i - 1)
            vHyp = vData(i)
            dictHyp = vData(i + 1)
            '設定文字型態
            For iRow = 1 To UBound(vHyp, 1)
                ' Columns flagged "1" get the "@" text format before the values are written, so
                ' the values are not converted to numbers or dates.
                If vHyp(iRow) = "1" Then
                    TryCast(oSh.Columns(iRow), Excel.Range).NumberFormatLocal = "@"
                End If
            Next
            ' The first bound of the value array is the row count and the second the column count,
            ' so the block fills from A1.
            Dim c As Integer = UBound(vTemp, 1)
            Dim r As Integer = UBound(vTemp, 2)
            oRng = oSh.Range(oSh.Cells(1, 1), oSh.Cells(c, r))
            oRng.Value2 = vTemp
            Dim k As String
            If Not (dictHyp Is Nothing) Then
                If dictHyp.Count > 0 Then
                    For i3 = 1 To c
                        For i4 = 1 To r
                            If Not String.IsNullOrEmpty(vTemp(i3, i4)) Then
                                k = vTemp(i3, i4)
                                ' Values starting with P or L are looked up as they are. Other
                                ' values are looked up with a "row-2_column-1_" prefix: cell (3,2)
                                ' holding "abc" is looked up as "1_1_abc".
                                If (Not k.StartsWith("P")) AndAlso (Not k.StartsWith("L")) Then
                                    k = (i3 - 2) & "_" & (i4 - 1) & "_" & k
                                End If
                                If dictHyp.ContainsKey(k) Then
                                    oRng = oSh.Cells(i3, i4)
                                    ' When IsMergedArea returns False, the target becomes the
                                    ' merge area of the cell's top-left corner before the link is
                                    ' added.
                                    If Not IsMergedArea(oRng) Then
                                        oRng = CType(oRng.Cells(1, 1), Excel.Range).MergeArea
                                    End If
                                    '寫入HyperLink
                                    AddHyperlink(oSh, oRng, dictHyp(k).ToLower.Replace(sDir, ""), "", True, True)
                                End If
                            End If
                        Next
                    Next
                End If
            End If
        Next

        If My.Computer.FileSystem.FileExists(fileName) Then
            My.Computer.FileSystem.DeleteFile(fileName)
        End If
        ' The format argument is 1 for .xls or .esd files and 0 for any other extension.
        saveBook("", fileName, "", "", False, IIf(Not (LCase(Right(fileName, 4)) = ".xls" OrElse LCase(Right(fileName, 4)) = ".esd"), 0, 1))
        Finally
        ' The book has already been saved, so it is closed without saving again; Finally closes it
        ' even when writing fails.
        If oBk IsNot Nothing Then oBk.Close(False)
        ExcelHost.ExcelApplication.EnableEvents = True
        End Try
        oBk = Nothing
        oSh = Nothing
        If IsArray(vHyp) Then
            vHyp = Nothing
        End If
        If IsArray(vTemp) Then
            vTemp = Nothing
        End If
    End Sub

    '匯出單一sheet Excel.步驟順序：
    '(1)載入Excel Book 若不存在，HEADER建立新的Book；Detail載入既有的Excel Book
    '(2)決定從哪一個Sheet開始寫入 如存在 則載入 如不存在，HEADER，新增一個空白Sheet，DETAIL，載入既有的Sheet
    Public Sub ExportExl2(ByVal fileName As String, ByVal shName As String, ByVal iSheet As Integer, ByVal data As Object, Optional ByVal iStartRowIndex As Integer = 0) Implements IOperator.ExportExl2
        ' Called once per block to stack data onto one sheet. The call with iStartRowIndex=1 and
        ' iSheet=1 deletes the file and starts a new workbook; every other call reopens the saved
        ' file. Each call saves and closes the book.
        Dim oBk As Excel.Workbook = Nothing
        Dim oSh As Excel.Worksheet = Nothing
        Dim iRow As Integer
        Dim iSheetCount As Integer
        Dim vData As System.Array = TryCast(data, System.Array)
        Dim sDir As String
        Dim vTemp As System.Array
        Dim vHyp As System.Array
        Dim dictHyp As Dictionary(Of String, String)
        Dim oRng As Excel.Range
        sDir = Path.GetDirectoryName(fileName).ToLower() & "\"
        vTemp = Nothing
        vHyp = Nothing
        dictHyp = Nothing
        oRng = Nothing
        ExcelHost.ExcelApplication.EnableEvents = False
        Try
        Dim r As Integer
        Dim c As Integer

        If iStartRowIndex = 1 And iSheet = 1 Then
            If My.Computer.FileSystem.FileExists(fileName) Then
                My.Computer.FileSystem.DeleteFile(fileName)
            End If
            oBk = ExcelHost.ExcelApplication.Workbooks.Add
            '設定隱藏
            iSheetCount = oBk.Worksheets.Count
            If iSheetCount > 1 Then
                For k = 2 To iSheetCount
                    TryCast(oBk.Worksheets(k), Excel.Worksheet).Visible = XlSheetVisibility.xlSheetHidden
                Next
            End If
        Else
            oBk = ExcelHost.ExcelApplication.Workbooks.Open(fileName)
        End If
        ' A sheet index beyond the current count is added after sheet iSheet-1, so callers must
        ' request sheets in order.
        If iSheet > oBk.Worksheets.Count Then
            oSh = oBk.Worksheets.Add(, oBk.Worksheets(iSheet - 1))
        Else
            oSh = oBk.Worksheets(iSheet)
            oSh.Visible = XlSheetVisibility.xlSheetVisible
        End If

        oSh.Name = shName
        oRng = Nothing
        For i = 1 To vData.Length - 1 Step 3
            '設定資料 vdata = site runtime
            vTemp = vData(i - 1)
            vHyp = vData(i)
            dictHyp = vData(i + 1)
            '設定文字型態
            For iRow = 1 To UBound(vHyp, 1)
                ' Flags here are read as Booleans rather than compared with "1".
                If vHyp(iRow) Then
                    TryCast(oSh.Columns(iRow), Excel.Range).NumberFormatLocal = "@"
                End If
            Next
            r = UBound(vTemp, 1)
            c = UBound(vTemp, 2)
            ' Each triple's block starts at iStartRowIndex, which advances by the block's row
            ' count; a 5-row block written from row 1 leaves the next block starting at row 6.
            oRng = oSh.Range(oSh.Cells(iStartRowIndex, 1), oSh.Cells(iStartRowIndex + r - 1, c))
            oRng.Value2 = vTemp
            If Not (dictHyp Is Nothing) Then
                If dictHyp.Count > 0 Then
                    For i3 = 1 To r
                        For i4 = 1 To c
                            If Not String.IsNullOrEmpty(vTemp(i3, i4)) Then
                                ' The cell value itself is the dictionary key, with no position
                                ' prefix.
                                If dictHyp.ContainsKey(vTemp(i3, i4)) Then
                                    oRng = oSh.Cells(i3 - 1 + iStartRowIndex, i4)
                                    If Not IsMergedArea(oRng) Then
                                        oRng = CType(oRng.Cells(1, 1), Excel.Range).MergeArea
                                    End If
                                    ' Only a key whose target file exists gets a hyperlink;
                                    ' otherwise the mapped text replaces the cell value.
                                    If File.Exists(dictHyp(vTemp(i3, i4))) Then
                                        AddHyperlink(oSh, oRng, dictHyp(vTemp(i3, i4)).ToLower.Replace(sDir, ""), "", True, True)
                                    Else
                                        oRng.Value2 = dictHyp(vTemp(i3, i4))
                                    End If
                                End If
                            End If
                        Next
                    Next
                End If
            End If
            iStartRowIndex = iStartRowIndex + r
        Next
        ' AutoFit runs after every call, so widths reflect all rows written so far.
        oSh.Columns.AutoFit()
        saveBook("", fileName, "", "", False, IIf(Not (LCase(Right(fileName, 4)) = ".xls" OrElse LCase(Right(fileName, 4)) = ".esd"), 0, 1))
        Finally
        If oBk IsNot Nothing Then oBk.Close(False)
        ExcelHost.ExcelApplication.EnableEvents = True
        End Try
        oRng = Nothing
        oSh = Nothing
        oBk = Nothing
        If IsArray(vData) Then
            vData = Nothing
        End If
        If IsArray(vTemp) Then
            vTemp = Nothing
        End If
        If IsArray(vHyp) Then
            vHyp = Nothing
        End If
    End Sub
End Class
