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
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Text1 = New System.Windows.Forms.TextBox()
        Me.Text2 = New System.Windows.Forms.TextBox()
        Me.Text3 = New System.Windows.Forms.TextBox()
        Me.Command1 = New System.Windows.Forms.Button()
        Me.Command2 = New System.Windows.Forms.Button()
        Me.Command3 = New System.Windows.Forms.Button()
        Me.Text4 = New System.Windows.Forms.TextBox()
        Me.Command4 = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(16, 23)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(59, 12)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "契約番号："
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(16, 49)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(54, 12)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "ﾊﾟｽﾜｰﾄﾞ："
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(16, 87)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(58, 12)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "ﾕｰｻﾞｰ名："
        '
        'Text1
        '
        Me.Text1.Location = New System.Drawing.Point(103, 16)
        Me.Text1.Name = "Text1"
        Me.Text1.Size = New System.Drawing.Size(140, 19)
        Me.Text1.TabIndex = 0
        '
        'Text2
        '
        Me.Text2.Location = New System.Drawing.Point(103, 80)
        Me.Text2.Name = "Text2"
        Me.Text2.Size = New System.Drawing.Size(140, 19)
        Me.Text2.TabIndex = 2
        '
        'Text3
        '
        Me.Text3.Location = New System.Drawing.Point(103, 42)
        Me.Text3.Name = "Text3"
        Me.Text3.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.Text3.Size = New System.Drawing.Size(140, 19)
        Me.Text3.TabIndex = 1
        '
        'Command1
        '
        Me.Command1.Location = New System.Drawing.Point(125, 127)
        Me.Command1.Name = "Command1"
        Me.Command1.Size = New System.Drawing.Size(56, 28)
        Me.Command1.TabIndex = 3
        Me.Command1.Text = "OK"
        Me.Command1.UseVisualStyleBackColor = True
        '
        'Command2
        '
        Me.Command2.Location = New System.Drawing.Point(187, 127)
        Me.Command2.Name = "Command2"
        Me.Command2.Size = New System.Drawing.Size(56, 28)
        Me.Command2.TabIndex = 4
        Me.Command2.Text = "ｷｬﾝｾﾙ"
        Me.Command2.UseVisualStyleBackColor = True
        '
        'Command3
        '
        Me.Command3.Location = New System.Drawing.Point(12, 105)
        Me.Command3.Name = "Command3"
        Me.Command3.Size = New System.Drawing.Size(70, 28)
        Me.Command3.TabIndex = 8
        Me.Command3.Text = "認証削除"
        Me.Command3.UseVisualStyleBackColor = True
        Me.Command3.Visible = False
        '
        'Text4
        '
        Me.Text4.Location = New System.Drawing.Point(103, 105)
        Me.Text4.Name = "Text4"
        Me.Text4.Size = New System.Drawing.Size(140, 19)
        Me.Text4.TabIndex = 9
        Me.Text4.Visible = False
        '
        'Command4
        '
        Me.Command4.Location = New System.Drawing.Point(12, 139)
        Me.Command4.Name = "Command4"
        Me.Command4.Size = New System.Drawing.Size(70, 28)
        Me.Command4.TabIndex = 10
        Me.Command4.Text = "認証継続"
        Me.Command4.UseVisualStyleBackColor = True
        Me.Command4.Visible = False
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(272, 179)
        Me.Controls.Add(Me.Command4)
        Me.Controls.Add(Me.Text4)
        Me.Controls.Add(Me.Command3)
        Me.Controls.Add(Me.Command2)
        Me.Controls.Add(Me.Command1)
        Me.Controls.Add(Me.Text3)
        Me.Controls.Add(Me.Text2)
        Me.Controls.Add(Me.Text1)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Form1"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "ﾛｸﾞｲﾝ認証"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Text1 As System.Windows.Forms.TextBox
    Friend WithEvents Text2 As System.Windows.Forms.TextBox
    Friend WithEvents Text3 As System.Windows.Forms.TextBox
    Friend WithEvents Command1 As System.Windows.Forms.Button
    Friend WithEvents Command2 As System.Windows.Forms.Button
    Friend WithEvents Command3 As System.Windows.Forms.Button
    Friend WithEvents Text4 As System.Windows.Forms.TextBox
    Friend WithEvents Command4 As System.Windows.Forms.Button

End Class
