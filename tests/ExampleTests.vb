Imports System.Diagnostics
Imports System.IO
Imports Xunit

''' <summary>
''' The example (Excel's part) driven as a person uses Excel with the add-in, on a fresh sample store.
''' </summary>
Public Class ExampleTests

    <Fact>
    Public Sub APersonLogsInFillsInACaseSavesItAndReopensIt()
        Dim dir = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "example", "bin", "Debug", "net48"))
        For Each d In {"store", "work-alice"}
            If Directory.Exists(Path.Combine(dir, d)) Then Directory.Delete(Path.Combine(dir, d), True)
        Next
        Dim psi As New ProcessStartInfo("mono", "Example.exe") With {.WorkingDirectory = dir, .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Dim output As String
        Using p = Process.Start(psi)
            Dim read = p.StandardOutput.ReadToEndAsync()
            p.StandardInput.Write(String.Join(vbLf, {"login", "click Case_RT1", "type B3 Acme", "type A8 Pen", "type B8 2", "type C8 1.5",
                                                     "click Menu_36", "close", "click Menu_35", "select A3:D8", "quit"}) & vbLf)
            p.StandardInput.Close()
            If Not p.WaitForExit(120000) Then p.Kill()
            output = read.Result
        End Using
        ' what came back at each step, by its command
        Dim steps = output.Split({vbLf & "> "}, StringSplitOptions.None).Skip(1).ToDictionary(Function(s) s.Split(CChar(vbLf))(0), Function(s) s)
        Assert.Contains("OnConnection: COMAddIn.Object is Connect", output)
        Assert.Contains("rxIRibbonUI_OnLoad: active tab tab_0", output)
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
    Public Sub HelpAndAboutShowTheAddInsOwnPageNameAndVersion()
        Dim dir = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "example", "bin", "Debug", "net48"))
        Dim psi As New ProcessStartInfo("mono", "Example.exe") With {.WorkingDirectory = dir, .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        Dim output As String
        Using p = Process.Start(psi)
            Dim read = p.StandardOutput.ReadToEndAsync()
            p.StandardInput.Write("click Menu_8" & vbLf & "click Menu_9" & vbLf & "state" & vbLf & "quit" & vbLf)
            p.StandardInput.Close()
            If Not p.WaitForExit(60000) Then p.Kill()
            output = read.Result
        End Using
        ' the windows left open: the help page and the About box with the add-in's own name and version
        Assert.Contains("[帮助] ESClient10 帮助", output)
        Assert.Contains("[关于 ESClient10] ESClient10" & vbCrLf & GetType(ESClient10.Connect).Assembly.GetName().Version.ToString(), output)
    End Sub

End Class
