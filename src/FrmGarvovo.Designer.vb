<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmGarvovo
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
        Me.components = New System.ComponentModel.Container
        Me.labMessage = New System.Windows.Forms.Label
        Me.chkRunRttr = New System.Windows.Forms.CheckBox
        Me.timCheckNewData = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'labMessage
        '
        Me.labMessage.AutoSize = True
        Me.labMessage.Location = New System.Drawing.Point(26, 20)
        Me.labMessage.Name = "labMessage"
        Me.labMessage.Size = New System.Drawing.Size(45, 15)
        Me.labMessage.TabIndex = 0
        Me.labMessage.Text = "Label1"
        '
        'chkRunRttr
        '
        Me.chkRunRttr.AutoSize = True
        Me.chkRunRttr.Location = New System.Drawing.Point(11, 62)
        Me.chkRunRttr.Name = "chkRunRttr"
        Me.chkRunRttr.Size = New System.Drawing.Size(84, 19)
        Me.chkRunRttr.TabIndex = 2
        Me.chkRunRttr.Text = "Run RTTR"
        Me.chkRunRttr.UseVisualStyleBackColor = True
        '
        'timCheckNewData
        '
        Me.timCheckNewData.Interval = 10000
        '
        'FrmGarvovo
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(292, 95)
        Me.Controls.Add(Me.chkRunRttr)
        Me.Controls.Add(Me.labMessage)
        Me.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.Name = "FrmGarvovo"
        Me.Text = "SyleTo"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents labMessage As System.Windows.Forms.Label
    Friend WithEvents chkRunRttr As System.Windows.Forms.CheckBox
    Friend WithEvents timCheckNewData As System.Windows.Forms.Timer

End Class
