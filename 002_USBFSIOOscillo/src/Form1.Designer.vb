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
        Me.txtData = New System.Windows.Forms.TextBox()
        Me.picMon2 = New System.Windows.Forms.PictureBox()
        Me.picMon1 = New System.Windows.Forms.PictureBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.btnGetData = New System.Windows.Forms.Button()
        Me.txtDataMax = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtFmt3Port = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtFmt2Ch = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtFmt1Ch = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtPeriod = New System.Windows.Forms.TextBox()
        Me.btnConnect = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        CType(Me.picMon2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picMon1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'txtData
        '
        Me.txtData.Location = New System.Drawing.Point(527, 9)
        Me.txtData.Multiline = True
        Me.txtData.Name = "txtData"
        Me.txtData.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtData.Size = New System.Drawing.Size(238, 612)
        Me.txtData.TabIndex = 34
        '
        'picMon2
        '
        Me.picMon2.BackColor = System.Drawing.SystemColors.Desktop
        Me.picMon2.Location = New System.Drawing.Point(12, 363)
        Me.picMon2.Name = "picMon2"
        Me.picMon2.Size = New System.Drawing.Size(500, 258)
        Me.picMon2.TabIndex = 33
        Me.picMon2.TabStop = False
        '
        'picMon1
        '
        Me.picMon1.BackColor = System.Drawing.SystemColors.Desktop
        Me.picMon1.Location = New System.Drawing.Point(12, 99)
        Me.picMon1.Name = "picMon1"
        Me.picMon1.Size = New System.Drawing.Size(500, 258)
        Me.picMon1.TabIndex = 32
        Me.picMon1.TabStop = False
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(118, 35)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(57, 12)
        Me.Label7.TabIndex = 31
        Me.Label7.Text = "取得データ"
        '
        'btnGetData
        '
        Me.btnGetData.Location = New System.Drawing.Point(12, 53)
        Me.btnGetData.Name = "btnGetData"
        Me.btnGetData.Size = New System.Drawing.Size(100, 40)
        Me.btnGetData.TabIndex = 20
        Me.btnGetData.Text = "データ取得"
        Me.btnGetData.UseVisualStyleBackColor = True
        '
        'txtDataMax
        '
        Me.txtDataMax.Location = New System.Drawing.Point(436, 9)
        Me.txtDataMax.Name = "txtDataMax"
        Me.txtDataMax.Size = New System.Drawing.Size(53, 19)
        Me.txtDataMax.TabIndex = 24
        Me.txtDataMax.Text = "1000"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(373, 12)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(53, 12)
        Me.Label6.TabIndex = 30
        Me.Label6.Text = "取得点数"
        '
        'txtFmt3Port
        '
        Me.txtFmt3Port.Location = New System.Drawing.Point(312, 78)
        Me.txtFmt3Port.Name = "txtFmt3Port"
        Me.txtFmt3Port.Size = New System.Drawing.Size(19, 19)
        Me.txtFmt3Port.TabIndex = 28
        Me.txtFmt3Port.Text = "2"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(183, 81)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(92, 12)
        Me.Label4.TabIndex = 29
        Me.Label4.Text = "デジタル入力 Port"
        '
        'txtFmt2Ch
        '
        Me.txtFmt2Ch.Location = New System.Drawing.Point(312, 55)
        Me.txtFmt2Ch.Name = "txtFmt2Ch"
        Me.txtFmt2Ch.Size = New System.Drawing.Size(19, 19)
        Me.txtFmt2Ch.TabIndex = 26
        Me.txtFmt2Ch.Text = "2"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(183, 58)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(115, 12)
        Me.Label5.TabIndex = 27
        Me.Label5.Text = "8Bit A/D変換 Chanel"
        '
        'txtFmt1Ch
        '
        Me.txtFmt1Ch.Location = New System.Drawing.Point(312, 32)
        Me.txtFmt1Ch.Name = "txtFmt1Ch"
        Me.txtFmt1Ch.Size = New System.Drawing.Size(19, 19)
        Me.txtFmt1Ch.TabIndex = 25
        Me.txtFmt1Ch.Text = "1"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(183, 35)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(121, 12)
        Me.Label3.TabIndex = 23
        Me.Label3.Text = "10Bit A/D変換 Chanel"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(214, 12)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(126, 12)
        Me.Label2.TabIndex = 21
        Me.Label2.Text = "1ms=750　(150～65524)"
        '
        'txtPeriod
        '
        Me.txtPeriod.Location = New System.Drawing.Point(153, 9)
        Me.txtPeriod.Name = "txtPeriod"
        Me.txtPeriod.Size = New System.Drawing.Size(53, 19)
        Me.txtPeriod.TabIndex = 22
        Me.txtPeriod.Text = "375"
        '
        'btnConnect
        '
        Me.btnConnect.Location = New System.Drawing.Point(12, 7)
        Me.btnConnect.Name = "btnConnect"
        Me.btnConnect.Size = New System.Drawing.Size(100, 40)
        Me.btnConnect.TabIndex = 19
        Me.btnConnect.Text = "USB-FSIO接続"
        Me.btnConnect.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(118, 12)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(29, 12)
        Me.Label1.TabIndex = 18
        Me.Label1.Text = "間隔"
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(769, 626)
        Me.Controls.Add(Me.txtData)
        Me.Controls.Add(Me.picMon2)
        Me.Controls.Add(Me.picMon1)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.btnGetData)
        Me.Controls.Add(Me.txtDataMax)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.txtFmt3Port)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.txtFmt2Ch)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.txtFmt1Ch)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txtPeriod)
        Me.Controls.Add(Me.btnConnect)
        Me.Controls.Add(Me.Label1)
        Me.Name = "Form1"
        Me.Text = "簡易オシロ"
        CType(Me.picMon2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picMon1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtData As System.Windows.Forms.TextBox
    Friend WithEvents picMon2 As System.Windows.Forms.PictureBox
    Friend WithEvents picMon1 As System.Windows.Forms.PictureBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents btnGetData As System.Windows.Forms.Button
    Friend WithEvents txtDataMax As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents txtFmt3Port As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtFmt2Ch As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtFmt1Ch As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtPeriod As System.Windows.Forms.TextBox
    Friend WithEvents btnConnect As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label

End Class
