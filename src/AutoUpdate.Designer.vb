<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AutoUpdate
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AutoUpdate))
        Me.CancelBtn = New System.Windows.Forms.Button()
        Me.DoneBtn = New System.Windows.Forms.Button()
        Me.GBUpdate = New System.Windows.Forms.GroupBox()
        Me.WBData = New System.Windows.Forms.WebBrowser()
        Me.ProgressBar = New System.Windows.Forms.ProgressBar()
        Me.FileTextBox = New System.Windows.Forms.TextBox()
        Me.GBUpdate.SuspendLayout()
        Me.SuspendLayout()
        '
        'CancelBtn
        '
        Me.CancelBtn.Location = New System.Drawing.Point(317, 225)
        Me.CancelBtn.Name = "CancelBtn"
        Me.CancelBtn.Size = New System.Drawing.Size(77, 25)
        Me.CancelBtn.TabIndex = 1
        Me.CancelBtn.Text = "終了"
        Me.CancelBtn.UseVisualStyleBackColor = True
        '
        'DoneBtn
        '
        Me.DoneBtn.Location = New System.Drawing.Point(234, 225)
        Me.DoneBtn.Name = "DoneBtn"
        Me.DoneBtn.Size = New System.Drawing.Size(77, 25)
        Me.DoneBtn.TabIndex = 2
        Me.DoneBtn.Text = "更新"
        Me.DoneBtn.UseVisualStyleBackColor = True
        '
        'GBUpdate
        '
        Me.GBUpdate.Controls.Add(Me.FileTextBox)
        Me.GBUpdate.Controls.Add(Me.ProgressBar)
        Me.GBUpdate.Controls.Add(Me.WBData)
        Me.GBUpdate.Location = New System.Drawing.Point(12, 12)
        Me.GBUpdate.Name = "GBUpdate"
        Me.GBUpdate.Size = New System.Drawing.Size(382, 207)
        Me.GBUpdate.TabIndex = 6
        Me.GBUpdate.TabStop = False
        Me.GBUpdate.Text = "処理情報"
        '
        'WBData
        '
        Me.WBData.Location = New System.Drawing.Point(5, 291)
        Me.WBData.MinimumSize = New System.Drawing.Size(20, 18)
        Me.WBData.Name = "WBData"
        Me.WBData.Size = New System.Drawing.Size(370, 151)
        Me.WBData.TabIndex = 4
        '
        'ProgressBar
        '
        Me.ProgressBar.Location = New System.Drawing.Point(6, 21)
        Me.ProgressBar.Name = "ProgressBar"
        Me.ProgressBar.Size = New System.Drawing.Size(370, 24)
        Me.ProgressBar.TabIndex = 5
        '
        'FileTextBox
        '
        Me.FileTextBox.Location = New System.Drawing.Point(6, 51)
        Me.FileTextBox.Multiline = True
        Me.FileTextBox.Name = "FileTextBox"
        Me.FileTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.FileTextBox.Size = New System.Drawing.Size(370, 150)
        Me.FileTextBox.TabIndex = 7
        '
        'AutoUpdate
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(401, 255)
        Me.Controls.Add(Me.GBUpdate)
        Me.Controls.Add(Me.DoneBtn)
        Me.Controls.Add(Me.CancelBtn)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "AutoUpdate"
        Me.Text = "AutoUpdate"
        Me.GBUpdate.ResumeLayout(False)
        Me.GBUpdate.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents CancelBtn As System.Windows.Forms.Button
    Friend WithEvents DoneBtn As System.Windows.Forms.Button
    Friend WithEvents GBUpdate As System.Windows.Forms.GroupBox
    Friend WithEvents WBData As System.Windows.Forms.WebBrowser
    Friend WithEvents ProgressBar As System.Windows.Forms.ProgressBar
    Friend WithEvents FileTextBox As System.Windows.Forms.TextBox

End Class
