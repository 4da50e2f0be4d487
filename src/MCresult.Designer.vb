<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MCresult
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.ResultBox = New System.Windows.Forms.TextBox()
        Me.OKBtn = New System.Windows.Forms.Button()
        Me.CopyCloseBtn = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(9, 7)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(195, 17)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Monte-Carlo simulation result:"
        '
        'ResultBox
        '
        Me.ResultBox.Location = New System.Drawing.Point(9, 32)
        Me.ResultBox.Multiline = True
        Me.ResultBox.Name = "ResultBox"
        Me.ResultBox.ReadOnly = True
        Me.ResultBox.Size = New System.Drawing.Size(352, 73)
        Me.ResultBox.TabIndex = 1
        '
        'OKBtn
        '
        Me.OKBtn.Location = New System.Drawing.Point(274, 122)
        Me.OKBtn.Name = "OKBtn"
        Me.OKBtn.Size = New System.Drawing.Size(87, 32)
        Me.OKBtn.TabIndex = 2
        Me.OKBtn.Text = "Close"
        Me.OKBtn.UseVisualStyleBackColor = True
        '
        'CopyCloseBtn
        '
        Me.CopyCloseBtn.Location = New System.Drawing.Point(105, 122)
        Me.CopyCloseBtn.Name = "CopyCloseBtn"
        Me.CopyCloseBtn.Size = New System.Drawing.Size(147, 32)
        Me.CopyCloseBtn.TabIndex = 3
        Me.CopyCloseBtn.Text = "Copy && Close"
        Me.CopyCloseBtn.UseVisualStyleBackColor = True
        '
        'MCresult
        '
        Me.AcceptButton = Me.OKBtn
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(373, 166)
        Me.Controls.Add(Me.CopyCloseBtn)
        Me.Controls.Add(Me.OKBtn)
        Me.Controls.Add(Me.ResultBox)
        Me.Controls.Add(Me.Label1)
        Me.Name = "MCresult"
        Me.Text = "MCresult"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents ResultBox As System.Windows.Forms.TextBox
    Friend WithEvents OKBtn As System.Windows.Forms.Button
    Friend WithEvents CopyCloseBtn As System.Windows.Forms.Button
End Class
