Imports System.Windows.Forms

''' <summary>
''' The About box: the add-in's title, version and copyright, and any additional text.
''' </summary>
Friend Class frm_AboutMe
    Inherits BaseForm

    Private ReadOnly m_info As New Label With {.Dock = DockStyle.Fill, .Padding = New Padding(12)}
    Private ReadOnly m_ok As New Button With {.Dock = DockStyle.Bottom, .DialogResult = DialogResult.OK}

    Public Sub New()
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New Drawing.Size(360, 180)
        m_ok.Text = ResourceExternal.LoadResString("R1")
        Me.AcceptButton = m_ok
        Me.CancelButton = m_ok
        Me.Controls.Add(m_info)
        Me.Controls.Add(m_ok)
    End Sub

    ''' <summary>
    ''' Shows the box, modal when bModal, with strAdditional under the version. Id and nStyle name the
    ''' product and its look; this edition has one of each.
    ''' </summary>
    Friend Sub ShowAndReturn(ByVal strAdditional As String, ByVal Id As Integer, ByVal bModal As Boolean, ByVal nStyle As Integer)
        ' The add-in's own assembly: My.Application.Info is the hosting program's.
        With New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(GetType(frm_AboutMe).Assembly)
            Me.Text = ResourceExternal.LoadResString("R28809") & " " & .Title
            m_info.Text = .Title & vbCrLf & .Version.ToString() & vbCrLf & .Copyright
        End With
        If Not String.IsNullOrEmpty(strAdditional) Then m_info.Text &= vbCrLf & vbCrLf & strAdditional
        If bModal Then
            Me.ShowDialog()
        Else
            Me.Show()
        End If
    End Sub

End Class
