<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSendMailResult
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
        Me.rtbResult = New System.Windows.Forms.RichTextBox()
        Me.rbnSendResult = New System.Windows.Forms.GroupBox()
        Me.rbnOK = New System.Windows.Forms.RadioButton()
        Me.rbnNone = New System.Windows.Forms.RadioButton()
        Me.rbnNG = New System.Windows.Forms.RadioButton()
        Me.rbnAll = New System.Windows.Forms.RadioButton()
        Me.rbnSendResult.SuspendLayout()
        Me.SuspendLayout()
        '
        'rtbResult
        '
        Me.rtbResult.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.rtbResult.BackColor = System.Drawing.Color.Lavender
        Me.rtbResult.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.rtbResult.Location = New System.Drawing.Point(12, 12)
        Me.rtbResult.Name = "rtbResult"
        Me.rtbResult.ReadOnly = True
        Me.rtbResult.Size = New System.Drawing.Size(630, 380)
        Me.rtbResult.TabIndex = 0
        Me.rtbResult.Text = ""
        '
        'rbnSendResult
        '
        Me.rbnSendResult.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.rbnSendResult.Controls.Add(Me.rbnOK)
        Me.rbnSendResult.Controls.Add(Me.rbnNone)
        Me.rbnSendResult.Controls.Add(Me.rbnNG)
        Me.rbnSendResult.Controls.Add(Me.rbnAll)
        Me.rbnSendResult.Location = New System.Drawing.Point(12, 398)
        Me.rbnSendResult.Name = "rbnSendResult"
        Me.rbnSendResult.Size = New System.Drawing.Size(443, 40)
        Me.rbnSendResult.TabIndex = 1
        Me.rbnSendResult.TabStop = False
        Me.rbnSendResult.Text = "送信結果"
        '
        'rbnOK
        '
        Me.rbnOK.AutoSize = True
        Me.rbnOK.Location = New System.Drawing.Point(145, 18)
        Me.rbnOK.Name = "rbnOK"
        Me.rbnOK.Size = New System.Drawing.Size(47, 16)
        Me.rbnOK.TabIndex = 0
        Me.rbnOK.Text = "成功"
        Me.rbnOK.UseVisualStyleBackColor = True
        '
        'rbnNone
        '
        Me.rbnNone.AutoSize = True
        Me.rbnNone.Location = New System.Drawing.Point(339, 18)
        Me.rbnNone.Name = "rbnNone"
        Me.rbnNone.Size = New System.Drawing.Size(59, 16)
        Me.rbnNone.TabIndex = 0
        Me.rbnNone.Text = "未送信"
        Me.rbnNone.UseVisualStyleBackColor = True
        '
        'rbnNG
        '
        Me.rbnNG.AutoSize = True
        Me.rbnNG.Location = New System.Drawing.Point(242, 18)
        Me.rbnNG.Name = "rbnNG"
        Me.rbnNG.Size = New System.Drawing.Size(47, 16)
        Me.rbnNG.TabIndex = 0
        Me.rbnNG.Text = "失敗"
        Me.rbnNG.UseVisualStyleBackColor = True
        '
        'rbnAll
        '
        Me.rbnAll.AutoSize = True
        Me.rbnAll.Checked = True
        Me.rbnAll.Location = New System.Drawing.Point(27, 18)
        Me.rbnAll.Name = "rbnAll"
        Me.rbnAll.Size = New System.Drawing.Size(68, 16)
        Me.rbnAll.TabIndex = 0
        Me.rbnAll.TabStop = True
        Me.rbnAll.Text = "全て表示"
        Me.rbnAll.UseVisualStyleBackColor = True
        '
        'frmSendMailResult
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.WhiteSmoke
        Me.ClientSize = New System.Drawing.Size(654, 442)
        Me.Controls.Add(Me.rbnSendResult)
        Me.Controls.Add(Me.rtbResult)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.Name = "frmSendMailResult"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "送信結果"
        Me.rbnSendResult.ResumeLayout(False)
        Me.rbnSendResult.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents rtbResult As System.Windows.Forms.RichTextBox
    Friend WithEvents rbnSendResult As System.Windows.Forms.GroupBox
    Friend WithEvents rbnOK As System.Windows.Forms.RadioButton
    Friend WithEvents rbnNone As System.Windows.Forms.RadioButton
    Friend WithEvents rbnNG As System.Windows.Forms.RadioButton
    Friend WithEvents rbnAll As System.Windows.Forms.RadioButton
End Class
