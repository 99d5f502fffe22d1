' Wraps a running Excel application, reached through ExcelHost.ExcelApplication, behind IOperator
' and some extra public members, and turns sheet indexes and row/column numbers into Excel Range
' calls. Sheets are addressed by 1-based index in ActiveWorkbook.Worksheets, so every
' sheetId-based call acts on whichever workbook is active when it runs. The single-cell getValue2,
' setValue2 and GetCellLock go through the top-left cell of the merge area, so a merged block
' behaves as one cell. Event pumping and calculation control keep state in fields:
' PumpPendingExcelEvents loops until StopPendingExcelEvents clears _pendingEventsActive, and
' AutoCalStop stores the previous calculation mode in _savedCalcMode before switching Excel to
' manual.
Imports System.Threading
Imports System.Runtime.InteropServices
Imports Excel = Microsoft.Office.Interop.Excel

Partial Public Class xlOperator
    Inherits StandardOleMarshalObject
    Implements IOperator

    ''' <summary>
    ''' 类标识
    ''' </summary>
    ''' <remarks></remarks>
    Public Const ClassId As String = "b7b776c8-856b-4584-acf6-f167bdefdd3e"
    ''' <summary>
    ''' 组件对象模型接口标识
    ''' </summary>
    ''' <remarks></remarks>
    Public Const InterfaceId As String = "85555649-2043-4811-aa3a-27ea15f0e1a5"
    ''' <summary>
    ''' 事件接口标识
    ''' </summary>
    ''' <remarks></remarks>
    Public Const EventsId As String = "9cab79e6-05cb-476f-9c5f-abc9e58690e7"

#Region " Event support"

    ''' <summary>
    ''' These events are raised to subscribers of this object; their delegate types carry the event
    ''' signatures.
    ''' </summary>
    Public Event ButtonClick As ButtonClickEventHandler
    Public Event afterLogout As afterLogoutEventHandler
    Public Event OnPasteVOnly As OnPasteVOnlyEventHandler

#End Region

#Region "内部变量"

    Private Const DefaultRatio As Double = 0.75

    ''' <summary>
    ''' Lookup from integer command ids to command names; the ids are used as given and only this
    ''' table ties them to a name.
    ''' </summary>
    Private _commandNames As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String) From {
        {586, "TableInsert"},
        {501, "FrameCreateLeft"},
        {523, "CreateDiagram"},
        {215, "TableOfContentsUpdate"},
        {1048, "MacroConditions"},
        {4, "FilePrint"}
    }

    Private _formulaCache As Dictionary(Of String, Object)

    Private _cellStyles As CellStyleSet = Nothing

    Private _pendingItems As New Hashtable
    Private _cellEntries As New Collection
    Private _xmlDocument As New XmlDocument

    ''' <summary>
    ''' Declared WithEvents so that Handles clauses on these command bar buttons are attached and
    ''' detached whenever the fields are assigned.
    ''' </summary>
    Friend WithEvents m_mnuPaste As Microsoft.Office.Core.CommandBarButton
    Friend WithEvents m_mnuPasteSpecial As Microsoft.Office.Core.CommandBarButton

    Private _cachedValue1 As Object = Nothing
    Private _cachedValue2 As Object = Nothing

    Private _cachedValue3 As Object = Nothing
    Private _cachedValue4 As Object = Nothing

    '允许用户添加的工具条
    Private _toolPrefixes() As String = {"Tool_", "ToolPrev_", "ToolList_", "ToolListPrev_"}

    Private Const UdfClassName As String = "EsXlFunc.MyFunctions"

    Private _toolbarState As CellQuery

    Private _eventsSuspended As Boolean = False
    Private _excelEventsEnabled As Boolean = True
    Private _calcEventsFlag As Boolean = True
    Private _hasCachedRange As Boolean = False
    Private _cellValues As Object(,)
    Private _cachedActiveCell As Excel.Range = Nothing
    Private _cellCache As New Hashtable
    Private _calculationSuspended As Boolean = True
    Private _defaultCalculation As Integer = -4105
    Private _eventsPending As Boolean = True
    Private _isDisposed As Boolean
    Private _pendingEventsActive As Boolean = False
    Private _formatBackup As CellFormat2
    Private _protectPassword As String = ""

