Imports System.Diagnostics
Imports System.IO
Imports CLDBCommon
Imports Xunit

''' <summary>
''' The example (Excel's part) driven as a person uses Excel with the add-in, on a fresh sample store.
''' </summary>
Public Class ExampleTests
    Private Shared ReadOnly Dir As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "example", "bin", "Debug", "net48"))
    Private Shared ReadOnly StoreFile As String = Path.Combine(Dir, "store", "es.db")

    ''' <summary>Drops the store and the work folder: the example's next start builds the store afresh from the sample.</summary>
    Private Shared Sub FreshStore()
        For Each d In {"store", "work-alice"}
            If Directory.Exists(Path.Combine(Dir, d)) Then Directory.Delete(Path.Combine(Dir, d), True)
        Next
    End Sub

    ''' <summary>Runs the example on the commands; what came back at each step, by its command ("start" included).</summary>
    Private Shared Function RunExample(ByVal ParamArray commands() As String) As Dictionary(Of String, String)
        Dim psi As New ProcessStartInfo("mono", "Example.exe") With {.WorkingDirectory = Dir, .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Dim output As String
        Using p = Process.Start(psi)
            Dim read = p.StandardOutput.ReadToEndAsync()
            p.StandardInput.Write(String.Join(vbLf, commands) & vbLf)
            p.StandardInput.Close()
            If Not p.WaitForExit(120000) Then p.Kill()
            output = read.Result
        End Using
        Return (vbLf & output).Split({vbLf & "> "}, StringSplitOptions.None).Skip(1).ToDictionary(Function(s) s.Split(CChar(vbLf))(0), Function(s) s)
    End Function

    <Fact>
    Public Sub APersonLogsInFillsInACaseSavesItAndReopensIt()
        FreshStore()
        Dim steps = RunExample("login", "click Case_RT1", "type B3 Acme", "type A8 Pen", "type B8 2", "type C8 1.5",
                               "click Menu_36", "close", "click Menu_35", "select A3:D8", "quit")
        Assert.Contains("OnConnection: COMAddIn.Object is Connect", steps("start"))
        Assert.Contains("rxIRibbonUI_OnLoad: active tab tab_0", steps("start"))
        Assert.Contains("= True", steps("login"))
        Assert.Contains("newCase_Click done", steps("click Case_RT1"))
        Assert.Contains("B3: Acme", steps("type B3 Acme"))
        Assert.Contains("-> No", steps("click Menu_36"))
        Assert.Contains("active: (no workbook)", steps("close"))
        Assert.Contains("[ES2012: Open a case] RC2  Order -> OK", steps("click Menu_35"))
        Assert.Equal({"A3: Customer" & vbTab & "Acme" & vbTab & vbTab, "A4: Date" & vbTab & vbTab & vbTab, "A5: Phone" & vbTab & "555-0100" & vbTab & vbTab,
                      "A6: " & vbTab & vbTab & vbTab, "A7: Item" & vbTab & "Qty" & vbTab & "Price" & vbTab & "Amount", "A8: Pen" & vbTab & "2" & vbTab & "1.5" & vbTab & "3"},
                     steps("select A3:D8").Split(CChar(vbLf)).Skip(1).Take(6).ToArray())
        Assert.Contains("OnDisconnection", steps("quit"))
    End Sub

    <Fact>
    Public Sub QuittingExcelWithAChangedCaseAsksToSaveItFirst()
        FreshStore()
        Dim quit = RunExample("login", "click Case_RT1", "type B3 Acme", "quit")("quit")
        Assert.InRange(quit.IndexOf("是否保存对 RC2.xlsx 的修改？ -> Yes"), 0, quit.IndexOf("OnBeginShutdown"))
        Using store As New SqliteAccessor(StoreFile)
            Assert.Equal("Acme", store.ExecQuery("select F2 from T1 where kk=?", SqliteAccessor.Params("RC2")).fields(0))
        End Using
    End Sub

    <Fact>
    Public Sub ADoubleClickARightClickAndALinkReachTheAddIn()
        FreshStore()
        RunExample("quit")
        Using store As New SqliteAccessor(StoreFile)
            ' the order's number (B2) is a link field to orders
            store.ExecSql("update ESRtField set LinkType=? where Id=?", SqliteAccessor.Params(1, 1))
            store.ExecSql("insert into ESRtFldLink(RtfId,LinkRtId,LinkRtName) values(?,?,?)", SqliteAccessor.Params(1, "RT1", "Order"))
        End Using
        Dim steps = RunExample("login", "click Case_RT1", "doubleclick B4", "rightclick B3", "rightclick A8", "type B2 RC1", "follow B2", "quit")
        Assert.Contains("B4: " & Today.ToString("yyyy/M/d", Globalization.CultureInfo.InvariantCulture), steps("doubleclick B4"))
        Assert.Contains("-Menu_41", steps("rightclick B3"))
        Assert.Contains("+Menu_41", steps("rightclick A8"))
        Assert.Contains("active: RC1.xlsx", steps("follow B2"))
    End Sub

    <Fact>
    Public Sub HelpAndAboutShowTheAddInsOwnPageNameAndVersion()
        Dim state = RunExample("click Menu_8", "click Menu_9", "state", "quit")("state")
        ' the windows left open: the help page and the About box with the add-in's own name and version
        Assert.Contains("[帮助] ESClient10 帮助", state)
        Assert.Contains("[关于 ESClient10] ESClient10" & vbCrLf & GetType(ESClient10.Connect).Assembly.GetName().Version.ToString(), state)
    End Sub

End Class
