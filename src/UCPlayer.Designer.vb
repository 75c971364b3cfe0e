<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UCPlayer
    Inherits System.Windows.Forms.UserControl

    'UserControl は Dispose をオーバーライドしてコンポーネントのリストをクリーンアップします。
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
        Me.btn = New System.Windows.Forms.Button()
        Me.txt = New System.Windows.Forms.TextBox()
        Me.lbl = New System.Windows.Forms.Label()
        Me.pnlButton = New System.Windows.Forms.Panel()
        Me.pnlLabel = New System.Windows.Forms.Panel()
        Me.pnlButton.SuspendLayout()
        Me.pnlLabel.SuspendLayout()
        Me.SuspendLayout()
        '
        'btn
        '
        Me.btn.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btn.Location = New System.Drawing.Point(3, 0)
        Me.btn.Margin = New System.Windows.Forms.Padding(3, 0, 0, 0)
        Me.btn.Name = "btn"
        Me.btn.Size = New System.Drawing.Size(77, 26)
        Me.btn.TabIndex = 0
        Me.btn.TabStop = False
        Me.btn.Text = "送信"
        Me.btn.UseVisualStyleBackColor = True
        '
        'txt
        '
        Me.txt.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txt.Font = New System.Drawing.Font("MS UI Gothic", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.txt.Location = New System.Drawing.Point(120, 0)
        Me.txt.Margin = New System.Windows.Forms.Padding(0)
        Me.txt.Name = "txt"
        Me.txt.Size = New System.Drawing.Size(120, 26)
        Me.txt.TabIndex = 1
        '
        'lbl
        '
        Me.lbl.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lbl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbl.Location = New System.Drawing.Point(0, 0)
        Me.lbl.Name = "lbl"
        Me.lbl.Size = New System.Drawing.Size(117, 26)
        Me.lbl.TabIndex = 2
        Me.lbl.Text = "Label"
        Me.lbl.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pnlButton
        '
        Me.pnlButton.Controls.Add(Me.btn)
        Me.pnlButton.Dock = System.Windows.Forms.DockStyle.Right
        Me.pnlButton.Location = New System.Drawing.Point(240, 0)
        Me.pnlButton.Name = "pnlButton"
        Me.pnlButton.Padding = New System.Windows.Forms.Padding(3, 0, 0, 0)
        Me.pnlButton.Size = New System.Drawing.Size(80, 26)
        Me.pnlButton.TabIndex = 3
        '
        'pnlLabel
        '
        Me.pnlLabel.Controls.Add(Me.lbl)
        Me.pnlLabel.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnlLabel.Location = New System.Drawing.Point(0, 0)
        Me.pnlLabel.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlLabel.Name = "pnlLabel"
        Me.pnlLabel.Padding = New System.Windows.Forms.Padding(0, 0, 3, 0)
        Me.pnlLabel.Size = New System.Drawing.Size(120, 26)
        Me.pnlLabel.TabIndex = 4
        '
        'UCPlayer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.Controls.Add(Me.txt)
        Me.Controls.Add(Me.pnlLabel)
        Me.Controls.Add(Me.pnlButton)
        Me.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Margin = New System.Windows.Forms.Padding(0)
        Me.Name = "UCPlayer"
        Me.Size = New System.Drawing.Size(320, 26)
        Me.pnlButton.ResumeLayout(False)
        Me.pnlLabel.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btn As System.Windows.Forms.Button
    Friend WithEvents txt As System.Windows.Forms.TextBox
    Friend WithEvents lbl As System.Windows.Forms.Label
    Friend WithEvents pnlButton As System.Windows.Forms.Panel
    Friend WithEvents pnlLabel As System.Windows.Forms.Panel

End Class
