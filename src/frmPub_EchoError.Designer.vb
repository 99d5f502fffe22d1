Imports ESCore3_x64

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmPub_EchoError
    Inherits BaseDialogForm

    Public Sub New()
        InitializeComponent()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Windows Form Designer
    ' It can be modified using the Windows Form Designer.  
    ' Do not modify it using the code editor.

    Friend WithEvents ErrNumberLabel As MetroFramework.Controls.MetroLabel
    Friend WithEvents NumberLabel As MetroFramework.Controls.MetroLabel
    Friend WithEvents DescriptionBox As MetroFramework.Controls.MetroTextBox
    Friend WithEvents DetailButton As MetroFramework.Controls.MetroButton
    Friend WithEvents OkButton As MetroFramework.Controls.MetroButton
    Friend WithEvents HowToDoButton As MetroFramework.Controls.MetroButton
    Friend WithEvents DetailBox As MetroFramework.Controls.MetroTextBox
    Friend WithEvents MainSplitter As System.Windows.Forms.SplitContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ErrNumberLabel = New MetroFramework.Controls.MetroLabel()
        Me.NumberLabel = New MetroFramework.Controls.MetroLabel()
        Me.DescriptionBox = New MetroFramework.Controls.MetroTextBox()
        Me.DetailButton = New MetroFramework.Controls.MetroButton()
        Me.OkButton = New MetroFramework.Controls.MetroButton()
        Me.HowToDoButton = New MetroFramework.Controls.MetroButton()
        Me.DetailBox = New MetroFramework.Controls.MetroTextBox()
        Me.MainSplitter = New System.Windows.Forms.SplitContainer()
        CType(Me.MainSplitter, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.MainSplitter.Panel1.SuspendLayout()
        Me.MainSplitter.Panel2.SuspendLayout()
        Me.MainSplitter.SuspendLayout()
        Me.SuspendLayout()
        '
        'ErrNumberLabel
        '
        Me.ErrNumberLabel.AutoSize = True
        Me.ErrNumberLabel.FontSize = MetroFramework.MetroLabelSize.Small
        Me.ErrNumberLabel.Location = New System.Drawing.Point(10, 11)
        Me.ErrNumberLabel.Name = "lblErrNum"
        Me.ErrNumberLabel.Size = New System.Drawing.Size(68, 17)
        Me.ErrNumberLabel.TabIndex = 0
        Me.ErrNumberLabel.Tag = "R52501"
        Me.ErrNumberLabel.Text = "错误代码："
        '
        'NumberLabel
        '
        Me.NumberLabel.AutoSize = True
        Me.NumberLabel.FontSize = MetroFramework.MetroLabelSize.Small
        Me.NumberLabel.ForeColor = System.Drawing.Color.Red
        Me.NumberLabel.Location = New System.Drawing.Point(84, 11)
        Me.NumberLabel.Name = "lblNum"
        Me.NumberLabel.Size = New System.Drawing.Size(46, 17)
        Me.NumberLabel.TabIndex = 1
        Me.NumberLabel.Text = "Label1"
        Me.NumberLabel.UseCustomForeColor = True
        '
        'DescriptionBox
        '
        Me.DescriptionBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DescriptionBox.BackColor = System.Drawing.SystemColors.Window
        '
        '
        '
        Me.DescriptionBox.CustomButton.Image = Nothing
        Me.DescriptionBox.CustomButton.Location = New System.Drawing.Point(326, 1)
        Me.DescriptionBox.CustomButton.Name = ""
        Me.DescriptionBox.CustomButton.Size = New System.Drawing.Size(129, 129)
        Me.DescriptionBox.CustomButton.Style = MetroFramework.MetroColorStyle.Blue
        Me.DescriptionBox.CustomButton.TabIndex = 1
        Me.DescriptionBox.CustomButton.Theme = MetroFramework.MetroThemeStyle.Light
        Me.DescriptionBox.CustomButton.UseSelectable = True
        Me.DescriptionBox.CustomButton.Visible = False
        Me.DescriptionBox.FontSize = MetroFramework.MetroTextBoxSize.Small
        Me.DescriptionBox.Lines = New String(-1) {}
        Me.DescriptionBox.Location = New System.Drawing.Point(10, 34)
        Me.DescriptionBox.MaxLength = 32767
        Me.DescriptionBox.Multiline = True
        Me.DescriptionBox.Name = "txtDesc"
        Me.DescriptionBox.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.DescriptionBox.ReadOnly = True
        Me.DescriptionBox.ScrollBars = System.Windows.Forms.ScrollBars.None
        Me.DescriptionBox.SelectedText = ""
        Me.DescriptionBox.SelectionLength = 0
        Me.DescriptionBox.SelectionStart = 0
        Me.DescriptionBox.ShortcutsEnabled = True
        Me.DescriptionBox.Size = New System.Drawing.Size(456, 131)
        Me.DescriptionBox.TabIndex = 3
        Me.DescriptionBox.UseSelectable = True
        Me.DescriptionBox.WaterMarkColor = System.Drawing.Color.FromArgb(CType(CType(109, Byte), Integer), CType(CType(109, Byte), Integer), CType(CType(109, Byte), Integer))
        Me.DescriptionBox.WaterMarkFont = New System.Drawing.Font("微软雅黑", 12.0!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Pixel)
        '
        'DetailButton
        '
        Me.DetailButton.Location = New System.Drawing.Point(10, 171)
        Me.DetailButton.Name = "btnDetail"
        Me.DetailButton.Size = New System.Drawing.Size(87, 28)
        Me.DetailButton.TabIndex = 4
        Me.DetailButton.Tag = "R52504"
        Me.DetailButton.Text = "详细>>"
        Me.DetailButton.UseSelectable = True
        '
        'OkButton
        '
        Me.OkButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OkButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.OkButton.Highlight = True
        Me.OkButton.Location = New System.Drawing.Point(379, 171)
        Me.OkButton.Name = "btnOk"
        Me.OkButton.Size = New System.Drawing.Size(87, 28)
        Me.OkButton.TabIndex = 5
        Me.OkButton.Tag = "R1"
        Me.OkButton.Text = "确定"
        Me.OkButton.UseSelectable = True
        '
        'HowToDoButton
        '
        Me.HowToDoButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.HowToDoButton.Location = New System.Drawing.Point(286, 171)
        Me.HowToDoButton.Name = "btnHowToDo"
        Me.HowToDoButton.Size = New System.Drawing.Size(87, 28)
        Me.HowToDoButton.TabIndex = 6
        Me.HowToDoButton.Tag = "R52513"
        Me.HowToDoButton.Text = "如何做..."
        Me.HowToDoButton.UseSelectable = True
        Me.HowToDoButton.Visible = False
        '
        'DetailBox
        '
        Me.DetailBox.BackColor = System.Drawing.SystemColors.Window
        '
        '
        '
        Me.DetailBox.CustomButton.Image = Nothing
        Me.DetailBox.CustomButton.Location = New System.Drawing.Point(178, 2)
        Me.DetailBox.CustomButton.Name = ""
        Me.DetailBox.CustomButton.Size = New System.Drawing.Size(275, 275)
        Me.DetailBox.CustomButton.Style = MetroFramework.MetroColorStyle.Blue
        Me.DetailBox.CustomButton.TabIndex = 1
        Me.DetailBox.CustomButton.Theme = MetroFramework.MetroThemeStyle.Light
        Me.DetailBox.CustomButton.UseSelectable = True
        Me.DetailBox.CustomButton.Visible = False
        Me.DetailBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DetailBox.FontSize = MetroFramework.MetroTextBoxSize.Small
        Me.DetailBox.Lines = New String(-1) {}
        Me.DetailBox.Location = New System.Drawing.Point(10, 0)
        Me.DetailBox.MaxLength = 32767
        Me.DetailBox.Multiline = True
        Me.DetailBox.Name = "txtDetail"
        Me.DetailBox.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.DetailBox.ReadOnly = True
        Me.DetailBox.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.DetailBox.SelectedText = ""
        Me.DetailBox.SelectionLength = 0
        Me.DetailBox.SelectionStart = 0
        Me.DetailBox.ShortcutsEnabled = True
        Me.DetailBox.Size = New System.Drawing.Size(456, 280)
        Me.DetailBox.TabIndex = 7
        Me.DetailBox.UseSelectable = True
        Me.DetailBox.WaterMarkColor = System.Drawing.Color.FromArgb(CType(CType(109, Byte), Integer), CType(CType(109, Byte), Integer), CType(CType(109, Byte), Integer))
        Me.DetailBox.WaterMarkFont = New System.Drawing.Font("微软雅黑", 12.0!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Pixel)
        '
        'MainSplitter
        '
        Me.MainSplitter.BackColor = System.Drawing.Color.Transparent
        Me.MainSplitter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MainSplitter.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.MainSplitter.Location = New System.Drawing.Point(1, 30)
        Me.MainSplitter.Name = "SplitContainer1"
        Me.MainSplitter.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'MainSplitter.Panel1
        '
        Me.MainSplitter.Panel1.BackColor = System.Drawing.Color.Transparent
        Me.MainSplitter.Panel1.Controls.Add(Me.DetailButton)
        Me.MainSplitter.Panel1.Controls.Add(Me.ErrNumberLabel)
        Me.MainSplitter.Panel1.Controls.Add(Me.NumberLabel)
        Me.MainSplitter.Panel1.Controls.Add(Me.HowToDoButton)
        Me.MainSplitter.Panel1.Controls.Add(Me.OkButton)
        Me.MainSplitter.Panel1.Controls.Add(Me.DescriptionBox)
        Me.MainSplitter.Panel1.Padding = New System.Windows.Forms.Padding(5, 0, 5, 0)
        '
        'MainSplitter.Panel2
        '
        Me.MainSplitter.Panel2.BackColor = System.Drawing.Color.Transparent
        Me.MainSplitter.Panel2.Controls.Add(Me.DetailBox)
        Me.MainSplitter.Panel2.Padding = New System.Windows.Forms.Padding(10, 0, 10, 0)
        Me.MainSplitter.Size = New System.Drawing.Size(476, 501)
        Me.MainSplitter.SplitterDistance = 217
        Me.MainSplitter.TabIndex = 8
        '
        'frmPub_EchoError
        '
        Me.AcceptButton = Me.OkButton
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.OkButton
        Me.ClientSize = New System.Drawing.Size(478, 551)
        Me.Controls.Add(Me.MainSplitter)
        Me.HelpButton = False
        Me.MaximizeBox = True
        Me.MinimizeBox = True
        Me.Name = "frmPub_EchoError"
        Me.Padding = New System.Windows.Forms.Padding(1, 30, 1, 20)
        Me.Resizable = False
        Me.Tag = "R52500"
        Me.Text = "错误信息"
        Me.MainSplitter.Panel1.ResumeLayout(False)
        Me.MainSplitter.Panel1.PerformLayout()
        Me.MainSplitter.Panel2.ResumeLayout(False)
        CType(Me.MainSplitter, System.ComponentModel.ISupportInitialize).EndInit()
        Me.MainSplitter.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
End Class
