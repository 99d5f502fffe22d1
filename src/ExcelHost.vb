Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' The host the add-in runs in: the Excel application, the host's version and kind, the add-in's state
''' flags, and the message and window helpers every part uses.
''' </summary>
Friend Module ExcelHost

    ''' <summary>
    ''' The host's application object, set by Connect.OnConnection and cleared on disconnection.
    ''' </summary>
    Friend Property ExcelApplication As Excel.Application

#Region "Host version and kind"
    ''' <summary>Excel 2007 (12) or later; set by OfficeAddInHelper.DetectOfficeVersion, as are the flags below.</summary>
    Friend Property Version12OrLater As Boolean
    ''' <summary>Excel 2007 (12) or later.</summary>
    Friend Property Excel2007OrLater As Boolean
    ''' <summary>Excel 2010 (14) or later: there is no version 13.</summary>
    Friend Property Excel2010OrLater As Boolean
    ''' <summary>Excel 2013 (15) or later.</summary>
    Friend Property Excel2013OrLater As Boolean
    ''' <summary>Excel 2016 (16) or later.</summary>
    Friend Property Excel2016OrLater As Boolean
    ''' <summary>An Office 365 licence.</summary>
    Friend Property atd As Boolean

    ''' <summary>
    ''' The host is WPS (et.exe or wps.exe), which computes every formula when a book opens.
    ''' </summary>
    Friend Property FullCalcOnStart As Boolean

    Friend ReadOnly Property IsWps As Boolean
        Get
            Return FullCalcOnStart
        End Get
    End Property

    Friend ReadOnly Property IsMsExcel As Boolean
        Get
            Return Not FullCalcOnStart
        End Get
    End Property

    ''' <summary>The ribbon of Office 2010 and later (ActivateTab, InvalidateControlMso, the 2009/07 schema).</summary>
    Friend ReadOnly Property IsVer14AndAbove As Boolean
        Get
            Return Excel2010OrLater
        End Get
    End Property

    Friend ReadOnly Property IsExcel2007OrGreater As Boolean
        Get
            Return Excel2007OrLater
        End Get
    End Property

    Friend ReadOnly Property IsExcel2013OrGreater As Boolean
        Get
            Return Excel2013OrLater
        End Get
    End Property

    ''' <summary>The host's version text, such as "16.0".</summary>
    Friend ReadOnly Property OfficeVersion As String
        Get
            Return ExcelApplication.Version
        End Get
    End Property

    ''' <summary>
    ''' The host lets form controls carry captions of 255 characters, as WPS does, instead of Excel's 32.
    ''' </summary>
    Friend Property AppPlatform As Boolean
#End Region

#Region "State of the add-in"
    ''' <summary>The add-in runs without the product's server: no menus are built and books are saved in their own format.</summary>
    Friend IsStandalone As Boolean
    ''' <summary>Excel is quitting, so the books it closes are left to it.</summary>
    Friend IsQuitting As Boolean
    ''' <summary>The session with the server is open.</summary>
    Friend IsConnected As Boolean
    ''' <summary>A lost session is being opened again by the user.</summary>
    Friend IsReconnectInUI As Boolean
    ''' <summary>Auto-login is configured: Excel started hidden is given a book to log in with.</summary>
    Friend m_blnAutoLogin As Boolean
    ''' <summary>The add-in closes a book itself, so the save handler keeps out.</summary>
    Friend SaveHandled As Boolean
    ''' <summary>The next close of a book is let through.</summary>
    Friend PassClose As Boolean
    ''' <summary>A book is being opened; event work waits.</summary>
    Friend FileOpening As Boolean
    ''' <summary>The book structure of a case stays protected.</summary>
    Friend KeepBookProtected As Boolean
    ''' <summary>A protected book may be unprotected to add the add-in's hidden list sheet.</summary>
    Friend bEnableUnlockWK As Boolean = True
    ''' <summary>Opened books are shown maximized.</summary>
    Friend IsWordMaxState As Boolean
    ''' <summary>Pop-ups are placed from the right of the cell (right-to-left layouts).</summary>
    Friend IsFillFromRight As Boolean

    ''' <summary>
    ''' The width of vs as Excel counts it against its 255 limit: a double-byte character counts 2.
    ''' </summary>
    Friend Function TextLength(ByVal vs As String) As Integer
        Dim n As Integer = 0
        For Each ch As Char In vs
            n += If(AscW(ch) > 255 OrElse AscW(ch) < 0, 2, 1)
        Next
        Return n
    End Function
#End Region

