' Stands in for Excel itself (Microsoft.Office.Interop.Excel.Application): the host program that holds the open
' workbooks and their windows, add-ins, command bars and settings, and raises the application events an add-in
' handles. Everything is kept in memory; workbooks are read from and written to real files through NPOI.
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.Excel
    ''' <summary>
    ''' Models Excel's application object in memory: Application owns one Workbooks list, and its
    ''' Active field, set from outside this class, drives ActiveWorkbook, ActiveSheet, ActiveCell,
    ''' Selection and the Range, Cells, Sheets and Names shortcuts. Other objects raise application
    ''' events only through the Friend On helpers. Those helpers do nothing while EnableEvents is
    ''' False and return any Cancel a handler set. Failures surface as a COMException carrying
    ''' Excel's 1004 code, built by Err1004. Sheets, Names, Cells and Worksheets dereference
    ''' ActiveWorkbook directly, so they throw when no workbook is active, while ActiveSheet,
    ''' ActiveWindow, ActiveCell and Selection give Nothing.
    ''' </summary>
    Public Interface _Application
        ReadOnly Property ActiveWorkbook As Workbook
    End Interface

    Public Class Application
        Implements _Application

        Public Event WorkbookActivate(Wb As Workbook)
        Public Event SheetActivate(Sh As Object)
        Public Event SheetSelectionChange(Sh As Object, Target As Range)
        Public Event SheetChange(Sh As Object, Target As Range)
        Public Event SheetBeforeDoubleClick(Sh As Object, Target As Range, ByRef Cancel As Boolean)
        Public Event SheetBeforeRightClick(Sh As Object, Target As Range, ByRef Cancel As Boolean)
        Public Event SheetFollowHyperlink(Sh As Object, Target As Hyperlink)
        Public Event WorkbookBeforeClose(Wb As Workbook, ByRef Cancel As Boolean)
        Public Event WorkbookBeforePrint(Wb As Workbook, ByRef Cancel As Boolean)
        Public Event WorkbookBeforeSave(Wb As Workbook, SaveAsUI As Boolean, ByRef Cancel As Boolean)

        Public ReadOnly Property Workbooks As Workbooks
        Public ReadOnly Property AddIns As New AddIns
        Public ReadOnly Property COMAddIns As New COMAddIns
        Public ReadOnly Property CommandBars As New CommandBars
        Public ReadOnly Property ErrorCheckingOptions As New ErrorCheckingOptions
        Public ReadOnly Property FindFormat As New CellFormat
        Public Property DisplayAlerts As Boolean = True
        Public Property EnableEvents As Boolean = True
        Public Property ScreenUpdating As Boolean = True
        Public Property Interactive As Boolean = True
        Public Property DisplayFormulaBar As Boolean = True
        Public Property Visible As Boolean = True
        Public Property Calculation As XlCalculation = XlCalculation.xlCalculationAutomatic
        Public Property ReferenceStyle As XlReferenceStyle = XlReferenceStyle.xlA1
        Public Property MoveAfterReturnDirection As XlDirection = XlDirection.xlDown
        Public Property StatusBar As Object = False
        Public Property Caption As Object = "Microsoft Excel"
        Public Property StandardFont As String = "Calibri"
        ''' <summary>
        ''' Version and Build are fixed values here, unlike Excel, which reports those of the
        ''' installed copy.
        ''' </summary>
        Public ReadOnly Property Version As String = "16.0"
        Public ReadOnly Property Build As Integer = 4266
        ''' <summary>Excel's main window: a hidden window of this process, so that the add-in's dialogs can have it as owner.</summary>
        Public ReadOnly Property Hwnd As Integer
            Get
                If m_window Is Nothing Then m_window = New System.Windows.Forms.Form With {.ShowInTaskbar = False}
                Return m_window.Handle.ToInt32()
            End Get
        End Property
        Private m_window As System.Windows.Forms.Form
        ''' <summary>Keys assigned through OnKey, with the macro each runs.</summary>
        Public ReadOnly Property KeyAssignments As New Dictionary(Of String, Object)
        ''' <summary>What was printed, one "book!sheet" entry a sheet: the printer.</summary>
        Public ReadOnly Property PrintLog As New List(Of String)
        ''' <summary>Addresses handed to the system by FollowHyperlink (a browser or the file's program would open them).</summary>
        Public ReadOnly Property FollowedLinks As New List(Of String)
        Friend CopySource As Range
        ''' <summary>The text Excel's last copy put on the clipboard: its copy lasts while the clipboard holds that text.</summary>
        Friend CopyText As String
        Friend Active As Workbook
        Friend LastFind As Object()

        Public Sub New()
            Workbooks = New Workbooks(Me)
        End Sub

        Public ReadOnly Property Application As Application
            Get
                Return Me
            End Get
        End Property
        Public ReadOnly Property Parent As Application
            Get
                Return Me
            End Get
        End Property
        Public ReadOnly Property ActiveWorkbook As Workbook Implements _Application.ActiveWorkbook
            Get
                Return Active
            End Get
        End Property
        Public ReadOnly Property ActiveSheet As Object
            Get
                Return ActiveWorkbook?.ActiveSheet
            End Get
        End Property
        Public ReadOnly Property ActiveWindow As Window
            Get
                Return ActiveWorkbook?.Window
            End Get
        End Property
        Public ReadOnly Property ActiveCell As Range
            Get
                Dim sh As Worksheet = ActiveSheet
                Return If(sh Is Nothing, Nothing, sh.Range(sh.ActiveCellAddress))
            End Get
        End Property
        Public ReadOnly Property Selection As Object
            Get
                Dim sh As Worksheet = ActiveSheet
                Return If(sh Is Nothing, Nothing, sh.Range(sh.SelectionAddress))
            End Get
        End Property
        Public ReadOnly Property Windows As Windows
            Get
                Return New Windows(Workbooks.List.OrderBy(Function(b) If(b Is Active, 0, 1)).Select(Function(b) b.Window))
            End Get
        End Property
        Public ReadOnly Property Worksheets As Sheets
            Get
                Return ActiveWorkbook.Worksheets
            End Get
        End Property
        Public ReadOnly Property Sheets As Sheets
            Get
                Return ActiveWorkbook.Worksheets
            End Get
        End Property
        Public ReadOnly Property Names As Names
            Get
                Return ActiveWorkbook.Names
            End Get
        End Property
        Public ReadOnly Property Cells As Range
            Get
                Return DirectCast(ActiveSheet, Worksheet).Cells
            End Get
        End Property
        Public Function Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            Dim s = TryCast(Cell1, String)
            If s IsNot Nothing AndAlso s.Contains("!") Then
                Dim n = s.LastIndexOf("!"c)
                Return DirectCast(ActiveWorkbook.Worksheets(s.Substring(0, n).Trim("'"c)), Worksheet).Range(s.Substring(n + 1), Cell2)
            End If
            Return DirectCast(ActiveSheet, Worksheet).Range(Cell1, Cell2)
        End Function

        Public Property CutCopyMode As XlCutCopyMode
            Get
                ' Only xlCopy or 0 is ever reported, since this stub has no cut mode, whereas
                ' Excel reports xlCut after a cut.
                Return If(CopySource Is Nothing OrElse System.Windows.Forms.Clipboard.GetText() <> CopyText, 0, XlCutCopyMode.xlCopy)
            End Get
            Set(value As XlCutCopyMode)
                If value = 0 Then CopySource = Nothing
            End Set
        End Property

        Public Sub CalculateFull()
            For Each b In Workbooks.List
                b.Recalculate(True)
            Next
        End Sub

        Public Function International(Index As XlApplicationInternational) As Object
            ' Every index but xlGeneralFormatName gives Nothing in this stub, while Excel returns
            ' a setting for each index.
            Return If(Index = XlApplicationInternational.xlGeneralFormatName, "General", Nothing)
        End Function

        Public Sub OnKey(Key As String, Optional Procedure As Object = Nothing)
            KeyAssignments(Key) = Procedure
        End Sub

        ''' <summary>Excel's input box: the prompt over a text box holding Default, with OK and Cancel. OK gives what the user typed
        ''' (Type 8: the range it names), Cancel gives False.</summary>
        Public Function InputBox(Prompt As String, Optional Title As Object = Nothing, Optional [Default] As Object = Nothing, Optional Left As Object = Nothing,
                                 Optional Top As Object = Nothing, Optional HelpFile As Object = Nothing, Optional HelpContextID As Object = Nothing, Optional Type As Object = Nothing) As Object
            ' Left, Top, HelpFile and HelpContextID are ignored here, and any Type but 8 gives
            ' back text, whereas Excel turns the entry into a number for Type 1.
            Using box As New System.Windows.Forms.Form With {.Text = CStr(Worksheet.Opt(Title, "Input")), .ShowInTaskbar = False, .AutoSize = True}
                Dim typed As New System.Windows.Forms.TextBox With {.Text = CStr(Worksheet.Opt([Default], "")), .Dock = System.Windows.Forms.DockStyle.Top}
                Dim ok As New System.Windows.Forms.Button With {.Text = "OK", .DialogResult = System.Windows.Forms.DialogResult.OK, .Dock = System.Windows.Forms.DockStyle.Bottom}
                Dim cancel As New System.Windows.Forms.Button With {.Text = "Cancel", .DialogResult = System.Windows.Forms.DialogResult.Cancel, .Dock = System.Windows.Forms.DockStyle.Bottom}
                box.Controls.AddRange({typed, New System.Windows.Forms.Label With {.Text = Prompt, .Dock = System.Windows.Forms.DockStyle.Top, .AutoSize = True}, ok, cancel})
                box.AcceptButton = ok : box.CancelButton = cancel : box.ActiveControl = typed
                If box.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Return False
                If Type IsNot Nothing AndAlso CInt(Type) = 8 Then Return Range(typed.Text)
                Return typed.Text
            End Using
        End Function

        ''' <summary>Runs a macro of an open workbook or add-in. VBA is not run here: a macro that exists is taken as run.</summary>
        Public Function Run(Macro As String, ParamArray Args() As Object) As Object
            ' Args are never used, and success only means that some code module of an open
            ' workbook declares a Sub or Function with the name after the last "!".
            Dim name = Macro.Substring(Macro.LastIndexOf("!"c) + 1)
            Dim re As New Text.RegularExpressions.Regex("^\s*(Public\s+)?(Sub|Function)\s+" & Text.RegularExpressions.Regex.Escape(name) & "\b", Text.RegularExpressions.RegexOptions.Multiline Or Text.RegularExpressions.RegexOptions.IgnoreCase)
            For Each b In Workbooks.List
                For Each c As Microsoft.Vbe.Interop.VBComponent In b.VBProject.VBComponents
                    If re.IsMatch(c.CodeModule.Text.ToString()) Then Return Nothing
                Next
            Next
            Throw Err1004("Cannot run the macro '" & Macro & "'. The macro may not be available in this workbook or all macros may be disabled.")
        End Function

        ''' <summary>Double-clicks the active cell, as the user does: raises SheetBeforeDoubleClick.</summary>
        Public Function DoubleClick() As Boolean
            Dim cancel As Boolean
            If EnableEvents AndAlso ActiveCell IsNot Nothing Then RaiseEvent SheetBeforeDoubleClick(ActiveSheet, ActiveCell, cancel)
            Return cancel
        End Function

        ''' <summary>Right-clicks the selection, as the user does: raises SheetBeforeRightClick. Returns whether a handler cancelled the menu.</summary>
        Public Function RightClick() As Boolean
            Dim cancel As Boolean
            If EnableEvents AndAlso Selection IsNot Nothing Then RaiseEvent SheetBeforeRightClick(ActiveSheet, Selection, cancel)
            Return cancel
        End Function

        Public Sub Quit()
            ' Each workbook is closed without saving and without a prompt, whereas Excel asks
            ' about unsaved changes when DisplayAlerts is True.
            For Each b In Workbooks.List.ToList()
                b.Close(False)
            Next
        End Sub

        Friend Sub OnWorkbookActivate(wb As Workbook)
            If EnableEvents Then RaiseEvent WorkbookActivate(wb)
        End Sub
        Friend Sub OnSheetActivate(sh As Worksheet)
            If EnableEvents Then RaiseEvent SheetActivate(sh)
        End Sub
        Friend Sub OnSelectionChange(sh As Worksheet, target As Range)
            If EnableEvents Then RaiseEvent SheetSelectionChange(sh, target)
        End Sub
        Friend Sub OnChange(sh As Worksheet, target As Range)
            If EnableEvents Then RaiseEvent SheetChange(sh, target)
        End Sub
        Friend Sub OnFollowHyperlink(sh As Worksheet, target As Hyperlink)
            If EnableEvents Then RaiseEvent SheetFollowHyperlink(sh, target)
        End Sub
        Friend Function OnBeforeClose(wb As Workbook) As Boolean
            Dim cancel As Boolean
            If EnableEvents Then RaiseEvent WorkbookBeforeClose(wb, cancel)
            Return cancel
        End Function
        Friend Function OnBeforePrint(wb As Workbook) As Boolean
            Dim cancel As Boolean
            If EnableEvents Then RaiseEvent WorkbookBeforePrint(wb, cancel)
            Return cancel
        End Function
        Friend Function OnBeforeSave(wb As Workbook, saveAsUI As Boolean) As Boolean
            Dim cancel As Boolean
            If EnableEvents Then RaiseEvent WorkbookBeforeSave(wb, saveAsUI, cancel)
            Return cancel
        End Function

        ''' <summary>The error Excel raises for a method or property that fails (1004).</summary>
        Friend Shared Function Err1004(message As String) As Exception
            Return New System.Runtime.InteropServices.COMException(message, &H800A03EC)
        End Function
    End Class

    ''' <summary>The open workbooks, in the order they were opened.</summary>
    Public Class Workbooks
        Inherits OfficeList(Of Workbook)
        Private ReadOnly _app As Application
        Private _made As Integer
        Friend Sub New(app As Application)
            MyBase.New(Function(b) b.Name)
            _app = app
        End Sub
        ''' <summary>
        ''' Template is ignored in this stub, so the new book always gets the sheet from
        ''' Worksheets.Add, whereas Excel builds it from the template file or sheet type passed.
        ''' </summary>
        Public Function Add(Optional Template As Object = Nothing) As Workbook
            _made += 1
            Dim b As New Workbook(_app, "Book" & _made)
            b.Worksheets.Add()
            b.Saved = True
            List.Add(b)
            b.Activate()
            Return b
        End Function
        ''' <summary>
        ''' Only Filename is used here, and ReadOnly, Password and the other options have no effect,
        ''' unlike in Excel.
        ''' </summary>
        Public Function Open(Filename As String, Optional UpdateLinks As Object = Nothing, Optional [ReadOnly] As Object = Nothing, Optional Format As Object = Nothing,
                             Optional Password As Object = Nothing, Optional WriteResPassword As Object = Nothing, Optional IgnoreReadOnlyRecommended As Object = Nothing,
                             Optional Origin As Object = Nothing, Optional Delimiter As Object = Nothing, Optional Editable As Object = Nothing, Optional Notify As Object = Nothing,
                             Optional Converter As Object = Nothing, Optional AddToMru As Object = Nothing) As Workbook
            Dim full = System.IO.Path.GetFullPath(Filename)
            Dim b = List.FirstOrDefault(Function(x) String.Equals(x.FullName, full, StringComparison.OrdinalIgnoreCase))
            If b Is Nothing Then
                If Not System.IO.File.Exists(full) Then Throw Application.Err1004("'" & Filename & "' could not be found.")
                b = New Workbook(_app, System.IO.Path.GetFileName(full)) With {.FullName = full}
                b.Load(full)
                List.Add(b)
            End If
            b.Activate()
            Return b
        End Function
        Public Sub Close()
            For Each b In List.ToList()
                b.Close()
            Next
        End Sub
    End Class

    Public Class Window
        Friend Book As Workbook
        Public Property Caption As Object
        Public Property DisplayGridlines As Boolean = True
        Public Property DisplayHeadings As Boolean = True
        Public Property DisplayZeros As Boolean = True
        Public Property FreezePanes As Boolean
        Public Property SplitRow As Integer
        Public Property SplitColumn As Integer
        ''' <summary>The first row and column the window shows (it is not scrolled here).</summary>
        Public Property ScrollRow As Integer = 1
        Public Property ScrollColumn As Integer = 1
        Public Property WindowState As Integer = -4137
        Public Property Zoom As Object = 100.0
        Public Property Visible As Boolean = True
        Public ReadOnly Property Type As Object = XlWindowType.xlWorkbook
        Public ReadOnly Property Parent As Workbook
            Get
                Return Book
            End Get
        End Property
        Public Function Close(Optional SaveChanges As Object = Nothing) As Boolean
            Book.Close(SaveChanges)
            Return True
        End Function
        Public Sub Activate()
            Book.Activate()
        End Sub
        ''' <summary>Screen position of a point on the sheet: the window is taken at the screen's origin with no ribbon.</summary>
        Public Function PointsToScreenPixelsX(Points As Integer) As Integer
            Return CInt(Points * 96 / 72 * CDbl(Zoom) / 100)
        End Function
        Public Function PointsToScreenPixelsY(Points As Integer) As Integer
            Return CInt(Points * 96 / 72 * CDbl(Zoom) / 100)
        End Function
    End Class

    Public Class Windows
        Inherits OfficeList(Of Window)
        Friend Sub New(ws As IEnumerable(Of Window))
            MyBase.New(Function(w) CStr(w.Caption))
            List.AddRange(ws)
        End Sub
    End Class

    Public Class AddIn
        Public Property Name As String
        Public Property Path As String
        Public Property FullName As String
        Public Property Title As String
        Public Property Installed As Boolean
    End Class

    ''' <summary>The add-ins Excel lists (xla/xlam files, or automation add-ins by ProgId); installing one only marks it, no VBA is loaded.</summary>
    Public Class AddIns
        Inherits OfficeList(Of AddIn)
        Friend Sub New()
            MyBase.New(Function(a) a.Title)
        End Sub
        Public Function Add(Filename As String, Optional CopyFile As Object = Nothing) As AddIn
            Dim a = List.FirstOrDefault(Function(x) String.Equals(x.FullName, Filename, StringComparison.OrdinalIgnoreCase))
            If a Is Nothing Then
                Dim n = Filename.LastIndexOfAny({"\"c, "/"c})
                a = New AddIn With {.FullName = Filename, .Name = Filename.Substring(n + 1), .Path = If(n < 0, "", Filename.Substring(0, n))}
                a.Title = If(a.Name Like "*.xla*", System.IO.Path.GetFileNameWithoutExtension(a.Name), a.Name)
                List.Add(a)
            End If
            Return a
        End Function
    End Class

    Public Class ErrorCheckingOptions
        Public Property BackgroundChecking As Boolean = True
    End Class

    ''' <summary>The format searched for by Find with SearchFormat (Application.FindFormat).</summary>
    Public Class CellFormat
        Public Property MergeCells As Object
        Public Sub Clear()
            MergeCells = Nothing
        End Sub
    End Class
End Namespace
