<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class formSP30
    Inherits System.Windows.Forms.Form

    'Form 覆寫 Dispose 以清除元件清單。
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

    '為 Windows Form 設計工具的必要項
    Private components As System.ComponentModel.IContainer

    '注意: 以下為 Windows Form 設計工具所需的程序
    '可以使用 Windows Form 設計工具進行修改。
    '請不要使用程式碼編輯器進行修改。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.cbbCOM = New System.Windows.Forms.ComboBox
        Me.lblFullVersion = New System.Windows.Forms.Label
        Me.lblModelName = New System.Windows.Forms.Label
        Me.btnUPDATE = New System.Windows.Forms.Button
        Me.btnAutoFindPort = New System.Windows.Forms.Button
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.btnSpecifyFindPort = New System.Windows.Forms.Button
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.btnEND = New System.Windows.Forms.Button
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar
        Me.Label1 = New System.Windows.Forms.Label
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'cbbCOM
        '
        Me.cbbCOM.Font = New System.Drawing.Font("細明體", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cbbCOM.FormattingEnabled = True
        Me.cbbCOM.Location = New System.Drawing.Point(23, 21)
        Me.cbbCOM.Name = "cbbCOM"
        Me.cbbCOM.Size = New System.Drawing.Size(95, 27)
        Me.cbbCOM.TabIndex = 0
        '
        'lblFullVersion
        '
        Me.lblFullVersion.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblFullVersion.Font = New System.Drawing.Font("細明體", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.lblFullVersion.Location = New System.Drawing.Point(179, 97)
        Me.lblFullVersion.Name = "lblFullVersion"
        Me.lblFullVersion.Size = New System.Drawing.Size(100, 24)
        Me.lblFullVersion.TabIndex = 2
        '
        'lblModelName
        '
        Me.lblModelName.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblModelName.Font = New System.Drawing.Font("細明體", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.lblModelName.Location = New System.Drawing.Point(179, 64)
        Me.lblModelName.Name = "lblModelName"
        Me.lblModelName.Size = New System.Drawing.Size(100, 23)
        Me.lblModelName.TabIndex = 3
        '
        'btnUPDATE
        '
        Me.btnUPDATE.Font = New System.Drawing.Font("細明體", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.btnUPDATE.Location = New System.Drawing.Point(23, 74)
        Me.btnUPDATE.Name = "btnUPDATE"
        Me.btnUPDATE.Size = New System.Drawing.Size(152, 35)
        Me.btnUPDATE.TabIndex = 4
        Me.btnUPDATE.Text = "更    新"
        Me.btnUPDATE.UseVisualStyleBackColor = True
        '
        'btnAutoFindPort
        '
        Me.btnAutoFindPort.Location = New System.Drawing.Point(227, 21)
        Me.btnAutoFindPort.Name = "btnAutoFindPort"
        Me.btnAutoFindPort.Size = New System.Drawing.Size(110, 27)
        Me.btnAutoFindPort.TabIndex = 5
        Me.btnAutoFindPort.Text = "全部搜尋"
        Me.btnAutoFindPort.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.btnSpecifyFindPort)
        Me.GroupBox1.Controls.Add(Me.btnAutoFindPort)
        Me.GroupBox1.Controls.Add(Me.lblModelName)
        Me.GroupBox1.Controls.Add(Me.lblFullVersion)
        Me.GroupBox1.Controls.Add(Me.cbbCOM)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 12)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(359, 143)
        Me.GroupBox1.TabIndex = 6
        Me.GroupBox1.TabStop = False
        '
        'btnSpecifyFindPort
        '
        Me.btnSpecifyFindPort.Location = New System.Drawing.Point(135, 21)
        Me.btnSpecifyFindPort.Name = "btnSpecifyFindPort"
        Me.btnSpecifyFindPort.Size = New System.Drawing.Size(77, 27)
        Me.btnSpecifyFindPort.TabIndex = 6
        Me.btnSpecifyFindPort.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.btnEND)
        Me.GroupBox2.Controls.Add(Me.ProgressBar1)
        Me.GroupBox2.Controls.Add(Me.btnUPDATE)
        Me.GroupBox2.Location = New System.Drawing.Point(12, 171)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(359, 125)
        Me.GroupBox2.TabIndex = 7
        Me.GroupBox2.TabStop = False
        '
        'btnEND
        '
        Me.btnEND.Location = New System.Drawing.Point(248, 81)
        Me.btnEND.Name = "btnEND"
        Me.btnEND.Size = New System.Drawing.Size(89, 28)
        Me.btnEND.TabIndex = 6
        Me.btnEND.Text = "退    出"
        Me.btnEND.UseVisualStyleBackColor = True
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(23, 30)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(314, 26)
        Me.ProgressBar1.TabIndex = 5
        '
        'Label1
        '
        Me.Label1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label1.Font = New System.Drawing.Font("細明體", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.Label1.Location = New System.Drawing.Point(12, 316)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(359, 27)
        Me.Label1.TabIndex = 8
        Me.Label1.Text = "Label1"
        '
        'formSP30
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(383, 361)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Name = "formSP30"
        Me.Text = "SP30"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents cbbCOM As System.Windows.Forms.ComboBox
    Friend WithEvents lblFullVersion As System.Windows.Forms.Label
    Friend WithEvents lblModelName As System.Windows.Forms.Label
    Friend WithEvents btnUPDATE As System.Windows.Forms.Button
    Friend WithEvents btnAutoFindPort As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents btnSpecifyFindPort As System.Windows.Forms.Button
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btnEND As System.Windows.Forms.Button

End Class
