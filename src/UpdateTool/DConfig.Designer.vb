Namespace UpdateTool
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DConfig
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
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.GBInterIntra = New System.Windows.Forms.GroupBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.TBProxyPort = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.TBProxyServer = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.CBInternetProxy = New System.Windows.Forms.CheckBox()
        Me.TBInterIntraURL = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.TBSharedFolder = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.RBDefaultSharedFolder = New System.Windows.Forms.RadioButton()
        Me.RBDefaultInternet = New System.Windows.Forms.RadioButton()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.GBInterIntra.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.OK_Button, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Cancel_Button, 1, 0)
        Me.TableLayoutPanel1.Font = New System.Drawing.Font("メイリオ", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(539, 477)
        Me.TableLayoutPanel1.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(230, 45)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.OK_Button.Font = New System.Drawing.Font("メイリオ", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.OK_Button.Location = New System.Drawing.Point(13, 5)
        Me.OK_Button.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(89, 35)
        Me.OK_Button.TabIndex = 0
        Me.OK_Button.Text = "OK(&O)"
        '
        'Cancel_Button
        '
        Me.Cancel_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Font = New System.Drawing.Font("メイリオ", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Cancel_Button.Location = New System.Drawing.Point(120, 5)
        Me.Cancel_Button.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(104, 35)
        Me.Cancel_Button.TabIndex = 1
        Me.Cancel_Button.Text = "キャンセル(&C)"
        '
        'GBInterIntra
        '
        Me.GBInterIntra.Controls.Add(Me.Label7)
        Me.GBInterIntra.Controls.Add(Me.Label6)
        Me.GBInterIntra.Controls.Add(Me.TBProxyPort)
        Me.GBInterIntra.Controls.Add(Me.Label2)
        Me.GBInterIntra.Controls.Add(Me.TBProxyServer)
        Me.GBInterIntra.Controls.Add(Me.Label5)
        Me.GBInterIntra.Controls.Add(Me.Label4)
        Me.GBInterIntra.Controls.Add(Me.CBInternetProxy)
        Me.GBInterIntra.Controls.Add(Me.TBInterIntraURL)
        Me.GBInterIntra.Controls.Add(Me.Label1)
        Me.GBInterIntra.Font = New System.Drawing.Font("メイリオ", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.GBInterIntra.Location = New System.Drawing.Point(12, 81)
        Me.GBInterIntra.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.GBInterIntra.Name = "GBInterIntra"
        Me.GBInterIntra.Padding = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.GBInterIntra.Size = New System.Drawing.Size(757, 253)
        Me.GBInterIntra.TabIndex = 4
        Me.GBInterIntra.TabStop = False
        Me.GBInterIntra.Text = "ｲﾝﾀｰﾈｯﾄ/ｲﾝﾄﾗﾈｯﾄ経由"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("メイリオ", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label6.Location = New System.Drawing.Point(20, 192)
        Me.Label6.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(140, 20)
        Me.Label6.TabIndex = 8
        Me.Label6.Text = "Proxyポート(8080等)"
        '
        'TBProxyPort
        '
        Me.TBProxyPort.Location = New System.Drawing.Point(24, 216)
        Me.TBProxyPort.Name = "TBProxyPort"
        Me.TBProxyPort.Size = New System.Drawing.Size(726, 27)
        Me.TBProxyPort.TabIndex = 7
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("メイリオ", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label2.Location = New System.Drawing.Point(20, 139)
        Me.Label2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(238, 20)
        Me.Label2.TabIndex = 6
        Me.Label2.Text = "Proxyサーバ(http://myproxy.com等)"
        '
        'TBProxyServer
        '
        Me.TBProxyServer.Location = New System.Drawing.Point(24, 162)
        Me.TBProxyServer.Name = "TBProxyServer"
        Me.TBProxyServer.Size = New System.Drawing.Size(726, 27)
        Me.TBProxyServer.TabIndex = 5
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(74, 76)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(355, 20)
        Me.Label5.TabIndex = 4
        Me.Label5.Text = "http://updates.example/byomei/byomeikun20"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(20, 76)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(48, 20)
        Me.Label4.TabIndex = 3
        Me.Label4.Text = "設定例"
        '
        'CBInternetProxy
        '
        Me.CBInternetProxy.AutoSize = True
        Me.CBInternetProxy.Location = New System.Drawing.Point(24, 117)
        Me.CBInternetProxy.Name = "CBInternetProxy"
        Me.CBInternetProxy.Size = New System.Drawing.Size(128, 24)
        Me.CBInternetProxy.TabIndex = 2
        Me.CBInternetProxy.Text = "Proxyを経由する"
        Me.CBInternetProxy.UseVisualStyleBackColor = True
        '
        'TBInterIntraURL
        '
        Me.TBInterIntraURL.Location = New System.Drawing.Point(24, 48)
        Me.TBInterIntraURL.Name = "TBInterIntraURL"
        Me.TBInterIntraURL.Size = New System.Drawing.Size(726, 27)
        Me.TBInterIntraURL.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("メイリオ", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label1.Location = New System.Drawing.Point(20, 25)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(410, 20)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "URL ～HTTPのみ指定可能です。HTTPSやFTP等は指定できません～"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.Label8)
        Me.GroupBox3.Controls.Add(Me.Label9)
        Me.GroupBox3.Controls.Add(Me.TBSharedFolder)
        Me.GroupBox3.Controls.Add(Me.Label3)
        Me.GroupBox3.Font = New System.Drawing.Font("メイリオ", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.GroupBox3.Location = New System.Drawing.Point(12, 338)
        Me.GroupBox3.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Padding = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.GroupBox3.Size = New System.Drawing.Size(757, 122)
        Me.GroupBox3.TabIndex = 6
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "共有ﾌｫﾙﾀﾞ経由"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(36, 96)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(263, 20)
        Me.Label8.TabIndex = 9
        Me.Label8.Text = "\\byomei-server\byomei\byomeikun20"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(20, 76)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(48, 20)
        Me.Label9.TabIndex = 8
        Me.Label9.Text = "設定例"
        '
        'TBSharedFolder
        '
        Me.TBSharedFolder.Location = New System.Drawing.Point(24, 48)
        Me.TBSharedFolder.Name = "TBSharedFolder"
        Me.TBSharedFolder.Size = New System.Drawing.Size(726, 27)
        Me.TBSharedFolder.TabIndex = 6
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("メイリオ", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label3.Location = New System.Drawing.Point(20, 25)
        Me.Label3.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(473, 20)
        Me.Label3.TabIndex = 5
        Me.Label3.Text = "共有ﾌｫﾙﾀﾞ ～ﾛｸﾞｲﾝﾕｰｻﾞが共有ﾌｫﾙﾀﾞへのｱｸｾｽ権を持っている必要があります～"
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.RBDefaultSharedFolder)
        Me.GroupBox4.Controls.Add(Me.RBDefaultInternet)
        Me.GroupBox4.Location = New System.Drawing.Point(12, 12)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(757, 61)
        Me.GroupBox4.TabIndex = 7
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "確認方法"
        '
        'RBDefaultSharedFolder
        '
        Me.RBDefaultSharedFolder.AutoSize = True
        Me.RBDefaultSharedFolder.Location = New System.Drawing.Point(285, 26)
        Me.RBDefaultSharedFolder.Name = "RBDefaultSharedFolder"
        Me.RBDefaultSharedFolder.Size = New System.Drawing.Size(179, 24)
        Me.RBDefaultSharedFolder.TabIndex = 2
        Me.RBDefaultSharedFolder.TabStop = True
        Me.RBDefaultSharedFolder.Text = "共有ﾌｫﾙﾀﾞ経由で確認する"
        Me.RBDefaultSharedFolder.UseVisualStyleBackColor = True
        '
        'RBDefaultInternet
        '
        Me.RBDefaultInternet.AutoSize = True
        Me.RBDefaultInternet.Location = New System.Drawing.Point(24, 26)
        Me.RBDefaultInternet.Name = "RBDefaultInternet"
        Me.RBDefaultInternet.Size = New System.Drawing.Size(222, 24)
        Me.RBDefaultInternet.TabIndex = 0
        Me.RBDefaultInternet.TabStop = True
        Me.RBDefaultInternet.Text = "ｲﾝﾀｰﾈｯﾄ/ｲﾝﾄﾗﾈｯﾄ経由で確認する"
        Me.RBDefaultInternet.UseVisualStyleBackColor = True
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(74, 96)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(393, 20)
        Me.Label7.TabIndex = 9
        Me.Label7.Text = "http://updates.example:8080/byomei/byomeikun20"
        '
        'DConfig
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 20.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(793, 536)
        Me.Controls.Add(Me.GroupBox4)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GBInterIntra)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Font = New System.Drawing.Font("メイリオ", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "DConfig"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "設定"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.GBInterIntra.ResumeLayout(False)
        Me.GBInterIntra.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents GBInterIntra As System.Windows.Forms.GroupBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents CBInternetProxy As System.Windows.Forms.CheckBox
    Friend WithEvents TBInterIntraURL As System.Windows.Forms.TextBox
    Friend WithEvents TBSharedFolder As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents RBDefaultInternet As System.Windows.Forms.RadioButton
    Friend WithEvents RBDefaultSharedFolder As System.Windows.Forms.RadioButton
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents TBProxyServer As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents TBProxyPort As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
End Class
End Namespace
