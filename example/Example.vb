' Plays Excel's part for the add-in, on the Excel stand-in (stubs/Office), since Excel itself cannot run here: it
' loads the add-in as Excel does, then carries out typed commands, one a line, the ones a person's use of Excel
' amounts to, and prints what each returns. A message box or dialog the add-in shows is answered as a person
' would by default (Enter: the focused or default button), and its caption and text are printed.
'
'   click <control id>              click a ribbon control: Excel calls the onAction the ribbon XML names for it
'   call <Member> [args]            Application.COMAddIns("ESClient10.EsExcelAddIn").Object.Member args, as VBA
'                                   does (args: "text", numbers, True/False, Nothing; Member may be a chain: A.B)
'   login [settings file]           the login program (stubs/ES2012) hands its session back: Object.outerLogin
'                                   (connectBase) with the settings beside the example (login.json)
'   open <file> | save | close | print        the active workbook
'   select <range> | type <cell> <value>      on the active sheet
'   copy <range>                    Ctrl+C on the range: Excel keeps it for pasting and puts its text on the clipboard
'   clip <text>                     another program puts the text on the clipboard (\t: a tab between cells)
'   doubleclick <cell> | rightclick <range> | follow <cell>   double-clicks the cell, right-clicks the range (printing
'                                   the ribbon controls that the right-click shows or hides), follows the cell's link
'   answer <text>                   what the person types into the next box that asks for text, before its Enter, or the
'                                   button of that name pressed on the next dialog (answer Cancel cancels a box that asks for text)
'   state [control id]              a ribbon control shown or hidden, enabled or not; no id: the windows left open, the status bar
'   quit
Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Windows.Forms
Imports System.Xml
Imports ESIntefaces
Imports Microsoft.Office.Core
Imports Microsoft.VisualBasic.CompilerServices
Imports Excel = Microsoft.Office.Interop.Excel

