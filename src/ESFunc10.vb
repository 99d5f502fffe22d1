' Shows the add-in's message boxes under a shared caption taken from resource R14. It also holds
' two constants: the add-in workbook's file name, and the comma-separated names under which the
' General number format appears. The informational overload makes Excel's window the owner of its
' box and returns nothing. The question overload returns the user's choice.
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Imports Microsoft.Office
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports ADODB

Imports ESFpCore_x64
Imports EsBarcode_x64
Imports SpireHelper
Imports ICSharpCode.SharpZipLib.Zip
Imports Ocx11_x64
Imports ChnCharInfo
Imports Newtonsoft.Json

'封装原系统MessageBoxA API
Public Class MyMessageBox
    Public Shared Sub EchoMsg(ByVal  msg As String, Optional ByVal  icon As MessageBoxIcon = MessageBoxIcon.Information)
        ShowMessage(msg, ResourceExternal.LoadResString("R14"), icon)
    End Sub

    Private Shared Sub ShowMessage(ByVal msg As String, ByVal caption As String, Optional ByVal icon As MessageBoxIcon = MessageBoxIcon.Information)
        ' Long messages are cut to 1021 characters plus an ellipsis, 1024 in all.
        If msg.Length > 1024 Then
            msg = msg.Substring(0, 1021) & "..."
        End If
        ' Wrapping Excel's window handle makes Excel the owner, so the box stays in front of
        ' Excel's window.
        System.Windows.Forms.MessageBox.Show(New WindowWrapper(CType(ExcelHost.ExcelApplication.Hwnd, IntPtr)), msg, caption, System.Windows.Forms.MessageBoxButtons.OK, icon)
    End Sub

    ''' <summary>
    ''' Defaults to the second button, so pressing Enter on a YesNo box picks No. This path neither
    ''' truncates the text nor sets an owner window.
    ''' </summary>
    Public Shared Function EchoMsg(ByVal  msg As String, ByVal  buttons As System.Windows.Forms.MessageBoxButtons, Optional ByVal  defaultButton As MessageBoxDefaultButton = System.Windows.Forms.MessageBoxDefaultButton.Button2) As System.Windows.Forms.DialogResult
        Return ShowMessage(msg, ResourceExternal.LoadResString("R14"), buttons, MessageBoxIcon.Question, defaultButton)
    End Function

    Private Shared Function ShowMessage(ByVal msg As String, ByVal caption As String, ByVal buttons As System.Windows.Forms.MessageBoxButtons, ByVal icon As MessageBoxIcon, ByVal defaultButton As MessageBoxDefaultButton) As System.Windows.Forms.DialogResult
        Return System.Windows.Forms.MessageBox.Show(msg, caption, buttons, icon, defaultButton)
    End Function

End Class

Public Class PublicConst
    Friend Const AddInFileName As String = "ESFunc10.xla"
    ''' <summary>
    ''' The English and Chinese-locale names of the General format, separated by a comma.
    ''' </summary>
    Friend Const NumberFormatList As String = "General,G/通用格式"
End Class
