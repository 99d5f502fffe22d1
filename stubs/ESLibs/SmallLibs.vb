' Stands in for the maker's small libraries: ESBasic, ESFpCore_x64, Ocx11 / Ocx11_x64, ClESEng,
' CLDBCommon_x64.PubStruct and SpireHelper (PDF to image).
Imports System.IO
Imports System.Windows.Forms

Namespace ESBasic
    ''' <summary>
    ''' Table styles of the maker's basic library (same values as the add-in's own CESEnum_TabStyle).
    ''' </summary>
    Public Enum CESEnum_TabStyle
        simple = 1
        byRow = 2
        byCol = 3
        cross = 4
    End Enum
End Namespace

Namespace ESFpCore_x64
    ''' <summary>
    ''' Kinds of form cell editor. The add-in compares them with a field's CESEnum_BaseType, so they share
    ''' its numbers: text 1, date-time 3; the data library has no memo or Este field kind.
    ''' </summary>
    Public Enum CESEnum_EsApp
        CES_Edit = 1
        CES_Date = 3
        CES_Memo = 12
        CES_Este = 13
    End Enum
End Namespace

Namespace Ocx11
    ''' <summary>
    ''' Folder picker.
    ''' </summary>
    Public Class ESFolderBrowserDialog
        Private m_path As String = ""

        Public Property Description As String = ""

        Public ReadOnly Property DirectoryPath As String
            Get
                Return m_path
            End Get
        End Property

        Public Function ShowDialog(ByVal owner As IWin32Window) As DialogResult
            Using dlg As New FolderBrowserDialog With {.Description = Description}
                Dim result As DialogResult = If(owner Is Nothing, dlg.ShowDialog(), dlg.ShowDialog(owner))
                If result = DialogResult.OK Then m_path = dlg.SelectedPath
                Return result
            End Using
        End Function
    End Class
End Namespace

Namespace Ocx11_x64
    ''' <summary>
    ''' Window look-ups. Windows' FindWindow is not to be had under Mono: the open forms of this program
    ''' are searched instead.
    ''' </summary>
    Public Class NativeMethods
        ''' <summary>
        ''' The handle of the open form whose caption is caption (and whose type name is className, when
        ''' some form's is); IntPtr.Zero when none.
        ''' </summary>
        Public Shared Function FindWindow(ByVal className As String, ByVal caption As String) As IntPtr
            Dim found As IntPtr = IntPtr.Zero
            For Each f As Form In Application.OpenForms
                If f.Text = caption Then
                    If f.GetType().Name = className Then Return f.Handle
                    If found = IntPtr.Zero Then found = f.Handle
                End If
            Next
            Return found
        End Function
    End Class
End Namespace

Namespace ClESEng
    ''' <summary>
    ''' An action bound to a template: its name (the shape that runs it) and the rules it runs (a comma list
    ''' of rule names).
    ''' </summary>
    Public Class TmpAction
        Public Property Name As String = ""
        Public Property Ops As String = ""
    End Class
End Namespace

Namespace CLDBCommon_x64.PubStruct.Io
    ''' <summary>
    ''' What the maker's data library asks of the Excel side.
    ''' </summary>
    Public Interface IOperator
        Sub GetCellSize(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByRef width As Integer, ByRef height As Integer)
        Function GetPageBreaks(ByVal sheetId As Integer) As String
        Sub MakeFormControlEventMethod(Optional ByVal name As String = "FormControlEvent", Optional ByVal code As String = "")
    End Interface
End Namespace

Namespace SpireHelper
    Public Class SpireHelper
        ''' <summary>
        ''' Writes the first page of a PDF file as a JPEG image (through poppler's pdftoppm).
        ''' </summary>
        Public Shared Sub PdfToImage(ByVal pdfInputPath As String, ByVal imageOutputPath As String)
            Dim prefix As String = Path.Combine(Path.GetDirectoryName(imageOutputPath), Path.GetFileNameWithoutExtension(imageOutputPath))
            Dim psi As New ProcessStartInfo("pdftoppm", String.Format("-jpeg -singlefile -f 1 -l 1 ""{0}"" ""{1}""", pdfInputPath, prefix)) With {.UseShellExecute = False}
            Using p As Process = Process.Start(psi)
                p.WaitForExit()
                If p.ExitCode <> 0 Then Throw New IOException("pdftoppm failed on " & pdfInputPath)
            End Using
            If File.Exists(imageOutputPath) Then File.Delete(imageOutputPath)
            File.Move(prefix & ".jpg", imageOutputPath)
        End Sub
    End Class
End Namespace
