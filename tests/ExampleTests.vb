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
    Public Sub APersonFillsInACaseReopensItAndQuittingWithAnEditAsksToSaveIt()
        FreshStore()
        Dim steps = RunExample("login", "click Case_RT1", "type B3 Acme", "click Menu_36", "close", "click Menu_35", "type B2 A-9", "quit")
        Assert.Contains("rxIRibbonUI_OnLoad: active tab tab_0", steps("start"))
        Assert.Contains("[ES2012: Open a case] RC2  Order -> OK", steps("click Menu_35"))
        Dim quit = steps("quit")
        Assert.InRange(quit.IndexOf("是否保存对 RC2.xlsx 的修改？ -> Yes"), 0, quit.IndexOf("OnBeginShutdown"))
        ' the edit after reopening, the customer and the phone its rule filled in
        Using store As New SqliteAccessor(StoreFile)
            Dim rs = store.ExecQuery("select F1, F2, F4 from T1 where kk=?", SqliteAccessor.Params("RC2"))
            Assert.Equal({"A-9", "Acme", "555-0100"}, {CStr(rs.fields(0)), CStr(rs.fields(1)), CStr(rs.fields(2))})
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
