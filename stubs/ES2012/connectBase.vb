' Stands in for the connectBase object of ES2012.exe, the product's main client: the session it hands to the add-in
' through Connect.outerLogin. The add-in reads InitParams and hands over its operator (SetExcelOpt); the engine
' (ESXlMain) asks it for the main client's own screens. This stand-in's session comes from a settings file holding
' InitParams' JSON; it says what it is asked, and its pickers (a template, a case, a standard tree's item) list the
' store's rows in a plain dialog. It submits the work items the store holds (es_case.wiId), and makes no Word file:
' a Word report the store defines (ESTmpWord) is answered as made, with the parameters given for it.
Imports System.IO
Imports System.Windows.Forms
Imports ESIntefaces
Imports Newtonsoft.Json.Linq

Public Class connectBase
    ''' <summary>The session as ConnectExcelMain reads it: JSON with conn, appPath, cmdxml, scax, xlformat, xlhost, useDpi, fDpi.</summary>
    Public ReadOnly Property InitParams As String
    ''' <summary>The add-in's operator (ESClient10Operator), through which the main client drives Excel.</summary>
    Public ReadOnly Property ExcelOpt As Object
    Private ReadOnly m_wordParams As New List(Of String)

    ''' <summary>Logs in with the settings file: a relative work folder is taken beside it, and the session gets a new id.</summary>
    Public Sub New(ByVal settingsFile As String)
        Dim p = JObject.Parse(File.ReadAllText(settingsFile))
        Dim info = p("conn")("loginInfo")
        info("workDir") = Path.Combine(Path.GetDirectoryName(Path.GetFullPath(settingsFile)), CStr(info("workDir")))
        If CStr(info("sesId")) = "" Then info("sesId") = Guid.NewGuid().ToString("N")
        If CStr(p("appPath")) = "" Then p("appPath") = AppDomain.CurrentDomain.BaseDirectory
        InitParams = p.ToString()
        Say("logged in user " & CStr(info("userId")) & " to the database """ & CStr(p("conn")("db")) & """")
    End Sub

    Public Sub SetExcelOpt(ByVal op As Object)
        _ExcelOpt = op
        Say("holds the add-in's operator")
    End Sub

    ''' <summary>The template picked to fill in (or to design): its RtId, "" when cancelled.</summary>
    Public Function SelectTemplate(ByVal forDesign As Boolean) As String
        Return Pick(If(forDesign, "Design a template", "Fill in a template"), "select RtId, Name from cTmp order by RtId")
    End Function

    ''' <summary>The case picked to open, the newest first: its key, "" when cancelled.</summary>
    Public Function SelectCase() As String
        Return Pick("Open a case", "select c.kk, t.Name from es_case c join cTmp t on t.RtId = c.rtId order by c.rowid desc")
    End Function

    ''' <summary>The main client's picker: the rows' key and name, the first one selected.</summary>
    Private Function Pick(ByVal caption As String, ByVal sql As String, ByVal ParamArray args() As Object) As String
        Say("asked: " & caption)
        Dim list As New ListBox With {.Dock = DockStyle.Fill}
        Using dba = DBHelper.CreateDba(Nothing)
            Using rs = dba.ExecQuery(sql, SqliteAccessor.Params(args))
                While Not rs.eof
                    list.Items.Add(CStr(rs(0)) & "  " & CStr(rs(1)))
                    rs.MoveNext()
                End While
            End Using
        End Using
        If list.Items.Count > 0 Then list.SelectedIndex = 0
        Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom}
        Using f As New Form With {.Text = "ES2012: " & caption, .AcceptButton = ok}
            f.Controls.AddRange({list, ok})
            If f.ShowDialog() <> DialogResult.OK OrElse list.SelectedItem Is Nothing Then Return ""
            Return CStr(list.SelectedItem).Split(" "c)(0)
        End Using
    End Function

    ''' <summary>The item picked from the standard tree (store table ESStdTreeItem): its name, Nothing when cancelled.</summary>
    Public Function ShowStdTree(ByVal treeId As Object, ByVal treeName As String) As Object
        Dim id = Pick("Pick from the tree " & treeName, "select Id, Name from ESStdTreeItem where TreeId=? order by Id", treeId)
        If id = "" Then Return Nothing
        Using dba = DBHelper.CreateDba(Nothing)
            Return dba.ExecQuery("select Name from ESStdTreeItem where TreeId=? and Id=?", SqliteAccessor.Params(treeId, id)).fields(0)
        End Using
    End Function

    ''' <summary>Submits the case's work item, which the store's case then no longer holds (es_case.wiId); refused when it holds no such one.</summary>
    Public Function ReturnWorkItem(ByVal kk As String, ByVal wiId As String, ByRef errMsg As String) As Boolean
        Say("asked to submit the work item " & wiId & " of case " & kk)
        Using dba = DBHelper.CreateDba(Nothing)
            dba.ExecSql("update es_case set wiId='' where kk=? and wiId=? and wiId<>''", SqliteAccessor.Params(kk, wiId))
            If CInt(dba.affectedRows) > 0 Then Return True
        End Using
        errMsg = "no work item '" & wiId & "' of case " & kk
        Say("refused: " & errMsg)
        Return False
    End Function

    Public Sub UntreadWorkItem(ByVal kk As String, ByVal wiId As String)
        Say("asked to send back the work item " & wiId & " of case " & kk)
    End Sub

    ''' <summary>
    ''' The Word report the store defines (ESTmpWord by Name, key type 2, or by Id, 3) for the case, with the parameters
    ''' AddWordParam gave since the last report: True when the store defines it. Word is not here: no file is made.
    ''' </summary>
    Public Function NewWordReport(ByVal rtKey As String, ByVal keyType As Integer, ByVal kk As String) As Boolean
        Say("asked for the Word report " & rtKey & " (key type " & keyType & ") of case " & kk)
        Dim name As Object
        Using dba = DBHelper.CreateDba(Nothing)
            name = dba.ExecQuery("select Name from ESTmpWord where " & If(keyType = 3, "Id", "Name") & "=?", SqliteAccessor.Params(rtKey)).fields(0)
        End Using
        Say(If(name Is Nothing, "no Word report " & rtKey & " in the store", "the Word report " & CStr(name) & " with " & If(m_wordParams.Count = 0, "no parameters", String.Join(", ", m_wordParams))))
        m_wordParams.Clear()
        Return name IsNot Nothing
    End Function

    Public Sub AddWordParam(ByVal name As String, ByVal value As Object)
        Say("asked to set the Word report parameter " & name & " = " & CStr(value))
        m_wordParams.Add(name & " = " & CStr(value))
    End Sub

    Public Sub PrintCustom(ByVal rcId As String, ByVal xml As String, ByVal tsXml As String, ByVal shape As Object, ByVal printerName As String)
        Say("asked to print case " & rcId & " its own way on """ & printerName & """")
    End Sub

    Public Sub ShowRules(ByVal rtId As String, ByVal fullName As String)
        Say("asked to show the rules of template " & rtId)
    End Sub

    Public Sub ShowDesignDialog(ByVal menuPara As Integer, ByVal rtId As String, ByVal fullName As String, ByVal spec As String)
        Say("asked for the design dialog " & menuPara & " of template " & rtId & " at " & spec)
    End Sub

    Public Sub CloseDesignWindows(ByVal fullName As String)
        Say("asked to close its design windows of " & Path.GetFileName(fullName))
    End Sub

    Public Sub ShowRelatedDocs(ByVal kk As String)
        Say("asked to show the documents related to case " & kk)
    End Sub

    Public Sub GatherFingerprint()
        Say("asked to take a fingerprint")
    End Sub

    Public Sub ShowWorkBench(ByVal tmpName As String, ByVal nodeType As Integer)
        Say("asked to show the workbench (" & tmpName & ", node type " & nodeType & ")")
    End Sub

    Public Sub ChangePassword()
        Say("asked to change the password")
    End Sub

    Public Sub ShowAssistant()
        Say("asked to show the assistant")
    End Sub

    Public Sub CloseAssistant()
        Say("asked to close the assistant")
    End Sub

    Public Sub ReLogin()
        Say("asked to log in again: the session stays")
    End Sub

    Private Sub Say(ByVal what As String)
        Console.WriteLine("ES2012: " & what)
    End Sub
End Class
