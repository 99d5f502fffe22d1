' Runs the Excel host for the document client: it opens or creates workbooks, saves them with a
' file format picked from the target name and mode, closes them, makes hyperlinks relative,
' rewrites add-in function references in formulas, places the fill-prompt form beside the active
' cell, and hides menus on logout. The toggles for alerts, calculation, screen updating and events
' each keep a private flag next to the Excel setting. They return True only when they wrote a new
' setting, and saveBook, openBook and CloseBook use that result to decide whether to re-enable
' events in Finally. openBook ends by calling RewriteEsfFormulas, and saveBook clears fill-prompt
' cell styles before writing and reapplies them afterwards.
Imports ESBasic
Imports ESBasic.Helpers
Imports ESBasic.Security.User
Imports ESCommonLIB
Imports ESCommonLIB.Common
Imports Microsoft.Office.Interop
Imports System.IO
Imports ESBarcode

Partial Public Class xlOperator
    Inherits System.Runtime.InteropServices.StandardOleMarshalObject '使VBA能访问到外界的应用程序
    Implements IOperator

    '------------------------------------------
    '---------  系统关键功能  -----------------
    '------------------------------------------

#Region "处理超链接的路径信息"

    Public Sub Updlinks()
        ' The workbook folder is lowercased so that the comparison below ignores case; a hyperlink
        ' is only rewritten when its folder matches this one.
        Dim pb As String = ExcelHost.ExcelApplication.ActiveWorkbook.Path.ToLower()

        For Each oSht As Microsoft.Office.Interop.Excel.Worksheet In ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets
            For Each oHlink As Microsoft.Office.Interop.Excel.Hyperlink In oSht.Hyperlinks
                Dim colF As String = oHlink.Address
                If (String.IsNullOrEmpty(colF)) Then Continue For
                ' Example: with the workbook in C:\Work, the link C:\Work\b.xlsx becomes b.xlsx,
                ' while C:\Other\b.xlsx is left as it is.
                If System.IO.Path.GetDirectoryName(colF).ToLower() <> pb Then Continue For
                colF = System.IO.Path.GetFileName(colF)
                oHlink.Address = colF
            Next
        Next
        ' The workbook is saved straight away, so the shortened addresses are written even when no
        ' link changed.
        ExcelHost.ExcelApplication.ActiveWorkbook.Save()
    End Sub

