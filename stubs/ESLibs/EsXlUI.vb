' Stands in for the maker's EsXlUI library (the add-in's shared dialogs, settings and UI events).
Imports System.IO
Imports System.Windows.Forms
Imports System.Xml

Namespace EsXlUI

    ''' <summary>
    ''' Reads the UI settings file (Setting.xml) kept in the add-in's folder:
    ''' &lt;Setting&gt;&lt;Language&gt;zh-cn&lt;/Language&gt;&lt;AutoLogin&gt;1&lt;/AutoLogin&gt;&lt;/Setting&gt;.
    ''' </summary>
    Public Class SettingXmlHelper
        Public Const FileName As String = "Setting.xml"
        Private Shared s_appPath As String = ""

        Public Shared Sub SetAppPath(ByVal DirectoryPath As String)
            s_appPath = DirectoryPath
        End Sub

        ''' <summary>
        ''' The Language element of the settings file, or "default" when the file or the element is missing.
        ''' </summary>
        Public Shared Function GetLanguage() As String
            Dim language As String = ReadSetting("Language")
            Return If(language = "", "default", language)
        End Function

        ''' <summary>
        ''' The AutoLogin element of the settings file, "1" or "true": the login program logs in by itself, so
        ''' an Excel started hidden is readied for it. False when the file or the element is missing.
        ''' </summary>
        Public Shared Function GetAutoLogin() As Boolean
            Dim autoLogin As String = ReadSetting("AutoLogin")
            Return autoLogin = "1" OrElse autoLogin.ToLower() = "true"
        End Function

        ''' <summary>
        ''' The text of the settings file's element, trimmed; "" when the file or the element is missing.
        ''' </summary>
        Private Shared Function ReadSetting(ByVal name As String) As String
            Dim file As String = Path.Combine(s_appPath, FileName)
            If Not IO.File.Exists(file) Then Return ""
            Dim doc As New XmlDocument()
            doc.Load(file)
            Dim node As XmlNode = doc.SelectSingleNode("/Setting/" & name)
            Return If(node Is Nothing, "", node.InnerText.Trim())
        End Function
    End Class

    ''' <summary>
    ''' Requests that the maker's editors send to the add-in; the answer comes back in the ByRef argument.
    ''' </summary>
    Public Class ESXlUIEvent
        Public Event ReLogin()
        Public Event OpenCellSelector(ByRef i_Value As String)
        Public Event IsSupportPaperSize(ByVal paperNo As Integer, ByRef ans As Boolean)
        Public Event EnableExcel(ByVal enable As Boolean, ByRef ans As Boolean)
    End Class

    ''' <summary>
    ''' A small topmost window that tells the user to wait.
    ''' </summary>
    Public Class CesControl
        Private Shared s_form As Form

        ''' <summary>
        ''' Shows msg until EndWaiting, or until timeout milliseconds have passed when timeout is above zero.
        ''' </summary>
        Public Shared Sub ShowWaiting(ByVal msg As Object, ByVal ownerHwnd As Integer, ByVal topMost As Boolean, ByVal timeout As Integer)
            EndWaiting()
            Dim f As New Form With {.FormBorderStyle = FormBorderStyle.FixedToolWindow, .StartPosition = FormStartPosition.CenterScreen,
                                    .TopMost = topMost, .ShowInTaskbar = False, .Width = 320, .Height = 90, .Text = ""}
            f.Controls.Add(New Label With {.Text = CStr(msg), .Dock = DockStyle.Fill, .TextAlign = Drawing.ContentAlignment.MiddleCenter})
            If timeout > 0 Then
                Dim t As New Timer With {.Interval = timeout}
                AddHandler t.Tick, Sub()
                                       t.Stop()
                                       f.Close()
                                   End Sub
                t.Start()
            End If
            s_form = f
            f.Show()
            Application.DoEvents()
        End Sub

        Public Shared Sub EndWaiting()
            If s_form Is Nothing Then Return
            If Not s_form.IsDisposed Then s_form.Close()
            s_form = Nothing
        End Sub
    End Class

    Public Class CMControl
        ''' <summary>
        ''' Writes a debugging line to the trace listeners.
        ''' </summary>
        Public Shared Sub ShowDebugMsg(ByVal str As String)
            Trace.WriteLine(str, "EsXlUI")
        End Sub
    End Class

    ''' <summary>
    ''' The date entry dialog.
    ''' </summary>
    Public Class frmRun_Date
        Inherits Form

        Public Sub New()
            Me.Text = "Date"
            Me.FormBorderStyle = FormBorderStyle.FixedDialog
            Dim picker As New DateTimePicker With {.Dock = DockStyle.Top}
            Me.Controls.Add(picker)
        End Sub
    End Class

End Namespace