#End Region

    Private _controlRegistry As New Dictionary(Of String, Tuple(Of String, ControlInfo))

    Private Const ControlPrefix As String = "ESControl_"
    Private Const FormControlEventPrefix As String = "FormControlEvent"

    ''' <summary>
    ''' Declare with the A alias calls the ANSI entry points, so String arguments are marshalled as
    ''' ANSI buffers; GetSystemDirectoryA writes into lpBuffer and returns the number of characters
    ''' written.
    ''' </summary>
    Private Declare Function GetSystemDirectory Lib "kernel32" Alias "GetSystemDirectoryA" (ByVal lpBuffer As String, ByVal nSize As Integer) As Integer
    Private Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hwnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer

    ''' <summary>
    ''' 执行EXCEL的挂起消息，即在VBA的内部循环中执行Excel的排队事件
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function StartPendingExcelEvents() As Boolean
        ' Runs the workbook macro named DoPendingExcelEvents once; any failure, such as no macro
        ' by that name, is caught and the method still reports True.
        Try
            ExcelHost.ExcelApplication.Run("DoPendingExcelEvents")
        Catch ex As Exception
            Return True
        End Try

        Return True
    End Function

    Private Sub PumpPendingExcelEvents()
        ' Runs the same macro once per second for as long as _pendingEventsActive stays True; the
        ' loop blocks its thread, and only StopPendingExcelEvents, called from somewhere else,
        ' ends it.
        While _pendingEventsActive
            ''执行EXCEL的挂起消息，每隔一秒执行一次
            ExcelHost.ExcelApplication.Run("DoPendingExcelEvents")
            Thread.Sleep(1000)
        End While
    End Sub

    Public Sub StopPendingExcelEvents()

        ' Clearing the flag stops PumpPendingExcelEvents after its current one-second sleep, not
        ' at once.
        _pendingEventsActive = False

    End Sub

    Public Function MyHwnd() As Integer

        ' With no Excel application attached there is no window, so 0 is returned as the handle.
        If ExcelHost.ExcelApplication Is Nothing Then
            Return 0
        End If

        ' Before Excel 2013 the application's own Hwnd property is used directly.
        If ExcelHost.IsExcel2013OrGreater = False Then

            Return ExcelHost.ExcelApplication.Hwnd

        End If
        Dim fromHWND As IntPtr
        Dim strClassName As String = "XLMAIN"
        ' For Excel 2013 and later, the handle is found by searching for a top-level window whose
        ' class is XLMAIN and whose title equals the application's current Caption. FindWindow
        ' returns zero when no window matches, so the method then returns 0.
        fromHWND = Ocx11_x64.NativeMethods.FindWindow(strClassName, ExcelHost.ExcelApplication.Caption)
        Return CInt(fromHWND)

    End Function

    Public Function Hwnd() As Integer
        Return ExcelHost.ExcelApplication.Hwnd
    End Function


    Public ReadOnly Property ActiveWorkbook As Object
        Get
            Return ExcelHost.ExcelApplication.ActiveWorkbook
        End Get
    End Property

    ''' <summary>
    ''' 返回当前活动工作簿的文件名 excel 专用
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ActiveWorkbookFullName() As String
        Get
            ' Returns an empty string instead of failing when no workbook is active.
            If ExcelHost.ExcelApplication.ActiveWorkbook Is Nothing Then
                Return ""
            End If
            Return ExcelHost.ExcelApplication.ActiveWorkbook.FullName
        End Get
    End Property

    ''' <summary>
    ''' 返回当前活动工作簿的文件名
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ActiveWorkbookName() As String
        Get
            If ExcelHost.ExcelApplication.ActiveWorkbook Is Nothing Then
                Return ""
            End If
            Return ExcelHost.ExcelApplication.ActiveWorkbook.Name
        End Get
    End Property

    ''' <summary>
    ''' 返回工作簿的个数
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property WorkbooksCount() As Integer

        Get
            Return ExcelHost.ExcelApplication.Workbooks.Count
        End Get
    End Property

    ''' <summary>
    ''' 禁止事件的属性
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property IsPassEvent() As Boolean
        Get
            ' Reports the _eventsSuspended flag; the property only reads it.
            Return _eventsSuspended
        End Get
    End Property
    Public ReadOnly Property IsEqualOrGreaterExcel2007() As Boolean
        Get
            Return ExcelHost.IsExcel2007OrGreater
        End Get
    End Property
    Public ReadOnly Property IsWps() As Boolean
        Get
            ' Returns ExcelHost.FullCalcOnStart as it stands.
            Return ExcelHost.FullCalcOnStart
        End Get
    End Property
    ''' <summary>
    ''' 是否是新版本
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsEqualOrGreaterExcel2013() As Boolean
        Get
            Return ExcelHost.IsExcel2013OrGreater
        End Get
    End Property

    Public Property PassClose() As Boolean
        Get
            Return ExcelHost.PassClose
        End Get
        Set(ByVal Value As Boolean)
            ' The value is stored on ExcelHost, so every caller that uses ExcelHost sees the same
            ' setting.
            ExcelHost.PassClose = Value
        End Set
    End Property


    ''' <summary>
    ''' 主程序EXCEL属性不可读
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property ActiveCell() As Object
        Get
            Return ExcelHost.ExcelApplication.ActiveCell
        End Get
    End Property

    ''' <summary>
    ''' 获取主程序当前活动单元格的列号
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property activeColumn() As Integer Implements IOperator.activeColumn
        Get
            Return ExcelHost.ExcelApplication.ActiveCell.Column
        End Get
    End Property

    ''' <summary>
    ''' 获取主程序当前活动单元格的行号
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property activeRow() As Integer Implements IOperator.activeRow
        Get
            Return ExcelHost.ExcelApplication.ActiveCell.Row
        End Get
    End Property

    ''' <summary>
    ''' 获取处于活动状态的工作表的ID
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property activeSheetId() As Integer Implements IOperator.activeSheetId
        Get
            Return CType(ExcelHost.ExcelApplication.ActiveSheet, Excel.Worksheet).Index
        End Get
    End Property

    ''' <summary>
    ''' 获取主程序的选择的区域
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property selection() As String Implements IOperator.selection
        Get
            Return CType(ExcelHost.ExcelApplication.Selection, Excel.Range).Address(ReferenceStyle:=Excel.XlReferenceStyle.xlA1)
        End Get
    End Property

    ''' <summary>
    ''' 获取主程序当前活动单元格的VALUE2属性
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Property value2() As Object Implements IOperator.value2
        Get
            ' Cells(1, 1) of the active cell is that cell itself; Value2 gives dates and currency
            ' as plain Double values.
            Return CType(ExcelHost.ExcelApplication.ActiveCell.Cells(1, 1), Excel.Range).Value2
        End Get
        Set(ByVal value As Object)
            CType(ExcelHost.ExcelApplication.ActiveCell.Cells(1, 1), Excel.Range).Value2 = value
        End Set
    End Property

    ''' <summary>
    ''' 获取当前活动工作簿的NAME
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ActivateWorkBook() As String Implements IOperator.ActivateWorkBook
        Get
            ' Checks the workbook count and ActiveWorkbook, and returns an empty string
            ' when no workbook is open or active.
            If ExcelHost.ExcelApplication.Workbooks.Count = 0 OrElse ExcelHost.ExcelApplication.ActiveWorkbook Is Nothing Then
                Return ""
            End If
            ' The name is taken from ActiveWorkbook, not from Workbooks, so with several workbooks
            ' open the one in front wins.
            Return ExcelHost.ExcelApplication.ActiveWorkbook.Name
        End Get
    End Property

    ''' <summary>
    ''' 获取程序的版本号
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Version() As String
        Get
            Return ExcelHost.ExcelApplication.Version
        End Get
    End Property

    ''' <summary>
    ''' 获取EXCEL单元格的属性
    ''' </summary>
    ''' <param name="rng"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetRangeProp(ByVal rng As Excel.Range) As Object()
        ' A Nothing range gives Nothing instead of an array, so callers must check before
        ' indexing.
        If rng Is Nothing Then
            Return Nothing
        End If

        ' The array has five slots, 0 to 4: first row, first column, last row, last column and the
        ' Locked flag of the top-left cell.
        Dim tempObj(4) As Object

        With rng
            tempObj(0) = .Row
            tempObj(1) = .Column
            ' Last row and column come from start plus count minus one. For B3:D7: row 3, column
            ' 2, last row 3 + 5 - 1 = 7, last column 2 + 3 - 1 = 4. Adding to an Object element
            ' relies on late binding.
            tempObj(2) = tempObj(0) + .Rows.Count - 1
            tempObj(3) = tempObj(1) + .Columns.Count - 1
            tempObj(4) = .Cells(1, 1).Locked
        End With

        Return tempObj

    End Function


    ''' <summary>
    ''' 返回包含给定区域首尾合并单元格在内的外围区域
    ''' </summary>
    ''' <param name="rng"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetRangeOuterMergeArea(ByVal rng As Excel.Range) As Object
        Dim tempRng As Excel.Range
        Dim col1 As Integer, col2 As Integer
        Dim row1 As Integer, row2 As Integer

        ' The top-left corner is taken from the merge area of the first cell, which may start
        ' above or left of the range.
        tempRng = rng.Cells(1, 1).MergeArea
        With tempRng
            row1 = .Row
            col1 = .Column
        End With
        ' The bottom-right corner is taken from the merge area of the last cell. For B2:C3, where
        ' B2 lies in merged A1:B2 and C3 in merged C3:D5, the result is A1:D5.
        tempRng = rng.Cells(rng.Rows.Count, rng.Columns.Count).MergeArea
        With tempRng
            row2 = .Row + .Rows.Count - 1
            col2 = .Column + .Columns.Count - 1
        End With

        With rng.Worksheet
            ' The corners are turned back into one rectangular range on the same worksheet, so
            ' merged blocks at both ends are fully included.
            tempRng = .Range(.Cells(row1, col1), .Cells(row2, col2))
        End With

        Return tempRng
    End Function

    ''' <summary>
    ''' 设置EXCEL的单元格范围
    ''' </summary>
    ''' <param name="sheetId"></param>
    ''' <param name="r1"></param>
    ''' <param name="c1"></param>
    ''' <param name="r2"></param>
    ''' <param name="c2"></param>
    ''' <remarks></remarks>
    Public Sub SetRangeFocus(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer)

        Dim sh As Excel.Worksheet
        Dim rng As Excel.Range

        sh = TryCast(ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(sheetId), Excel.Worksheet)

        With sh
            ' The range is built from the single cell at (r1, c1).
            rng = .Range(.Cells(r1, c1), .Cells(r1, c1))
        End With

        If rng Is Nothing Then
            Exit Sub
        End If

        ' SelectRange activates the sheet if needed and selects the cell; it does nothing for a
        ' hidden sheet and swallows errors.
        SelectRange(rng)

    End Sub

    ''' <summary>
    ''' 检测给定的工作表的单元格是否是隐藏的，工作表不可见时也视为隐藏
    ''' </summary>
    ''' <param name="sheetId"></param>
    ''' <param name="r1"></param>
    ''' <param name="c1"></param>
    ''' <param name="r2"></param>
    ''' <param name="c2"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsRngHidden(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer) As Boolean

        ' The returned flag means hidden: it starts as True and is only cleared when the cell is
        ' shown.
        Dim bVisible As Boolean = True
        Dim sh As Excel.Worksheet
        Dim rng As Excel.Range
        sh = TryCast(ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(sheetId), Excel.Worksheet)

        ' Any visibility other than xlSheetVisible, hidden or very hidden, returns True at once,
        ' without looking at the cell.
        If sh.Visible <> Excel.XlSheetVisibility.xlSheetVisible Then
            Return bVisible
        End If

        With sh
            rng = .Range(.Cells(r1, c1), .Cells(r1, c1))
        End With


        ' The result is False only when neither the cell's row nor its column is hidden. For
        ' example, a cell in a hidden column gives True even if its row is shown.
        If Not rng.EntireRow.Hidden And Not rng.EntireColumn.Hidden Then
            bVisible = False
        End If

        Return bVisible

    End Function

    Private Sub SelectRange(ByVal target As Excel.Range)
        Try
            ' Every failure below, including a Nothing ActiveSheet when a chart sheet is active,
            ' is caught and ignored, so selecting is best-effort.
            If target Is Nothing Then Exit Sub

            ' A range on a hidden sheet cannot be selected, so the method leaves without changing
            ' anything.
            If target.Worksheet.Visible <> Excel.XlSheetVisibility.xlSheetVisible Then Exit Sub

            ' Sheets are compared by Index, and the target sheet is activated only when it is not
            ' already active.
            If target.Worksheet.Index <> TryCast(ExcelHost.ExcelApplication.ActiveSheet, Excel.Worksheet).Index Then
                CType(target.Worksheet, Excel._Worksheet).Activate()
            End If

            ' Select is called only when the target's address differs from the active cell's,
            ' compared without regard to case. Re-selecting the cell that is already active would
            ' only raise selection events again.
            If ExcelHost.ExcelApplication.ActiveCell Is Nothing OrElse String.Compare(target.Address(), ExcelHost.ExcelApplication.ActiveCell.Address(), True) <> 0 Then
                target.Select()
            End If
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' 检测rng是否只有一个单元格的范围，常规单元格和合并的单元格都是一个单元格，区域选择和直接选择时，MELGE.ADDRESS是不一样的
    ''' </summary>
    ''' <param name="rng"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsSingleCell(ByVal rng As Excel.Range) As Boolean
        ' Compares the merge areas of the first and last cell, ignoring case. A merged A1:B2 gives
        ' $A$1:$B$2 for both and returns True; unmerged A1:B1 gives $A$1 against $B$1 and returns
        ' False.
        Return LCase(rng.Cells(1, 1).MergeArea.Address()) = LCase(rng.Cells(rng.Rows.Count, rng.Columns.Count).MergeArea.Address())

    End Function

    ''' <summary>
    ''' 获取EXCEL单元格CELL的值
    ''' </summary>
    ''' <param name="sheetId">工作表的名字</param>
    ''' <param name="r1">起始行</param>
    ''' <param name="c1">起始列</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getValue2(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer) As Object Implements IOperator.getValue2

        Dim rng As Excel.Range
        Dim sh As Excel.Worksheet
        sh = TryCast(ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(sheetId), Excel.Worksheet)
        With sh
            rng = .Cells(r1, c1)
        End With
        ' Reads from the top-left cell of the merge area, because Excel keeps a merged block's
        ' value there. For C4 inside merged B3:D5, the value of B3 is returned.
        Return TryCast(rng.MergeArea.Cells(1, 1), Excel.Range).Value2

    End Function

    ''' <summary>
    ''' 设置EXCEL单元格CELL的值
    ''' </summary>
    ''' <param name="sheetId">工作表的名字</param>
    ''' <param name="r1">起始行</param>
    ''' <param name="c1">起始列</param>
    ''' <remarks></remarks>
    Public Sub setValue2(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByVal value As Object) Implements IOperator.setValue2

        Dim rng As Excel.Range
        Dim sh As Excel.Worksheet
        sh = TryCast(ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(sheetId), Excel.Worksheet)
        With sh
            rng = .Cells(r1, c1)
        End With
        ' Writes to the top-left cell of the merge area, so setting any cell of a merged block
        ' sets the whole block's value.
        TryCast(rng.MergeArea.Cells(1, 1), Excel.Range).Value2 = value

    End Sub

    ''' <summary>
    ''' 获取EXCEL单元格CELL的值
    ''' </summary>
    ''' <param name="sheetId">工作表的名字</param>
    ''' <param name="r1">起始行</param>
    ''' <param name="c1">起始列</param>
    ''' <param name="r2">终止行</param>
    ''' <param name="c2">终止列</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getValue2(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer) As Object Implements IOperator.getValue2
        Dim rng As Excel.Range
        Dim sh As Excel.Worksheet
        sh = TryCast(ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(sheetId), Excel.Worksheet)
        With sh
            ' Builds the rectangle from (r1, c1) to (r2, c2), in either corner order.
            rng = .Range(.Cells(r1, c1), .Cells(r2, c2))
        End With

        ' For a multi-cell rectangle Value2 is a 1-based two-dimensional array; for a single cell
        ' it is a scalar, so callers must handle both shapes.
        Return rng.Value2
    End Function

    ''' <summary>
    ''' 获取EXCEL单元格CELL的属性
    ''' </summary>
    ''' <param name="sheetId">工作表的名字</param>
    ''' <param name="r1">起始行</param>
    ''' <param name="c1">起始列</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetCellLock(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer) As Boolean
        Dim rng As Excel.Range
        Dim sh As Excel.Worksheet

        sh = TryCast(ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(sheetId), Excel.Worksheet)
        ' Locked is read from the top-left cell of the merge area, in the same way as getValue2.
        rng = TryCast(sh.Cells(r1, c1).MergeArea.Cells(1, 1), Excel.Range)

        Return CType(rng.Locked, Boolean)
    End Function

    ''' <summary>
    ''' 获取当前工作表的名字
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property activeSheetName() As String Implements IOperator.activeSheetName
        Get
            ' The CType cast requires the active sheet to be a worksheet; with a chart sheet
            ' active it throws.
            Return CType(ExcelHost.ExcelApplication.ActiveSheet, Excel.Worksheet).Name
        End Get
        Set(ByVal value As String)
            ' Errors are ignored, so an unknown sheet name leaves the active sheet as it was and
            ' raises nothing. Sheets also includes chart sheets.
            On Error Resume Next

            ExcelHost.ExcelApplication.ActiveWorkbook.Sheets(value).Activate()
        End Set
    End Property

    ''' <summary>
    ''' 获取或者设置EXCEL是否进行了修改
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property changed() As Boolean Implements IOperator.changed
        Get
            ' changed is the inverse of the workbook's Saved flag.
            Return Not ExcelHost.ExcelApplication.ActiveWorkbook.Saved
        End Get
        Set(ByVal value As Boolean)
            ' Saved is written only when it differs from the new value, so a redundant assignment
            ' leaves the workbook untouched.
            If ExcelHost.ExcelApplication.ActiveWorkbook.Saved <> (Not value) Then
                ExcelHost.ExcelApplication.ActiveWorkbook.Saved = Not value
            End If
        End Set
    End Property

    ''' <summary>
    ''' 获取EXCEL的工作表数量
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property sheetCount() As Integer Implements IOperator.sheetCount
        Get
            ' Counts only worksheets of the active workbook, not chart sheets, so it matches the
            ' index range used by the sheetId-based methods.
            Return ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets.Count
        End Get
    End Property

    ''' <summary>
    ''' 获取工作表的名称
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property sheetName(ByVal sheetId As Integer) As String
        Get
            If ExcelHost.ExcelApplication.ActiveWorkbook Is Nothing Then
                Return ""
            End If
            ' Indexes outside 1 to Count give an empty string instead of a COM error.
            If sheetId <= 0 Then
                Return ""
            End If
            If sheetId > ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets.Count Then
                Return ""
            End If
            Return CType(ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(sheetId), Excel.Worksheet).Name
        End Get
    End Property

    ''' <summary>
    ''' 获取工作表的ID
    ''' </summary>
    ''' <param name="sheetName">工作表的名字</param>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property sheetId(ByVal sheetName As String) As Integer Implements IOperator.sheetId
        Get
            If ExcelHost.ExcelApplication.ActiveWorkbook Is Nothing Then
                Return 0
            End If
            If String.IsNullOrEmpty(sheetName) Then
                Return 0
            End If
            ' Linear search over 1-based worksheet indexes; the loop bound is evaluated once at
            ' entry, and the first exact name match wins.
            For i As Integer = 1 To sheetCount
                If CType(ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(i), Excel.Worksheet).Name = sheetName Then
                    Return i
                End If
            Next

            ' 0 means not found, the same value returned for no workbook or an empty name.
            Return 0

        End Get
    End Property
    ''' <summary>
    ''' 判断激活的EXCEL单元格是否包含链接
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property hasLink() As Boolean Implements IOperator.hasLink
        Get
            ' A selection that is not a Range, such as a shape or chart, is treated as having no
            ' link.
            If Not TypeOf ExcelHost.ExcelApplication.Selection Is Excel.Range Then
                Return False
            End If

            Dim ret As Boolean
            Dim rng As Excel.Range = CType(ExcelHost.ExcelApplication.Selection, Excel.Range)

            ret = rng.Hyperlinks.Count > 0

            If ret Then
                ' The result is True only when the first hyperlink's Address is empty. That is the
                ' case for links to a place in the workbook, which keep their target in
                ' SubAddress, while a link to a file or URL gives False.
                ret = (CType(rng, Excel.Range).Hyperlinks(1).Address = "")
            End If

            rng = Nothing

            Return ret

        End Get


    End Property

    ''' <summary>
    ''' Holds -1 until AutoCalStop records the calculation mode that was active before it switched
    ''' to manual.
    ''' </summary>
    Private _savedCalcMode As Integer = -1

    ''' <summary>
    ''' 自动计算临时停用
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub AutoCalStop()
        ''已经是手动计算时不处理
        If ExcelHost.ExcelApplication.Application.Calculation = Excel.XlCalculation.xlCalculationManual Then
            ' If calculation is already manual the method returns early, so a mode saved by an
            ' earlier call is not overwritten with manual.
            Exit Sub
        End If
        ' The current mode is saved before the switch so it can be put back later; the order of
        ' these two lines matters.
        _savedCalcMode = ExcelHost.ExcelApplication.Application.Calculation
        ExcelHost.ExcelApplication.Application.Calculation = Excel.XlCalculation.xlCalculationManual
    End Sub


End Class