#Region "Messages"
    Private Sub Show(ByVal msg As String, ByVal caption As String, ByVal icon As MessageBoxIcon)
        MessageBox.Show(msg, caption, MessageBoxButtons.OK, icon)
    End Sub

    Friend Sub ShowMsg(ByVal msg As String, ByVal caption As String)
        Show(msg, caption, MessageBoxIcon.Information)
    End Sub

    Friend Sub ShowMsg(ByVal ex As Exception, ByVal caption As String)
        Show(ex.Message, caption, MessageBoxIcon.Information)
    End Sub

    Friend Sub ShowError(ByVal msg As String, ByVal caption As String)
        Show(msg, caption, MessageBoxIcon.Error)
    End Sub

    Friend Sub ShowError(ByVal ex As Exception, ByVal caption As String)
        Show(ex.Message, caption, MessageBoxIcon.Error)
    End Sub

    ''' <summary>
    ''' Shows an error of a worksheet function.
    ''' </summary>
    Friend Sub ShowExclamation(ByVal msg As String, ByVal caption As String)
        Show(msg, caption, MessageBoxIcon.Exclamation)
    End Sub

    Friend Sub ShowExclamation(ByVal ex As Exception, ByVal caption As String)
        Show(ex.Message, caption, MessageBoxIcon.Exclamation)
    End Sub

    Friend Sub Alert(ByVal msg As String, ByVal caption As String)
        Show(msg, caption, MessageBoxIcon.Warning)
    End Sub

    Friend Sub HandleError(ByVal ex As Exception, ByVal caption As String)
        Show(ex.Message, caption, MessageBoxIcon.Error)
    End Sub

    Friend Sub ExceptionDeal(ByVal ex As Exception, ByVal caption As String)
        Show(ex.Message, caption, MessageBoxIcon.Error)
    End Sub
#End Region

#Region "Windows and menus"
    ''' <summary>
    ''' A window's rectangle in screen coordinates.
    ''' </summary>
    Friend Structure CellRect
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    ''' <summary>
    ''' A cell whose value the add-in keeps: sheet, row and column, the value it held and the value to
    ''' write back.
    ''' </summary>
    Friend Structure CacheEntry
        Public CellSheetId As Integer
        Public CellRow As Integer
        Public CellCol As Integer
        Public CellOldFormula As Object
        Public CellNewFormula As Object
    End Structure

    ''' <summary>
    ''' Brings the window xlAppHwnd to the foreground.
    ''' </summary>
    Friend Sub BringWindowToFront(ByVal xlAppHwnd As Integer)
        NativeMethods.SetForegroundWindow(New IntPtr(xlAppHwnd))
    End Sub

    ''' <summary>
    ''' Enables or disables the built-in menu controls ids of the host.
    ''' </summary>
    Friend Sub EnableMenuControls(ByVal enable As Boolean, ByVal ParamArray ids() As CESEnum_ExlMenu)
        For Each id As CESEnum_ExlMenu In ids
            Dim ctl As Microsoft.Office.Core.CommandBarControl = ExcelApplication.CommandBars.FindControl(Id:=CInt(id))
            If ctl IsNot Nothing Then ctl.Enabled = enable
        Next
    End Sub

    ''' <summary>
    ''' Enables or disables the host's command bars of the given names; a missing bar is passed over.
    ''' </summary>
    Friend Sub EnableCommandBars(ByVal enable As Boolean, ByVal ParamArray names() As String)
        For Each name As String In names
            Try
                ExcelApplication.CommandBars(name).Enabled = enable
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>
    ''' The first child window of parent after childAfter whose class (type name or control name) is
    ''' className and, unless windowName is Nothing, whose text is windowName; 0 when none. Windows'
    ''' FindWindowEx is not to be had under Mono: the program's Windows Forms windows are searched.
    ''' </summary>
    Friend Function GetWindowHwnd(ByVal parent As Integer, ByVal childAfter As Integer, ByVal className As String, ByVal windowName As String) As Integer
        Dim p As Control = Control.FromHandle(New IntPtr(parent))
        If p Is Nothing Then Return 0
        Dim passed As Boolean = (childAfter = 0)
        For Each c As Control In p.Controls
            If passed AndAlso (c.GetType().Name = className OrElse c.Name = className) AndAlso (windowName Is Nothing OrElse c.Text = windowName) Then
                Return c.Handle.ToInt32()
            End If
            If c.Handle.ToInt32() = childAfter Then passed = True
        Next
        Return 0
    End Function

    ''' <summary>
    ''' The screen rectangle of window hw into rect; False when hw is not a window of this program.
    ''' </summary>
    Friend Function GetWindowRect(ByVal hw As Integer, ByRef rect As CellRect) As Boolean
        Dim c As Control = Control.FromHandle(New IntPtr(hw))
        If c Is Nothing Then Return False
        Dim r As Drawing.Rectangle = If(c.Parent Is Nothing, c.Bounds, c.Parent.RectangleToScreen(c.Bounds))
        rect.Left = r.Left
        rect.Top = r.Top
        rect.Right = r.Right
        rect.Bottom = r.Bottom
        Return True
    End Function
#End Region

End Module
