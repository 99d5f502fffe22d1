' Shows an error dialog for a number, a description and a source, which come either as separate
' arguments or from an ICesError. Both ShowAndReturn overloads store these values in fields before
' showing the form, because the Load handler reads them to fill the number label, description,
' title and detail text. Load also shrinks the form to a brief height. The Detail button then
' switches between that height and the full designer height, showing or hiding the detail box. The
' OK and how-to-do buttons both close with OK.
Imports ESCore3_x64

Partial Public Class frmPub_EchoError

    Private m_num As Integer                              '错误代码
    Private m_desc As String                              '错误描述
    Private m_source As String                            '错误的相关信息
    Private m_isDetail As Boolean = False                 '是否显示详细信息
    Private m_briefFormH As Integer                       '摘要构体的高度
    Private m_deatilFormH As Integer                      '详细窗体的高度

    Public Overloads Function ShowAndReturn(ByVal num As Integer, ByVal desc As String, ByVal source As String, Optional ByVal hwnd As Integer = 0) As System.Windows.Forms.DialogResult
        Me.m_num = num
        Me.m_desc = desc
        Me.m_source = source
        ' The fields are set first so that the Load handler finds them. The result is read back
        ' from this form's DialogResult, not from the base call.
        MyBase.ShowAndReturn(hwnd)
        Dim result As System.Windows.Forms.DialogResult = Me.DialogResult
        If result = DialogResult.OK Then

        End If
        Return result
    End Function

    Public Overloads Function ShowAndReturn(ByVal obj As ICesError) As System.Windows.Forms.DialogResult
        Me.m_num = obj.ErrNumber
        Me.m_desc = obj.ErrDescription
        Me.m_source = obj.Source
        ' Unlike the other overload, this one takes no window handle and calls ShowDialog
        ' directly.
        Dim result As System.Windows.Forms.DialogResult = Me.ShowDialog()
        If result = DialogResult.OK Then

        End If
        Return result
    End Function

    Private Sub frmPub_EchoError_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        Me.SetDefaultFocus()
    End Sub

    Private Sub SetDefaultFocus()
        Try
            If OkButton.Enabled Then
                OkButton.Focus()
            End If

        Catch ex As Exception

        End Try

    End Sub

    Private Sub frmPub_EchoError_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        '高度自适应
        m_deatilFormH = Me.Height
        ' The detail height is captured before shrinking. For example, Height 551, DetailBox 280
        ' and DpiScale 2 give 551 - 280 - 20 = 251.
        m_briefFormH = Me.Height - Me.DetailBox.Height - 10 * LocalizedText.DpiScale
        ' SetDetailForm switches between the two heights stored here. The form opens in the brief
        ' state, which matches m_isDetail starting as False.
        Me.Height = m_briefFormH

        '错误代码 & 错误描述
        Me.NumberLabel.Text = m_num

        Me.DescriptionBox.Text = m_desc

        ' source must not be Nothing, because its Length is read. An empty string keeps the title
        ' set in the designer.
        If m_source.Length > 0 Then
            Me.Text = m_source
        End If

        '详细信息放入文本框
        Me.DetailBox.Visible = False
        ' The detail text is filled now but stays hidden until the Detail button sets m_isDetail.
        Me.DetailBox.Text = getDetailContent()
    End Sub

    Private Function getDetailContent() As String
        Dim detialStr As String = ""

        ' Each line is a label from LocalizedText.GetFormText followed by the value and a CRLF, so
        ' the box shows the code and then the description.
        detialStr &= LocalizedText.GetFormText("R52501", "错误代码：") & m_num & vbCrLf
        detialStr &= LocalizedText.GetFormText("R52502", "错误描述：") & m_desc & vbCrLf

        Return detialStr
    End Function

    Private Sub btnDetail_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DetailButton.Click
        ' Each click flips the flag, so clicks alternate between the detail and brief views.
        m_isDetail = Not m_isDetail
        SetDetailForm()
    End Sub

    Private Sub SetDetailForm()
        If m_isDetail Then
            Me.DetailButton.Text = LocalizedText.GetFormText("R52505", "摘要<<")
            Me.Height = m_deatilFormH
            Me.DetailBox.Visible = True
        Else
            Me.DetailButton.Text = LocalizedText.GetFormText("R52504", "详细>>")
            Me.Height = m_briefFormH
            Me.DetailBox.Visible = False
        End If

    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OkButton.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnHowToDo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HowToDoButton.Click
        ' This closes with OK just like the OK button, so callers cannot tell the two buttons
        ' apart by the result.
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub
End Class
