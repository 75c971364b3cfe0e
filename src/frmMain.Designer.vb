Option Explicit On
Option Strict On

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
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
		Me.components = New System.ComponentModel.Container
		Me.statusStrip = New System.Windows.Forms.StatusStrip
		Me.slblMessage = New System.Windows.Forms.ToolStripStatusLabel
		Me.pnlMain = New System.Windows.Forms.Panel
		Me.timCheck = New System.Windows.Forms.Timer(Me.components)
		Me.slblNetwork = New System.Windows.Forms.ToolStripStatusLabel
		Me.statusStrip.SuspendLayout()
		Me.SuspendLayout()
		'
		'statusStrip
		'
		Me.statusStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.slblMessage, Me.slblNetwork})
		Me.statusStrip.Location = New System.Drawing.Point(0, 346)
		Me.statusStrip.Name = "statusStrip"
		Me.statusStrip.Size = New System.Drawing.Size(549, 24)
		Me.statusStrip.TabIndex = 0
		Me.statusStrip.Text = "StatusStrip1"
		'
		'slblMessage
		'
		Me.slblMessage.Name = "slblMessage"
		Me.slblMessage.Size = New System.Drawing.Size(437, 19)
		Me.slblMessage.Spring = True
		Me.slblMessage.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'pnlMain
		'
		Me.pnlMain.Dock = System.Windows.Forms.DockStyle.Fill
		Me.pnlMain.Location = New System.Drawing.Point(0, 0)
		Me.pnlMain.Name = "pnlMain"
		Me.pnlMain.Size = New System.Drawing.Size(549, 346)
		Me.pnlMain.TabIndex = 1
		'
		'slblNetwork
		'
		Me.slblNetwork.BorderSides = CType((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) _
					Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) _
					Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom), System.Windows.Forms.ToolStripStatusLabelBorderSides)
		Me.slblNetwork.BorderStyle = System.Windows.Forms.Border3DStyle.SunkenInner
		Me.slblNetwork.Name = "slblNetwork"
		Me.slblNetwork.Padding = New System.Windows.Forms.Padding(3, 0, 3, 0)
		Me.slblNetwork.Size = New System.Drawing.Size(97, 19)
		Me.slblNetwork.Text = "(----)-.-.-.-:----"
		'
		'frmMain
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.ClientSize = New System.Drawing.Size(549, 370)
		Me.Controls.Add(Me.pnlMain)
		Me.Controls.Add(Me.statusStrip)
		Me.Name = "frmMain"
		Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show
		Me.Text = "プレイヤー番号送信ツール"
		Me.statusStrip.ResumeLayout(False)
		Me.statusStrip.PerformLayout()
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
	Friend WithEvents statusStrip As System.Windows.Forms.StatusStrip
	Friend WithEvents pnlMain As System.Windows.Forms.Panel
	Friend WithEvents slblMessage As System.Windows.Forms.ToolStripStatusLabel
	Friend WithEvents timCheck As System.Windows.Forms.Timer
	Friend WithEvents slblNetwork As System.Windows.Forms.ToolStripStatusLabel

End Class