#End Region

    ''' <summary>
    ''' Applies the same picture to every sheet of the active workbook; any exception is swallowed,
    ''' and the function yields Nothing on success or failure.
    ''' </summary>
    Public Function setBackgroundPic(ByVal waterMarkPic As String) As Object
        Try
            For Each oSht As Microsoft.Office.Interop.Excel.Worksheet In ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets
                oSht.SetBackgroundPicture(waterMarkPic)
            Next
            Return Nothing
        Catch ex As System.Exception

        End Try
    End Function

    ''' <summary>
    ''' Saves the active workbook and returns True on success; fullName and fileName are rewritten
    ''' only on success, while oldFileName receives the previous full path even when the save later
    ''' fails.
    ''' </summary>
    Public Function saveBook(ByVal workDir As String, ByRef fullName As String, _
                    ByRef fileName As String, Optional ByRef oldFileName As String = "", Optional ByVal noBeforeSaveEvent As Boolean = False, _
                    Optional ByVal compatibleDownward As Integer = 0) As Boolean Implements IOperator.saveBook
        'if BookName<>""  按“Save As”的语义处理(含存盘后，改文件名等操作)
        Dim eventEnabled As Boolean
        Dim alertsDisplayed As Boolean
        '操作 respectively 表明保存前是否允许事件，是否显示警告信息
        Dim newFullName As String = ""


        Try
            ' EnableEvent returns True only when it actually turned events off, so Finally
            ' re-enables events only if this call disabled them and leaves an outer caller's
            ' suspension in place.
            eventEnabled = EnableEvent(False)            '禁止事件
            alertsDisplayed = ExcelHost.ExcelApplication.Application.DisplayAlerts   '保存当前警告信息的状态
            ExcelHost.ExcelApplication.Application.DisplayAlerts = False     '禁止警告信息

            oldFileName = ExcelHost.ExcelApplication.ActiveWorkbook.FullName   'OldFileName 返回旧的全路径文件名
            ' Fill-prompt styling is removed so that it is not stored in the file; Finally puts it
            ' back whether or not the save worked.
            ClearStyleOfFillPromptCell_All()


            If fullName = "" Then    '"另存为“方式保存
                ' With no target given, the name is built from workDir and the current workbook
                ' name, with the extension chosen by compatibleDownward read as a
                ' CESEnum_fileFormat.
                newFullName = BuildFilePath(workDir, ExcelHost.ExcelApplication.ActiveWorkbook.Name, "." + ExcelFileUtils.GetFileExtension(CType(compatibleDownward, CESEnum_fileFormat)))
            Else
                newFullName = fullName
            End If     'BookName="",分支处理

            ' The comparison ignores case, so C:\A.XLSX and c:\a.xlsx count as the same file and
            ' take the plain Save path.
            If UCase(newFullName) = UCase(oldFileName) Then  '新旧文件名完全一样时，直接用Save方法保存，以免出错,
                If compatibleDownward = 1 And ExcelHost.IsStandalone And LCase(Right(newFullName, 4)) <> ".xls" Then                  '其他下载情形用SaveAs方法才可(2004-5-14)
                    '于直接下载Save是仍会保存为xlsm, 这样客户端打开时报错,故建立此分支（2006-10-9)
                    '由于SaveAs时已选择了磁盘文件, 所以不用担心在线打开的情形
                    ExcelHost.ExcelApplication.ActiveWorkbook.SaveAs(newFullName, Excel.XlFileFormat.xlExcel8, AddToMru:=False)
                Else
                    OfficeAddInHelper.SaveActiveWorkbook(newFullName)   '存
                End If
            Else
                ' Any existing file at the new path is deleted first, so SaveAs never meets a file
                ' that is already there while alerts are off.
                If My.Computer.FileSystem.FileExists(newFullName) Then
                    My.Computer.FileSystem.DeleteFile(newFullName)
                End If
                ' In standalone mode, compatibleDownward = 1 forces the .xls format; otherwise the
                ' extension picks the format. In non-standalone mode, SaveAs is called with no
                ' format argument.
                If compatibleDownward = 1 And ExcelHost.IsStandalone Then    '(2005-10-25 创建有宏则自动SaveAs *.xls)
                    ExcelHost.ExcelApplication.ActiveWorkbook.SaveAs(newFullName, Excel.XlFileFormat.xlExcel8, AddToMru:=False) '存为*.xls
                ElseIf Not compatibleDownward = 1 And ExcelHost.IsStandalone Then
                    If LCase(Right(newFullName, 5)) = ".xlsm" Then '2011.5 处理 xlsmFile格式
                        ExcelHost.ExcelApplication.ActiveWorkbook.SaveAs(newFullName, 52, AddToMru:=False) '存为*.xlsm
                    ElseIf LCase(Right(newFullName, 5)) = ".xlsb" Then '2013.5 处理 xlsb格式
                        ExcelHost.ExcelApplication.ActiveWorkbook.SaveAs(newFullName, 50, AddToMru:=False) '存为*.xlsb
                    Else
                        ExcelHost.ExcelApplication.ActiveWorkbook.SaveAs(newFullName, Excel.XlFileFormat.xlOpenXMLWorkbook, AddToMru:=False) '存为*.xlsx   (2005-6-22)2007不防火墙存盘,  (5-26)另存为xlsx格式
                    End If
                Else
                    ExcelHost.ExcelApplication.ActiveWorkbook.SaveAs(newFullName, AddToMru:=False)     ' SaveAs中若采用了默认格式, 则采用默认方式,'2007不防火墙存盘  (2005-4-3)
                End If   '上述处理是为了解决2007不防火墙，直下，Save打开也打开宏（回归2003）
            End If       'NewFullName = OldFileName ,分支处理
            saveBook = True    '设置保存标识
            ' Marks the workbook as unchanged so that closing it straight after the save does not
            ' prompt again.
            ExcelHost.ExcelApplication.ActiveWorkbook.Saved = True

            fullName = newFullName
            fileName = ExcelHost.ExcelApplication.ActiveWorkbook.Name

        Catch ex As System.Exception
            saveBook = False
        Finally
            '恢复事件和警告状态
            If eventEnabled Then EnableEvent(True)
            ' Alerts are switched back on only if they were on before; if the exception came
            ' before they were read, alertsDisplayed stays False and they are left alone.
            If alertsDisplayed = True Then ExcelHost.ExcelApplication.Application.DisplayAlerts = True
            SetStyleOfFillPromptCell_All()
        End Try
    End Function

    ''' <summary>
    ''' Opens fileName or, when it is empty, creates a new workbook saved under workDir and returns
    ''' its full path through fileName. The result is True once the workbook is open.
    ''' </summary>
    Public Function openBook(ByVal workDir As String, ByRef fileName As String, ByVal bkType As CESEnum_BookType) As Boolean Implements IOperator.openBook
        Dim eventEnabled As Boolean = False
        Dim alertsOff As Boolean = False
        Dim newFile As String
        Dim newWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Try
            '设置标识，避免在open过程中，执行BeforeCursorChanged事件
            ExcelHost.FileOpening = True
            CustomUIState.SetTabVisible(bkType)

            RefreshMenuState()
            If fileName = "" Then      '新建文档
                ' Events and alerts are suspended only for a new workbook, so opening an existing
                ' file fires its events as usual.
                eventEnabled = EnableEvent(False)            '禁止事件
                ExcelHost.ExcelApplication.DisplayAlerts = False                   '禁止警告信息
                alertsOff = True
                newWorkBook = ExcelHost.ExcelApplication.Workbooks.Add
                ' The default name of the new workbook, such as the one Workbooks.Add gives, is
                ' joined to workDir; SaveAs then fixes its on-disk location before any caller uses
                ' fileName.
                newFile = workDir & "\" & newWorkBook.Name
                newWorkBook.SaveAs(newFile, AddToMru:=False)                '新文档有工作文件名的默认值

                fileName = newWorkBook.FullName
            Else '打开原有文档
                ' The 0 is passed as the UpdateLinks argument of Workbooks.Open.
                ExcelHost.ExcelApplication.Workbooks.Open(fileName, 0, AddToMru:=False)
            End If     'NewFileName = ""

            If ExcelHost.IsWordMaxState = True Then    '最大化显示
                ' Maximizes only when exactly one Excel window is open.
                If ExcelHost.ExcelApplication.Windows.Count = 1 Then ExcelHost.ExcelApplication.ActiveWindow.WindowState = -4137 'xlMaximized
            End If ' IsWordMaxState = True Then
            ' Set before the ribbon and formula steps, so a failure in those steps still returns
            ' True and skips HandleError.
            openBook = True  '打开成功会到这儿
            RibbonHost.ActivateRibbonTab()
            RewriteEsfFormulas()
        Catch ex As System.Exception
            If Not openBook Then
                ExcelHost.HandleError(ex, "ESClient10 AddIn")
            End If
        Finally
            ExcelHost.FileOpening = False
            If alertsOff Then ExcelHost.ExcelApplication.DisplayAlerts = True                   '恢复警告信息
            If eventEnabled Then EnableEvent(True)
        End Try
    End Function

    ''' <summary>
    ''' Rewrites formulas on every sheet of the active workbook so that ESF_ functions are called by
    ''' bare name instead of through an add-in file path or a qualified prefix. It does nothing when
    ''' IsWordMaxState is set.
    ''' </summary>
    Friend Sub RewriteEsfFormulas()
        If ExcelHost.IsWordMaxState Then Exit Sub

        ' Background error checking is turned off while formulas are rewritten, and Finally turns
        ' it back on only if it was on before.
        Dim errorChecking As Boolean = ExcelHost.ExcelApplication.ErrorCheckingOptions.BackgroundChecking
        ExcelHost.ExcelApplication.ErrorCheckingOptions.BackgroundChecking = False

        Try
            ' isFound is reset for each sheet, so the choice between the two passes is made per
            ' sheet.
            Dim isFound As Boolean = False
            Dim tmpStr As String = ""
            For Each oSht As Microsoft.Office.Interop.Excel.Worksheet In ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets
                Dim sRange As Excel.Range
                isFound = False
                ' The first pass finds references that point through a file ("!ESF_"). The second
                ' pass, looking for ".ESF_", runs on a sheet only when the first pass found
                ' nothing there.
                ' A cell the strip leaves matching is found again on the wrap-around, so each pass
                ' ends at the first cell it has already seen.
                Dim seen As New HashSet(Of String)
                sRange = oSht.Cells.Find("!ESF_", , Excel.XlFindLookIn.xlFormulas, Excel.XlLookAt.xlPart, Excel.XlSearchOrder.xlByRows, Excel.XlSearchDirection.xlNext)
                Do Until sRange Is Nothing OrElse Not seen.Add(sRange.Address)
                    isFound = True
                    StripEsfFunctionRef(sRange, "ESFUNC")
                    ' Both assembly names are tried on each found cell; each call matches only its
                    ' own name followed by ".XLA'", so ESFUNC does not match ESFUNC10 references.
                    StripEsfFunctionRef(sRange, "ESFUNC10")
                    ' FindNext continues the search started by the last Find on this sheet, after
                    ' the cell just handled.
                    sRange = oSht.Cells.FindNext(sRange)
                Loop

                If Not isFound Then
                    sRange = oSht.Cells.Find(".ESF_", , Excel.XlFindLookIn.xlFormulas, Excel.XlLookAt.xlPart, Excel.XlSearchOrder.xlByRows, Excel.XlSearchDirection.xlNext)
                    Do Until sRange Is Nothing OrElse Not seen.Add(sRange.Address)
                        tmpStr = CType(sRange.Formula, String)
                        ' Example: =EsXlFunc.MyFunctions.ESF_Sum(A1) becomes =ESF_Sum(A1); a cell
                        ' that matched ".ESF_" without this prefix is left unchanged.
                        If tmpStr.IndexOf("EsXlFunc.MyFunctions.") >= 0 Then
                            tmpStr = tmpStr.Replace("EsXlFunc.MyFunctions.", "")
                            If Not tmpStr.StartsWith("=") Then tmpStr = "=" + tmpStr
                            sRange.Cells(1, 1).Formula = tmpStr
                        End If
                        sRange = oSht.Cells.FindNext(sRange)
                    Loop
                End If
            Next

        Catch ex As System.Exception
            ' Any exception ends the whole rewrite, so the sheets after the failing one are not
            ' processed.
            Exit Sub
        Finally
            If errorChecking Then
                ExcelHost.ExcelApplication.ErrorCheckingOptions.BackgroundChecking = True
            End If
        End Try
    End Sub

    '20070112 增加
    Private Sub StripEsfFunctionRef(ByRef rngCell As Microsoft.Office.Interop.Excel.Range, ByVal assemblyName As String)
        ' Removes the quoted file reference in front of an ESF_ call. Example:
        ' ='C:\Lib\ESFUNC.XLA'!ESF_A(1) matches at position 10; the last quote before it is at 2,
        ' so pEnd is the 20 characters 'C:\Lib\ESFUNC.XLA'!, and the new formula is =ESF_A(1).
        Try
            Dim position As Integer
            Dim tmpStr As String = ""
            tmpStr = rngCell.Formula
            ' The search runs on an uppercased copy, but pEnd is cut from the original text, so
            ' Replace removes it with its original casing.
            position = InStr(UCase(tmpStr), assemblyName + ".XLA'!ESF_")
            If position > 1 Then
                Dim j As Integer    '函数名起始位置
                Dim pEnd As String    '文件名串
                pEnd = Left(tmpStr, position - 1)
                j = InStrRev(pEnd, "'", , CompareMethod.Binary)
                pEnd = Mid(tmpStr, j, position - j + Len(assemblyName + ".XLA'!"))
                ' Drops the leading "=" so that it can be added back once the file reference is
                ' removed; every occurrence of the same reference in the formula is removed
                ' together.
                tmpStr = Mid(tmpStr, 2)
                tmpStr = Replace(tmpStr, pEnd, "")    '去掉文件名，只留函数名
                ' If no quote comes before the match, j is 0, the Mid call raises an exception,
                ' and the Catch leaves the formula unchanged.
                CType(rngCell.Cells(1, 1), Microsoft.Office.Interop.Excel.Range).Formula = "=" & tmpStr
            End If
        Catch ex As System.Exception
        End Try
    End Sub


    ''' <summary>
    ''' 把 FillPromptCell 移到当前选择单元格（用于窗口滚动及最大最小化等单元格定位重置）
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub MoveFormToCellAt(ByRef left As Double, ByRef top As Double, ByVal dpiX As Single, ByVal dpiY As Single) Implements IOperator.MoveFormToCellAt
        Dim ok As Boolean

        Dim rngCurr As Microsoft.Office.Interop.Excel.Range = Nothing

        ok = False
        Try
            ' Prefers the cell to the right of the active cell. If that Offset fails (for example
            ' at the last column), the cell below is tried, and then the active cell itself.
            rngCurr = ExcelHost.ExcelApplication.ActiveCell.Offset(0, 1)
            ok = True
        Catch ex As System.Exception
        End Try

        If Not ok Then
            Try
                rngCurr = ExcelHost.ExcelApplication.ActiveCell.Offset(1, 0)
                ok = True
            Catch ex As System.Exception
            End Try
        End If

        If Not ok Then
            rngCurr = ExcelHost.ExcelApplication.ActiveCell
        End If

        ' In fill-from-right mode the position is worked out elsewhere; dpiX and dpiY are passed
        ' on only on this path.
        If ExcelHost.IsFillFromRight Then
            MoveFormToCellFromRight(rngCurr, left, top, dpiX, dpiY)
            Exit Sub
        End If

        Dim rTop As Double = 0
        Dim rLeft As Double = 0
        getRangeRealLoc(rngCurr, rTop, rLeft)

        Dim currSht As Microsoft.Office.Interop.Excel.Worksheet = ExcelHost.ExcelApplication.ActiveSheet
        ' A temporary 1x1 chart object is placed at the cell and deleted right after its position
        ' is read; its Left and Top are compared with the values from getRangeRealLoc.
        Dim theCht As Microsoft.Office.Interop.Excel.ChartObject = CType(currSht.ChartObjects(), Microsoft.Office.Interop.Excel.ChartObjects).Add(rngCurr.Left, rngCurr.Top, 1, 1)
        Dim dX As Double
        Dim dY As Double
        With theCht
            ' Example: a chart Left of 100 against an rLeft of 96 gives dX = 80.
            dX = (.Left - rLeft) * 20
            dY = (.Top - rTop) * 20

            .Activate()
            .Delete()
        End With

        Dim hw As Integer
        Dim hwExcel As Integer

        ' Looks for the XLDESK child of the container window and then the EXCELE child of that. If
        ' EXCELE is not found, the method returns with left and top unchanged.
        hw = ExcelHost.GetWindowHwnd(GetWinContainerHwnd(), 0, "XLDESK", vbNullString)
        hwExcel = ExcelHost.GetWindowHwnd(hw, 0, "EXCELE", vbNullString)

        If hwExcel = 0 Then Exit Sub

        Dim tRect As ExcelHost.CellRect
        Dim cRect As ExcelHost.CellRect

        ExcelHost.GetWindowRect(hw, cRect)
        ExcelHost.GetWindowRect(hwExcel, tRect)

        ' When the EXCELE rectangle has zero width, dX is scaled by the window zoom and dY is not.
        ' Example: with Left 500, dX 80 and zoom 150, left becomes 500 + 80 * 150 / 100 = 620.
        If tRect.Left = tRect.Right Then
            left = tRect.Left + dX * CDbl(ExcelHost.ExcelApplication.ActiveWindow.Zoom) / 100
            top = tRect.Top + dY
        Else
            left = tRect.Left
            top = tRect.Top
        End If

        ' The result is clamped to the XLDESK rectangle; past the right or bottom edge, the
        ' position is pulled back by 225 or 80 from that edge instead of sitting on it.
        If left < cRect.Left Then
            left = cRect.Left
        ElseIf left > cRect.Right Then
            left = cRect.Right - 225
        End If

        If top < cRect.Top Then
            top = cRect.Top
        ElseIf top > cRect.Bottom Then
            top = cRect.Bottom - 80
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when it changed Excel's DisplayAlerts. If _calcEventsFlag already equals
    ''' enabled, Excel is not checked. If Excel already has the requested value, the flag is not
    ''' updated.
    ''' </summary>
    Public Function DisplayAlerts(ByVal enabled As Boolean) As Boolean Implements IOperator.DisplayAlerts
        '对提示框的控制
        If _calcEventsFlag = enabled Then
            DisplayAlerts = False
            Exit Function
        End If
        If ExcelHost.ExcelApplication.DisplayAlerts = enabled Then
            DisplayAlerts = False
            Exit Function
        Else
            ExcelHost.ExcelApplication.DisplayAlerts = enabled
            _calcEventsFlag = enabled
            DisplayAlerts = True
        End If
    End Function

    ''' <summary>
    ''' Passing False saves the current calculation mode in _defaultCalculation and switches to
    ''' manual; passing True restores the saved mode. The False call must come first for the saved
    ''' mode to be the one that was in use.
    ''' </summary>
    Public Function EnableCalculation(ByVal enabled As Boolean) As Boolean
        'xlCalculationAutomatic = -4105, XlCalculationManual, XlCalculationSemiautomatic
        '会重新计算, xlCalculationManual 不会重新计算

        '对自动计算过程的设置

        If _calculationSuspended = enabled Then
            EnableCalculation = False
            Exit Function
        End If

        If enabled = False Then
            ' If calculation is already manual, the saved mode is kept and the flag is not
            ' changed, so a later True call restores what was saved earlier.
            If ExcelHost.ExcelApplication.Calculation = Excel.XlCalculation.xlCalculationManual Then
                EnableCalculation = False
                Exit Function
            Else
                _defaultCalculation = ExcelHost.ExcelApplication.Calculation
                ExcelHost.ExcelApplication.Calculation = Excel.XlCalculation.xlCalculationManual
            End If
        Else
            If ExcelHost.ExcelApplication.Calculation = _defaultCalculation Then
                EnableCalculation = False
                Exit Function
            Else
                ExcelHost.ExcelApplication.Calculation = _defaultCalculation
            End If
        End If

        ' Reached only after a mode was written, so the flag and the return value of True both
        ' mean that this call changed Excel.
        _calculationSuspended = enabled

        EnableCalculation = True
    End Function

    ''' <summary>
    ''' Same pattern as DisplayAlerts, applied to ScreenUpdating with _excelEventsEnabled: it
    ''' returns True only when it wrote a new value.
    ''' </summary>
    Public Function screenRefresh(ByVal refresh As Boolean) As Boolean Implements IOperator.screenRefresh
        '控制屏幕刷新过程
        If _excelEventsEnabled = refresh Then
            screenRefresh = False
            Exit Function
        Else
            If ExcelHost.ExcelApplication.ScreenUpdating() = refresh Then
                screenRefresh = False
                Exit Function
            Else
                ExcelHost.ExcelApplication.ScreenUpdating = refresh
                ' The flag is taken from the value Excel reports back after the write, not from
                ' the argument.
                _excelEventsEnabled = ExcelHost.ExcelApplication.ScreenUpdating
                screenRefresh = True
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns False only when both the flag and Excel already match the request; otherwise it
    ''' writes both and returns True. Example: with events on, EnableEvent(False) returns True, and
    ''' a nested second EnableEvent(False) returns False, so only the outer caller turns events back
    ''' on.
    ''' </summary>
    Public Function EnableEvent(ByVal enabled As Boolean) As Boolean Implements IOperator.EnableEvent

        If _eventsSuspended = (Not enabled) AndAlso ExcelHost.ExcelApplication.EnableEvents = enabled Then
            EnableEvent = False
            Exit Function
        Else
            _eventsSuspended = Not (enabled)
            ExcelHost.ExcelApplication.EnableEvents = enabled
            EnableEvent = True
        End If
    End Function

    ''' <summary>
    ''' An empty name leaves both the caption and the Saved state alone. Otherwise Saved defaults to
    ''' False, so the workbook shows as modified unless the caller passes True.
    ''' </summary>
    Public Sub SetWinCaption(ByVal name As String, Optional ByVal saved As Boolean = False) Implements IOperator.SetWinCaption
        If name.Length > 0 Then
            ExcelHost.ExcelApplication.ActiveWindow.Caption = name
            ExcelHost.ExcelApplication.ActiveWorkbook.Saved = saved
        End If
    End Sub

    ''' <summary>
    ''' Checks whether a workbook with this name is open in a visible Excel, not whether a file
    ''' exists on disk; an indexer miss throws, which is caught and gives False.
    ''' </summary>
    Public Function XlFileExists(ByVal path As String) As Boolean
        '判断路径的时候可以替换掉 Dir() 函数来实现

        If ExcelHost.ExcelApplication.Visible AndAlso ExcelHost.ExcelApplication.Workbooks.Count > 0 Then
            Try
                If Not ExcelHost.ExcelApplication.Workbooks(path) Is Nothing Then
                    Return True
                End If
            Catch ex As System.Exception
            End Try
        End If
        Return False
    End Function

    Public Sub CloseBook(Optional ByVal noSave As Boolean = True, Optional ByRef closed As Boolean = False, Optional ByVal fileName As String = "") Implements IOperator.CloseBook
        Dim orgSaved As Boolean = False
        Dim selectedWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        ' Closes the active workbook when fileName is empty, or else the open workbook with that
        ' name.
        If String.IsNullOrEmpty(fileName) Then
            selectedWorkbook = ExcelHost.ExcelApplication.ActiveWorkbook
        Else
            selectedWorkbook = ExcelHost.ExcelApplication.Workbooks(fileName)
        End If
        If selectedWorkbook Is Nothing Then
            Throw New Exception("不存在活动工作簿，无法关闭")
        End If

        ' With noSave set, the workbook is marked as saved so Close neither prompts nor writes it,
        ' and SaveHandled is raised for the duration of the close.
        If noSave Then     ' NoSave----是否保存文件，再决定置 代理保存事件标识
            selectedWorkbook.Saved = True
            orgSaved = ExcelHost.SaveHandled
            ExcelHost.SaveHandled = True
        End If

        ' Cached styles are removed by workbook name before Close, while the name is still
        ' readable.
        RemoveCachedStyles(selectedWorkbook.Name)

        Dim enentEnabled As Boolean = False
        Try
            enentEnabled = EnableEvent(False)      '禁止事件
            ' The argument is SaveChanges, so the workbook is saved on close only when noSave is
            ' False.
            selectedWorkbook.Close(Not noSave)     ' CloseBook允许事件,  避免保存项目
        Catch ex As System.Exception
        Finally
            If enentEnabled Then EnableEvent(True)
        End Try
        ' Set even when Close threw, because the exception is swallowed above.
        closed = True          '设置关闭标识
        ' When noSave is False, orgSaved stays False, so SaveHandled always ends False in that
        ' case.
        ExcelHost.SaveHandled = orgSaved
    End Sub

    ''' <summary>
    ''' Clears the current document state, hides the menus, refreshes menu state and closes the
    ''' assistant dialog before raising afterLogout, so handlers see the logged-out state.
    ''' </summary>
    Public Function logout() As Boolean Implements IOperator.logout
        clearCurrentDocInfo(True, False, False, False, "", "", "")
        HideMenuItems()

        RefreshMenuState()
        SharedState.XlMain.CloseAiDlg()
        RaiseEvent afterLogout()

        Return True
    End Function

    ''' <summary>
    ''' Hides both bars and every design, fill and case menu item listed here; nothing is shown
    ''' again, and logout calls RefreshMenuState right after.
    ''' </summary>
    Private Sub HideMenuItems()
        CustomUIState.Visible("Bar_0") = False
        CustomUIState.Visible("Bar_1") = False

        CustomUIState.Visible(CESEnum_MenuPara.TmpProp) = False   '模板属性
        CustomUIState.Visible(CESEnum_MenuPara.TmpAuth) = False  '模板授权
        CustomUIState.Visible(CESEnum_MenuPara.FldSingle) = False   '单字段属性
        CustomUIState.Visible(CESEnum_MenuPara.FldMulti) = False  '多字段属性
        CustomUIState.Visible(CESEnum_MenuPara.Table) = False    '表格语义
        CustomUIState.Visible(CESEnum_MenuPara.Rule) = False    '单元格规则
        CustomUIState.Visible(CESEnum_MenuPara.OperationGroup) = False
        CustomUIState.Visible(CESEnum_MenuPara.Workflow) = False
        CustomUIState.Visible(CESEnum_MenuPara.WorkflowRemove) = False

        CustomUIState.Visible(CESEnum_MenuPara.PrtProp) = False   '打印属性
        CustomUIState.Visible(CESEnum_MenuPara.CaseSave) = False    '案例保存
        CustomUIState.Visible(CESEnum_MenuPara.CaseSaveAs) = False   '案例另存为
        CustomUIState.Visible(CESEnum_MenuPara.ApplyRule) = False  '应用业务规则
        CustomUIState.Visible(CESEnum_MenuPara.FillInsRow) = False  '插入行
        CustomUIState.Visible(CESEnum_MenuPara.FillDelRow) = False     '删除行
        CustomUIState.Visible(CESEnum_MenuPara.FillInsColumn) = False     '(右)插入列
        CustomUIState.Visible(CESEnum_MenuPara.FillDelColumn) = False    '(右)删除列
        CustomUIState.Visible(CESEnum_MenuPara.FillMerge) = False    '合并拆分   (4-07)
        CustomUIState.Visible(CESEnum_MenuPara.FillUnMerge) = False    ' 新增
        CustomUIState.Visible(CESEnum_MenuPara.FillLink) = False    ' 外部数据
        CustomUIState.Visible(CESEnum_MenuPara.FillPicture) = False    ' 插图片    (4-07)
        CustomUIState.Visible(CESEnum_MenuPara.FillDate) = False     '填日期
        CustomUIState.Visible(CESEnum_MenuPara.FillPopup) = False  ' 选择项
        CustomUIState.Visible(CESEnum_MenuPara.FillPrevPage) = False     '上一页
        CustomUIState.Visible(CESEnum_MenuPara.FillNextPage) = False    '下一页
        CustomUIState.Visible(CESEnum_MenuPara.FillTempSave) = False    '暂存
        CustomUIState.Visible(CESEnum_MenuPara.FillUntreadWI) = False    '未读工作事项
        CustomUIState.Visible(CESEnum_MenuPara.FillPrint) = False    '打印
        CustomUIState.Visible(CESEnum_MenuPara.FillLinkSaveAs) = False
        CustomUIState.Visible(CESEnum_MenuPara.FillRelatedDocs) = False  '相关文件

        CustomUIState.Visible(CESEnum_MenuPara.CaseEdit) = False   '案例编辑
        CustomUIState.Visible(CESEnum_MenuPara.CaseRedo) = False    '案例恢复
        CustomUIState.Visible(CESEnum_MenuPara.ShowPic) = False    '显示图章
        CustomUIState.Visible(CESEnum_MenuPara.DeletePic) = False    '删除图章
        CustomUIState.Visible(CESEnum_MenuPara.CaseCopyNew) = False    '案例拷贝转新建

        CustomUIState.Visible(CESEnum_MenuPara.Unprotect) = False 'Unprotect特权
        CustomUIState.Visible(CESEnum_MenuPara.ShowAi) = False  '显示助手


    End Sub

    ''' <summary>
    ''' Refreshes the toolbar, paste and print menu states; initMenu calls it before building the
    ''' submenus.
    ''' </summary>
    Friend Sub deleteMenu() Implements IOperator.deleteMenu
        RefreshToolBarState()
        UpdatePasteMenuState()
        UpdatePrintMenuState()

        If ExcelHost.IsStandalone Then Exit Sub
    End Sub

    ''' <summary>
    ''' In standalone mode no menus are built; otherwise menu state is refreshed first, then the
    ''' fill/other submenu and finally the main submenu are built.
    ''' </summary>
    Friend Sub initMenu() Implements IOperator.initMenu

        If ExcelHost.IsStandalone Then Exit Sub

        deleteMenu()
        setupSubMenu_Fill_Other()
        setupSubMenu_Main()
    End Sub

End Class
