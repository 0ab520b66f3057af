<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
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

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.Button3 = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.RadioButton1 = New System.Windows.Forms.RadioButton()
        Me.RadioButton2 = New System.Windows.Forms.RadioButton()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.ListBox1 = New System.Windows.Forms.ListBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.TextBoxSpeed = New System.Windows.Forms.TextBox()
        Me.ButtonPAUSE = New System.Windows.Forms.Button()
        Me.ButtonRUN = New System.Windows.Forms.Button()
        Me.ButtonSTART = New System.Windows.Forms.Button()
        Me.TextBox = New System.Windows.Forms.TextBox()
        Me.CheckBox1 = New System.Windows.Forms.CheckBox()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Button3
        '
        Me.Button3.Location = New System.Drawing.Point(165, 15)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(71, 24)
        Me.Button3.TabIndex = 21
        Me.Button3.Text = "Stop"
        Me.Button3.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.RadioButton1)
        Me.GroupBox1.Controls.Add(Me.RadioButton2)
        Me.GroupBox1.Location = New System.Drawing.Point(159, 45)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(78, 63)
        Me.GroupBox1.TabIndex = 25
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Calc"
        '
        'RadioButton1
        '
        Me.RadioButton1.AutoSize = True
        Me.RadioButton1.Checked = True
        Me.RadioButton1.Location = New System.Drawing.Point(6, 18)
        Me.RadioButton1.Name = "RadioButton1"
        Me.RadioButton1.Size = New System.Drawing.Size(55, 16)
        Me.RadioButton1.TabIndex = 9
        Me.RadioButton1.TabStop = True
        Me.RadioButton1.Text = "Kepler"
        Me.RadioButton1.UseVisualStyleBackColor = True
        '
        'RadioButton2
        '
        Me.RadioButton2.AutoSize = True
        Me.RadioButton2.Location = New System.Drawing.Point(6, 40)
        Me.RadioButton2.Name = "RadioButton2"
        Me.RadioButton2.Size = New System.Drawing.Size(65, 16)
        Me.RadioButton2.TabIndex = 10
        Me.RadioButton2.Text = "Relative"
        Me.RadioButton2.UseVisualStyleBackColor = True
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(89, 15)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(71, 24)
        Me.Button2.TabIndex = 20
        Me.Button2.Text = "Turn"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(12, 15)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(71, 24)
        Me.Button1.TabIndex = 19
        Me.Button1.Text = "Reset"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'ListBox1
        '
        Me.ListBox1.FormattingEnabled = True
        Me.ListBox1.ItemHeight = 12
        Me.ListBox1.Items.AddRange(New Object() {"自由視点(Free)", "太陽(Sun)", "水星(Mercury)", "金星(Venus)", "地球(Earth)", "火星(Mars)", "木星(Jupiter)", "土星(Saturn)", "天王星(Uranus)", "海王星(Neptune)", "冥王星(Pluto)", "セレス(ceres)", "パラス(pallas)", "ジュノー(juno)", "ヴェスタ(vesta)", "キロン(chiron)"})
        Me.ListBox1.Location = New System.Drawing.Point(12, 45)
        Me.ListBox1.Name = "ListBox1"
        Me.ListBox1.Size = New System.Drawing.Size(141, 64)
        Me.ListBox1.TabIndex = 22
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 148)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(64, 12)
        Me.Label1.TabIndex = 24
        Me.Label1.Text = "Speed(Day)"
        '
        'TextBoxSpeed
        '
        Me.TextBoxSpeed.Location = New System.Drawing.Point(89, 145)
        Me.TextBoxSpeed.Name = "TextBoxSpeed"
        Me.TextBoxSpeed.Size = New System.Drawing.Size(71, 19)
        Me.TextBoxSpeed.TabIndex = 18
        Me.TextBoxSpeed.Text = "1.0"
        Me.TextBoxSpeed.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'ButtonPAUSE
        '
        Me.ButtonPAUSE.Location = New System.Drawing.Point(166, 115)
        Me.ButtonPAUSE.Name = "ButtonPAUSE"
        Me.ButtonPAUSE.Size = New System.Drawing.Size(71, 24)
        Me.ButtonPAUSE.TabIndex = 17
        Me.ButtonPAUSE.Text = "Pause"
        Me.ButtonPAUSE.UseVisualStyleBackColor = True
        '
        'ButtonRUN
        '
        Me.ButtonRUN.Location = New System.Drawing.Point(89, 115)
        Me.ButtonRUN.Name = "ButtonRUN"
        Me.ButtonRUN.Size = New System.Drawing.Size(71, 24)
        Me.ButtonRUN.TabIndex = 16
        Me.ButtonRUN.Text = "Run"
        Me.ButtonRUN.UseVisualStyleBackColor = True
        '
        'ButtonSTART
        '
        Me.ButtonSTART.Location = New System.Drawing.Point(12, 115)
        Me.ButtonSTART.Name = "ButtonSTART"
        Me.ButtonSTART.Size = New System.Drawing.Size(71, 24)
        Me.ButtonSTART.TabIndex = 15
        Me.ButtonSTART.Text = "Start"
        Me.ButtonSTART.UseVisualStyleBackColor = True
        '
        'TextBox
        '
        Me.TextBox.Location = New System.Drawing.Point(12, 170)
        Me.TextBox.Multiline = True
        Me.TextBox.Name = "TextBox"
        Me.TextBox.Size = New System.Drawing.Size(225, 230)
        Me.TextBox.TabIndex = 23
        Me.TextBox.TabStop = False
        '
        'CheckBox1
        '
        Me.CheckBox1.AutoSize = True
        Me.CheckBox1.Location = New System.Drawing.Point(165, 148)
        Me.CheckBox1.Name = "CheckBox1"
        Me.CheckBox1.Size = New System.Drawing.Size(65, 16)
        Me.CheckBox1.TabIndex = 27
        Me.CheckBox1.Text = "asteroid"
        Me.CheckBox1.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(251, 412)
        Me.Controls.Add(Me.CheckBox1)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.ListBox1)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.TextBoxSpeed)
        Me.Controls.Add(Me.ButtonPAUSE)
        Me.Controls.Add(Me.ButtonRUN)
        Me.Controls.Add(Me.ButtonSTART)
        Me.Controls.Add(Me.TextBox)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Form1"
        Me.Text = "Pad"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents RadioButton1 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton2 As System.Windows.Forms.RadioButton
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents ListBox1 As System.Windows.Forms.ListBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents TextBoxSpeed As System.Windows.Forms.TextBox
    Friend WithEvents ButtonPAUSE As System.Windows.Forms.Button
    Friend WithEvents ButtonRUN As System.Windows.Forms.Button
    Friend WithEvents ButtonSTART As System.Windows.Forms.Button
    Friend WithEvents TextBox As System.Windows.Forms.TextBox
    Friend WithEvents CheckBox1 As System.Windows.Forms.CheckBox

End Class