Module Example
    Private Const ProgId As String = "ESClient10.EsExcelAddIn"
    Private ReadOnly m_dir As String = AppDomain.CurrentDomain.BaseDirectory
    Private ReadOnly m_ribbon As New RibbonUI
    Private ReadOnly m_ribbonXml As New XmlDocument
    Private m_app As Excel.Application
    Private m_addIn As Object
    Private m_ui As SynchronizationContext
    Private m_answered As Form
    Private m_typed As String

    ''' <summary>Runs Excel's window thread; the typed commands are carried out on it, one after another.</summary>
    Sub Main()
        If Not File.Exists(DBHelper.StorePath) Then MakeStore()
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext)
        m_ui = SynchronizationContext.Current
        Dim answer As New System.Windows.Forms.Timer With {.Interval = 100}
        AddHandler answer.Tick, AddressOf AnswerDialogs
        answer.Start()
        Dim reader As New Thread(AddressOf ReadCommands) With {.IsBackground = True}
        reader.Start()
        Application.Run()
        Environment.Exit(0)
    End Sub

    ''' <summary>A fresh store from the sample: its rows (sample/store.sql) and the server's files (sample/files).</summary>
    Private Sub MakeStore()
        Using dba = DBHelper.CreateDba(Nothing)
            dba.ExecSql(File.ReadAllText(Path.Combine(m_dir, "sample", "store.sql")), Nothing)
        End Using
        For Each f In Directory.GetFiles(Path.Combine(m_dir, "sample", "files"))
            File.Copy(f, Path.Combine(DBHelper.FileStore, Path.GetFileName(f)), True)
        Next
    End Sub

    Private Sub ReadCommands()
        Dim line = "start"
        While line <> "quit"
            Dim command = line
            m_ui.Send(Sub(s) Run(command), Nothing)
            line = Console.ReadLine()
            line = If(line Is Nothing, "quit", line.Trim())
        End While
        m_ui.Send(Sub(s) Run("quit"), Nothing)
    End Sub

    Private Sub Run(ByVal line As String)
        If line = "" Then Return
        Console.WriteLine("> " & line)
        Try
            Execute(line)
        Catch ex As Exception
            Dim inner = ex
            While TypeOf inner Is TargetInvocationException AndAlso inner.InnerException IsNot Nothing
                inner = inner.InnerException
            End While
            Console.WriteLine("! " & inner.GetType().Name & ": " & inner.Message)
            Console.Error.WriteLine(inner.ToString())
        End Try
    End Sub

    Private Sub Say(ByVal text As String)
        Console.WriteLine(text)
    End Sub

    Private Sub Execute(ByVal line As String)
        Dim m = Regex.Match(line, "^(\S+)\s*(.*)$")
        Dim rest = m.Groups(2).Value
        Select Case m.Groups(1).Value.ToLower()
            Case "start"
                Start()
            Case "click"
                Click(rest)
            Case "call"
                CallMember(rest)
            Case "login"
                Say("= " & Shown(AddInObject().outerLogin(New connectBase(Path.Combine(m_dir, If(rest = "", "login.json", rest))))))
            Case "open"
                m_app.Workbooks.Open(Path.GetFullPath(rest))
                Say("active: " & ActiveBook())
            Case "save"
                Dim book = m_app.ActiveWorkbook
                book.Save()
                Say(book.Name & If(book.Saved, " saved", " not saved"))
            Case "close"
                m_app.ActiveWorkbook.Close()
                Application.DoEvents()
                Say("active: " & ActiveBook())
            Case "print"
                Dim n = m_app.PrintLog.Count
                m_app.ActiveWorkbook.PrintOut()
                Say("printed: " & String.Join(", ", m_app.PrintLog.Skip(n)))
            Case "select"
                Dim r = m_app.Range(rest)
                r.Select()
                ShowRange(r)
            Case "type"
                Dim a = Regex.Match(rest, "^(\S+)\s?(.*)$")
                Dim r = m_app.Range(a.Groups(1).Value)
                r.Select()
                r.Value = a.Groups(2).Value
                ShowRange(r)
            Case "copy"
                m_app.Range(rest).Copy()
                Say("copied: " & m_app.CutCopyMode.ToString())
            Case "clip"
                Clipboard.SetText(rest.Replace("\t", vbTab))
                Say("clipboard: " & rest)
            Case "doubleclick"
                Dim r = m_app.Range(rest)
                r.Select()
                Say(If(m_app.DoubleClick(), "double-click cancelled", "double-click: editing the cell"))
                ShowRange(r)
            Case "rightclick"
                m_app.Range(rest).Select()
                Dim before = VisibleControls()
                Dim cancelled = m_app.RightClick()
                Dim after = VisibleControls()
                Say(If(cancelled, "right-click: no menu", "right-click: the cell menu") & String.Concat(after.Except(before).Select(Function(c) " +" & c)) & String.Concat(before.Except(after).Select(Function(c) " -" & c)))
            Case "follow"
                Dim r = m_app.Range(rest)
                r.Select()
                If r.Hyperlinks.Count = 0 Then
                    Say("no link")
                Else
                    r.Hyperlinks(1).Follow()
                    Application.DoEvents()
                    Say("active: " & ActiveBook())
                End If
            Case "answer"
                m_typed = rest
            Case "state"
                State(rest)
            Case "quit"
                Quit()
            Case Else
                Say("unknown command")
        End Select
    End Sub

    ''' <summary>Excel's start: it creates the add-in by its ProgId, connects it, asks for the ribbon, loads it, and reports startup done.</summary>
    Private Sub Start()
        m_app = New Excel.Application
        Dim inst = m_app.COMAddIns.Register(ProgId, "ESClient10")
        inst.Connect = True
        m_addIn = CreateObject(ProgId)
        Dim custom As Array = New Object() {}
        Dim ext = DirectCast(m_addIn, Extensibility.IDTExtensibility2)
        ext.OnConnection(m_app, Extensibility.ext_ConnectMode.ext_cm_Startup, inst, custom)
        Say("OnConnection: COMAddIn.Object is " & TypeName(inst.Object))
        m_ribbonXml.LoadXml(DirectCast(m_addIn, IRibbonExtensibility).GetCustomUI("Microsoft.Excel.Workbook"))
        Say("GetCustomUI: " & m_ribbonXml.SelectNodes("//*[@onAction]").Count & " controls with an action")
        Dim onLoad = m_ribbonXml.DocumentElement.GetAttribute("onLoad")
        NewLateBinding.LateCall(m_addIn, Nothing, onLoad, {m_ribbon}, Nothing, Nothing, Nothing, True)
        Say(onLoad & ": active tab " & m_ribbon.ActiveTab)
        ext.OnStartupComplete(custom)
        Say("OnStartupComplete")
    End Sub

    ''' <summary>Excel's quit: the books close (each raising WorkbookBeforeClose), the add-in hears of the shutdown, and it is disconnected.</summary>
    Private Sub Quit()
        Dim custom As Array = New Object() {}
        Dim ext = DirectCast(m_addIn, Extensibility.IDTExtensibility2)
        m_app.Quit()
        Application.DoEvents()
        ext.OnBeginShutdown(custom)
        Say("OnBeginShutdown")
        ext.OnDisconnection(Extensibility.ext_DisconnectMode.ext_dm_HostShutdown, custom)
        Say("OnDisconnection")
        Application.ExitThread()
    End Sub

    Private Function AddInObject() As Object
        Return m_app.COMAddIns.Item(ProgId).Object
    End Function

    Private Function ActiveBook() As String
        Return If(m_app.ActiveWorkbook Is Nothing, "(no workbook)", m_app.ActiveWorkbook.Name)
    End Function

    ''' <summary>Clicks the control: a button calls onAction(control), a repurposed built-in command onAction(control, CancelDefault).</summary>
    Private Sub Click(ByVal id As String)
        Dim e = FindControl(id)
        If e Is Nothing Then
            Say("no control " & id)
            Return
        End If
        Dim onAction = e.GetAttribute("onAction")
        Dim args() As Object = {New RibbonControl(id, e.GetAttribute("tag"))}
        If e.LocalName = "command" Then args = {args(0), False}
        NewLateBinding.LateCall(m_addIn, Nothing, onAction, args, Nothing, Nothing, {False, True}.Take(args.Length).ToArray(), True)
        Say(onAction & If(args.Length > 1, ": CancelDefault " & CStr(args(1)), " done"))
    End Sub

    ''' <summary>The control with an action by id: on the ribbon, else in a dynamic menu's content, as Excel gets it when the menu opens.</summary>
    Private Function FindControl(ByVal id As String) As XmlElement
        Dim e = Find(m_ribbonXml, id)
        If e IsNot Nothing Then Return e
        For Each menu As XmlElement In m_ribbonXml.SelectNodes("//*[@getContent]")
            Dim content = CStr(NewLateBinding.LateGet(m_addIn, Nothing, menu.GetAttribute("getContent"), {New RibbonControl(menu.GetAttribute("id"))}, Nothing, Nothing, Nothing))
            If String.IsNullOrEmpty(content) Then Continue For
            Dim doc As New XmlDocument
            doc.LoadXml(content)
            e = Find(doc, id)
            If e IsNot Nothing Then Return e
        Next
        Return Nothing
    End Function

    Private Function Find(ByVal doc As XmlDocument, ByVal id As String) As XmlElement
        For Each e As XmlElement In doc.SelectNodes("//*[@onAction]")
            If e.GetAttribute("id") = id OrElse e.GetAttribute("idMso") = id Then Return e
        Next
        Return Nothing
    End Function

    ''' <summary>The labels of the ribbon's controls that show now (their getVisible callback), by id.</summary>
    Private Function VisibleControls() As List(Of String)
        Return m_ribbonXml.SelectNodes("//*[@getVisible and @id]").Cast(Of XmlElement)().Where(Function(e) Ask(e, "getVisible")) _
            .Select(Function(e) e.GetAttribute("id") & If(e.HasAttribute("getLabel"), " " & CStr(NewLateBinding.LateGet(m_addIn, Nothing, e.GetAttribute("getLabel"), {New RibbonControl(e.GetAttribute("id"), e.GetAttribute("tag"))}, Nothing, Nothing, Nothing)), "")).ToList()
    End Function

    ''' <summary>Calls the member as VBA does and prints what comes back, and the ByRef arguments as the member left them.</summary>
    Private Sub CallMember(ByVal text As String)
        Dim m = Regex.Match(text, "^(\S+)\s*(.*)$")
        Dim names = m.Groups(1).Value.Split("."c)
        Dim target = AddInObject()
        For i As Integer = 0 To names.Length - 2
            target = NewLateBinding.LateGet(target, Nothing, names(i), {}, Nothing, Nothing, Nothing)
        Next
        Dim args = Regex.Matches(m.Groups(2).Value, """((?:[^""]|"""")*)""|\S+").Cast(Of Match).Select(AddressOf Literal).ToArray()
        Dim byRefs = args.Select(Function(a) True).ToArray()
        Say("= " & Shown(NewLateBinding.LateGet(target, Nothing, names.Last(), args, Nothing, Nothing, byRefs)))
        For i As Integer = 0 To args.Length - 1
            If byRefs(i) Then Say("  argument " & (i + 1) & " = " & Shown(args(i)))
        Next
    End Sub

    ''' <summary>A VBA literal: "text", True/False, Nothing, a whole or decimal number; anything else is taken as text.</summary>
    Private Function Literal(ByVal m As Match) As Object
        Dim s = m.Value
        If m.Groups(1).Success Then Return m.Groups(1).Value.Replace("""""", """")
        If s = "True" OrElse s = "False" Then Return CBool(s)
        If s = "Nothing" Then Return Nothing
        Dim n As Integer, d As Double
        If Integer.TryParse(s, n) Then Return n
        If Double.TryParse(s, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) Then Return d
        Return s
    End Function

    Private Function Shown(ByVal v As Object) As String
        If v Is Nothing Then Return "Nothing"
        If TypeOf v Is String Then Return """" & CStr(v) & """"
        If TypeOf v Is Array Then Return "{" & String.Join(", ", CType(v, Array).Cast(Of Object).Select(AddressOf Shown)) & "}"
        If v.GetType().IsPrimitive OrElse TypeOf v Is Date OrElse TypeOf v Is Decimal Then Return CStr(v)
        Return TypeName(v)
    End Function

    ''' <summary>What the person sees in the range: each row's cell texts, tab-separated.</summary>
    Private Sub ShowRange(ByVal r As Excel.Range)
        For i As Integer = 1 To r.Rows.Count
            Dim texts As New List(Of String)
            For j As Integer = 1 To r.Columns.Count
                texts.Add(CStr(CType(r.Cells(i, j), Excel.Range).Text))
            Next
            Say(CType(r.Cells(i, 1), Excel.Range).Address(False, False) & ": " & String.Join(vbTab, texts))
        Next
    End Sub

    ''' <summary>Answers the modal dialog on top (the one a person can reach): types the answer given (answer) into its text box that has the
    ''' focus, prints caption and text (a list: its selected item), then presses Enter's button, or closes it; a dialog that Enter leaves open
    ''' (a file dialog with no name typed) is closed. An answer that names a button of the dialog presses that button instead.</summary>
    Private Sub AnswerDialogs(ByVal sender As Object, ByVal e As EventArgs)
        For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Visible AndAlso x.Modal).Reverse().Take(1).ToList()
            ' an answer that names a button of the dialog presses it (Cancel on a box that asks for text too)
            Dim named = If(m_typed Is Nothing, Nothing, Buttons(f).FirstOrDefault(Function(x) x.Text.Replace("&", "") = m_typed))
            If named Is Nothing AndAlso m_typed IsNot Nothing AndAlso TypeOf f.ActiveControl Is TextBoxBase Then
                f.ActiveControl.Text = m_typed
                m_typed = Nothing
            End If
            Dim text = TryCast(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)?.GetValue(f), String)
            If text Is Nothing Then text = String.Join(" | ", Texts(f))
            Dim b = If(f Is m_answered, Nothing, If(TryCast(f.ActiveControl, IButtonControl), f.AcceptButton))
            If named IsNot Nothing Then b = named : m_typed = Nothing
            m_answered = f
            Say("[" & f.Text & "] " & text & " -> " & If(b Is Nothing, "closed", CType(b, Control).Text))
            If b IsNot Nothing Then b.PerformClick() Else f.Close()
        Next
    End Sub

    Private Iterator Function Buttons(ByVal c As Control) As IEnumerable(Of Button)
        For Each child As Control In c.Controls
            If TypeOf child Is Button Then Yield CType(child, Button)
            For Each x In Buttons(child)
                Yield x
            Next
        Next
    End Function

    Private Iterator Function Texts(ByVal c As Control) As IEnumerable(Of String)
        For Each child As Control In c.Controls
            If (TypeOf child Is Label OrElse TypeOf child Is TextBoxBase OrElse TypeOf child Is ListControl) AndAlso child.Text <> "" Then Yield child.Text
            For Each t In Texts(child)
                Yield t
            Next
        Next
    End Function
End Module
