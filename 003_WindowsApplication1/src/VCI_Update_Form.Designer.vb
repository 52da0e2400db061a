<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class VCI_Update_Form
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(VCI_Update_Form))
        Me.UserMsg = New System.Windows.Forms.RichTextBox()
        Me.Yes = New System.Windows.Forms.Button()
        Me.No = New System.Windows.Forms.Button()
        Me.LogoImage = New System.Windows.Forms.PictureBox()
        Me.State = New System.Windows.Forms.Timer(Me.components)
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.CloseIt = New System.Windows.Forms.Button()
        CType(Me.LogoImage, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'UserMsg
        '
        Me.UserMsg.Location = New System.Drawing.Point(20, 80)
        Me.UserMsg.Name = "UserMsg"
        Me.UserMsg.Size = New System.Drawing.Size(252, 111)
        Me.UserMsg.TabIndex = 0
        Me.UserMsg.Text = ""
        '
        'Yes
        '
        Me.Yes.Location = New System.Drawing.Point(20, 210)
        Me.Yes.Name = "Yes"
        Me.Yes.Size = New System.Drawing.Size(94, 44)
        Me.Yes.TabIndex = 1
        Me.Yes.UseVisualStyleBackColor = True
        Me.Yes.Visible = False
        '
        'No
        '
        Me.No.Location = New System.Drawing.Point(178, 210)
        Me.No.Name = "No"
        Me.No.Size = New System.Drawing.Size(94, 44)
        Me.No.TabIndex = 2
        Me.No.UseVisualStyleBackColor = True
        Me.No.Visible = False
        '
        'LogoImage
        '
        Me.LogoImage.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.LogoImage.Image = CType(resources.GetObject("LogoImage.Image"), System.Drawing.Image)
        Me.LogoImage.InitialImage = CType(resources.GetObject("LogoImage.InitialImage"), System.Drawing.Image)
        Me.LogoImage.Location = New System.Drawing.Point(20, 12)
        Me.LogoImage.Name = "LogoImage"
        Me.LogoImage.Size = New System.Drawing.Size(139, 56)
        Me.LogoImage.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.LogoImage.TabIndex = 3
        Me.LogoImage.TabStop = False
        '
        'State
        '
        Me.State.Enabled = True
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(20, 210)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(252, 23)
        Me.ProgressBar1.TabIndex = 4
        Me.ProgressBar1.Visible = False
        '
        'CloseIt
        '
        Me.CloseIt.Location = New System.Drawing.Point(99, 210)
        Me.CloseIt.Name = "CloseIt"
        Me.CloseIt.Size = New System.Drawing.Size(94, 44)
        Me.CloseIt.TabIndex = 5
        Me.CloseIt.UseVisualStyleBackColor = True
        Me.CloseIt.Visible = False
        '
        'VCI_Update_Form
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(292, 266)
        Me.Controls.Add(Me.CloseIt)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.LogoImage)
        Me.Controls.Add(Me.No)
        Me.Controls.Add(Me.Yes)
        Me.Controls.Add(Me.UserMsg)
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(308, 304)
        Me.MinimumSize = New System.Drawing.Size(308, 304)
        Me.Name = "VCI_Update_Form"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "VIM Updater"
        CType(Me.LogoImage, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents UserMsg As System.Windows.Forms.RichTextBox
    Friend WithEvents Yes As System.Windows.Forms.Button
    Friend WithEvents No As System.Windows.Forms.Button
    Friend WithEvents LogoImage As System.Windows.Forms.PictureBox
    Friend WithEvents State As System.Windows.Forms.Timer
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents CloseIt As System.Windows.Forms.Button

End Class
