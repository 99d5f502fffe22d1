' Stands in for the connectBase object of ES2012.exe, the product's main client: the session it hands to the add-in
' through Connect.outerLogin. The add-in reads InitParams and hands over its operator (SetExcelOpt); the engine
' asks it for the main client's own screens. This stand-in's session comes from a settings file holding InitParams'
' JSON, and it says what it is asked.
Imports System.IO
Imports Newtonsoft.Json.Linq

Public Class connectBase
    ''' <summary>The session as ConnectExcelMain reads it: JSON with conn, appPath, cmdxml, scax, xlformat, xlhost, useDpi, fDpi.</summary>
    Public ReadOnly Property InitParams As String
    ''' <summary>The add-in's operator (ESClient10Operator), through which the main client drives Excel.</summary>
    Public ReadOnly Property ExcelOpt As Object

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

    Private Sub Say(ByVal what As String)
        Console.WriteLine("ES2012: " & what)
    End Sub
End Class
