' Shows a plain message. ShowAndReturn stores the text, the Load handler copies it into txtDesc,
' and the result is read from the form's DialogResult afterward.
Imports ESCore3_x64

Partial Public Class frmPub_EchoMsg

    Private m_desc As String '提示描述

    Public Overloads Function ShowAndReturn(ByVal desc As String) As System.Windows.Forms.DialogResult

        Me.m_desc = desc
        MyBase.ShowAndReturn()

        Dim result As System.Windows.Forms.DialogResult = Me.DialogResult
        If result = DialogResult.OK Then

        End If
        Return result
    End Function

    Private Sub frmPub_EchoMsg_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        txtDesc.Text = Me.m_desc
    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    ''' <summary>
    ''' Chr turns the Keys values into characters, so Return and Escape match their KeyChar codes.
    ''' Either key closes the form.
    ''' </summary>
    Private Sub txtDesc_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtDesc.KeyPress
        '只读的文本框处理回车自动关闭
        If e.KeyChar = Chr(Keys.Return) OrElse e.KeyChar = Chr(Keys.Escape) Then
            Me.Close()
        End If
    End Sub
End Class
