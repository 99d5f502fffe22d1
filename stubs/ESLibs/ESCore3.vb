' Stands in for the maker's ESCore3 / ESCore3_x64 libraries (base dialog form, debug log).
Imports System.IO
Imports System.Windows.Forms

Namespace ESCore3_x64

    ''' <summary>
    ''' Base of the add-in's modal dialogs.
    ''' </summary>
    Public Class BaseDialogForm
        Inherits Form

        Private m_resizable As Boolean = True

        Public Sub New()
            Me.StartPosition = FormStartPosition.CenterScreen
            Me.ShowInTaskbar = False
        End Sub

        ''' <summary>
        ''' False keeps the user from resizing the dialog.
        ''' </summary>
        Public Property Resizable As Boolean
            Get
                Return m_resizable
            End Get
            Set(value As Boolean)
                m_resizable = value
                Me.FormBorderStyle = If(value, FormBorderStyle.Sizable, FormBorderStyle.FixedDialog)
            End Set
        End Property

        ''' <summary>
        ''' Shows the dialog modally, owned by the window hwnd when it is one of this program's; the
        ''' result is left in DialogResult.
        ''' </summary>
        Public Sub ShowAndReturn(Optional ByVal hwnd As Integer = 0)
            Dim owner As Control = Nothing
            If hwnd <> 0 Then owner = Control.FromHandle(New IntPtr(hwnd))
            If owner Is Nothing Then
                Me.ShowDialog()
            Else
                Me.ShowDialog(owner)
            End If
        End Sub
    End Class

End Namespace

Namespace ESCore3.Public

    Public Class CesDebug
        ''' <summary>
        ''' Adds a time-stamped line to the log file logName in the temporary folder; append False starts the
        ''' file anew. category, when given, prefixes the line.
        ''' </summary>
        Public Shared Sub UnitTest_DEBUG(ByVal msg As String, ByVal logName As String, ByVal append As Boolean, Optional ByVal category As String = "")
            Dim line As String = Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & If(String.IsNullOrEmpty(category), "", category & ": ") & msg & Environment.NewLine
            Dim file As String = Path.Combine(Path.GetTempPath(), logName)
            If append Then
                IO.File.AppendAllText(file, line)
            Else
                IO.File.WriteAllText(file, line)
            End If
        End Sub
    End Class

End Namespace
