Imports System.IO
Imports System.Windows.Forms

''' <summary>
''' Base of the add-in's own forms.
''' </summary>
Friend Class BaseForm
    Inherits Form

    ''' <summary>
    ''' The help file, kept beside the add-in.
    ''' </summary>
    Friend Const HelpFileName As String = "ESClient10.chm"

    ''' <summary>
    ''' Opens the help file with the program the system gives it; says so when the file is missing.
    ''' </summary>
    Friend Shared Sub ShowHelp()
        Dim helpFile As String = Path.Combine(My.Application.Info.DirectoryPath, HelpFileName)
        If Not File.Exists(helpFile) Then
            MessageBox.Show(LocalizedText.FormatText(ResourceExternal.LoadResString("R28890"), helpFile), ResourceExternal.LoadResString("R14"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Process.Start(helpFile)
    End Sub

End Class
