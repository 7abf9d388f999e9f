Namespace UpdateTool
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainForm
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
        Me.Label1 = New System.Windows.Forms.Label()
        Me.LBUpdateFiles = New System.Windows.Forms.ListBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.TBUpdateInfo = New System.Windows.Forms.TextBox()
        Me.BTNAction = New System.Windows.Forms.Button()
        Me.BTNConfig = New System.Windows.Forms.Button()
        Me.SSStatus = New System.Windows.Forms.StatusStrip()
        Me.TSPBStatus = New System.Windows.Forms.ToolStripProgressBar()
        Me.TSSLProcessInfo = New System.Windows.Forms.ToolStripStatusLabel()
        Me.SSStatus.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("メイリオ", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label1.Location = New System.Drawing.Point(12, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(120, 20)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "更新対象ファイル"
        '
        'LBUpdateFiles
        '
        Me.LBUpdateFiles.Font = New System.Drawing.Font("メイリオ", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.LBUpdateFiles.HorizontalScrollbar = True
        Me.LBUpdateFiles.Location = New System.Drawing.Point(16, 32)
        Me.LBUpdateFiles.Name = "LBUpdateFiles"
        Me.LBUpdateFiles.Size = New System.Drawing.Size(600, 164)
        Me.LBUpdateFiles.TabIndex = 1
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("メイリオ", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label2.Location = New System.Drawing.Point(12, 206)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(90, 20)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "更新情報"
        '
        'TBUpdateInfo
        '
        Me.TBUpdateInfo.Font = New System.Drawing.Font("メイリオ", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.TBUpdateInfo.Location = New System.Drawing.Point(16, 229)
        Me.TBUpdateInfo.Multiline = True
        Me.TBUpdateInfo.Name = "TBUpdateInfo"
        Me.TBUpdateInfo.ReadOnly = True
        Me.TBUpdateInfo.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TBUpdateInfo.Size = New System.Drawing.Size(600, 120)
        Me.TBUpdateInfo.TabIndex = 3
        '
        'BTNAction
        '
        Me.BTNAction.Font = New System.Drawing.Font("メイリオ", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.BTNAction.Location = New System.Drawing.Point(392, 352)
        Me.BTNAction.Name = "BTNAction"
        Me.BTNAction.Size = New System.Drawing.Size(120, 40)
        Me.BTNAction.TabIndex = 4
        Me.BTNAction.UseVisualStyleBackColor = True
        '
        'BTNConfig
        '
        Me.BTNConfig.Font = New System.Drawing.Font("メイリオ", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.BTNConfig.Location = New System.Drawing.Point(520, 352)
        Me.BTNConfig.Name = "BTNConfig"
        Me.BTNConfig.Size = New System.Drawing.Size(96, 40)
        Me.BTNConfig.TabIndex = 5
        Me.BTNConfig.Text = "設定(&S)"
        Me.BTNConfig.UseVisualStyleBackColor = True
        '
        'SSStatus
        '
        Me.SSStatus.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TSPBStatus, Me.TSSLProcessInfo})
        Me.SSStatus.Location = New System.Drawing.Point(0, 411)
        Me.SSStatus.Name = "SSStatus"
        Me.SSStatus.Size = New System.Drawing.Size(632, 24)
        Me.SSStatus.TabIndex = 6
        '
        'TSPBStatus
        '
        Me.TSPBStatus.Name = "TSPBStatus"
        Me.TSPBStatus.Size = New System.Drawing.Size(150, 18)
        '
        'TSSLProcessInfo
        '
        Me.TSSLProcessInfo.Name = "TSSLProcessInfo"
        Me.TSSLProcessInfo.Size = New System.Drawing.Size(0, 19)
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 20.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(632, 435)
        Me.Controls.Add(Me.SSStatus)
        Me.Controls.Add(Me.BTNConfig)
        Me.Controls.Add(Me.BTNAction)
        Me.Controls.Add(Me.TBUpdateInfo)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.LBUpdateFiles)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "MainForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "マスタ更新ツール"
        Me.SSStatus.ResumeLayout(False)
        Me.SSStatus.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents LBUpdateFiles As System.Windows.Forms.ListBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents TBUpdateInfo As System.Windows.Forms.TextBox
    Friend WithEvents BTNAction As System.Windows.Forms.Button
    Friend WithEvents BTNConfig As System.Windows.Forms.Button
    Friend WithEvents SSStatus As System.Windows.Forms.StatusStrip
    Friend WithEvents TSPBStatus As System.Windows.Forms.ToolStripProgressBar
    Friend WithEvents TSSLProcessInfo As System.Windows.Forms.ToolStripStatusLabel
End Class
End Namespace
