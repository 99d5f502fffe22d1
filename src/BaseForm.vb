Imports System.IO
Imports System.Windows.Forms

''' <summary>
''' Base of the add-in's own forms.
''' </summary>
Friend Class BaseForm
    Inherits Form

    ''' <summary>
    ''' The help file, plain text kept beside the add-in.
    ''' </summary>
    Friend Const HelpFileName As String = "ESClient10.txt"

    ''' <summary>
    ''' Shows the help file in a window of the add-in; says so when the file is missing.
    ''' </summary>
    Friend Shared Sub ShowHelp()
        Dim helpFile As String = Path.Combine(Path.GetDirectoryName(GetType(BaseForm).Assembly.Location), HelpFileName)
        If Not File.Exists(helpFile) Then
            MessageBox.Show(LocalizedText.FormatText(ResourceExternal.LoadResString("R28890"), helpFile), ResourceExternal.LoadResString("R14"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim help As New BaseForm With {.Text = ResourceExternal.LoadResString("R28808"), .ClientSize = New Size(560, 420), .StartPosition = FormStartPosition.CenterScreen}
        help.Controls.Add(New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical, .Dock = DockStyle.Fill, .Lines = File.ReadAllLines(helpFile)})
        help.Show()
    End Sub

End Class
