<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class RunMC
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
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.FastMCRadio = New System.Windows.Forms.RadioButton()
        Me.ClassicMCRadio = New System.Windows.Forms.RadioButton()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.OutputCellBox = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.InputCellBox = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.NumSimBox = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.OKBtn = New System.Windows.Forms.Button()
        Me.CancelBtn = New System.Windows.Forms.Button()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.FastMCRadio)
        Me.GroupBox1.Controls.Add(Me.ClassicMCRadio)
        Me.GroupBox1.Location = New System.Drawing.Point(10, 10)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(440, 83)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Method"
        '
        'FastMCRadio
        '
        Me.FastMCRadio.AutoSize = True
        Me.FastMCRadio.Location = New System.Drawing.Point(10, 51)
        Me.FastMCRadio.Name = "FastMCRadio"
        Me.FastMCRadio.Size = New System.Drawing.Size(270, 21)
        Me.FastMCRadio.TabIndex = 1
        Me.FastMCRadio.TabStop = True
        Me.FastMCRadio.Text = "FastMC -- Faster, with some limitations"
        Me.FastMCRadio.UseVisualStyleBackColor = True
        '
        'ClassicMCRadio
        '
        Me.ClassicMCRadio.AutoSize = True
        Me.ClassicMCRadio.Location = New System.Drawing.Point(10, 24)
        Me.ClassicMCRadio.Name = "ClassicMCRadio"
        Me.ClassicMCRadio.Size = New System.Drawing.Size(207, 21)
        Me.ClassicMCRadio.TabIndex = 0
        Me.ClassicMCRadio.TabStop = True
        Me.ClassicMCRadio.Text = "ClassicMC -- Slower, reliable"
        Me.ClassicMCRadio.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Controls.Add(Me.Label3)
        Me.GroupBox2.Controls.Add(Me.OutputCellBox)
        Me.GroupBox2.Controls.Add(Me.Label2)
        Me.GroupBox2.Controls.Add(Me.InputCellBox)
        Me.GroupBox2.Controls.Add(Me.Label1)
        Me.GroupBox2.Location = New System.Drawing.Point(10, 109)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(440, 183)
        Me.GroupBox2.TabIndex = 1
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Input/Ouput cells"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(170, 115)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(214, 17)
        Me.Label4.TabIndex = 5
        Me.Label4.Text = "(Leave empty for manual output)"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(8, 150)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(358, 17)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "Warning!  The contents of the output cell will be erased."
        '
        'OutputCellBox
        '
        Me.OutputCellBox.Location = New System.Drawing.Point(11, 112)
        Me.OutputCellBox.Name = "OutputCellBox"
        Me.OutputCellBox.Size = New System.Drawing.Size(153, 22)
        Me.OutputCellBox.TabIndex = 3
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 88)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(238, 17)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Output cell for the simulation results:"
        '
        'InputCellBox
        '
        Me.InputCellBox.Location = New System.Drawing.Point(11, 53)
        Me.InputCellBox.Name = "InputCellBox"
        Me.InputCellBox.Size = New System.Drawing.Size(153, 22)
        Me.InputCellBox.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 29)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(263, 17)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Input cell containing the simulated value:"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.NumSimBox)
        Me.GroupBox3.Controls.Add(Me.Label6)
        Me.GroupBox3.Location = New System.Drawing.Point(10, 309)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(440, 91)
        Me.GroupBox3.TabIndex = 2
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Simulation parameters"
        '
        'NumSimBox
        '
        Me.NumSimBox.Location = New System.Drawing.Point(11, 53)
        Me.NumSimBox.Name = "NumSimBox"
        Me.NumSimBox.Size = New System.Drawing.Size(153, 22)
        Me.NumSimBox.TabIndex = 1
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(12, 29)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(152, 17)
        Me.Label6.TabIndex = 0
        Me.Label6.Text = "Number of simulations:"
        '
        'OKBtn
        '
        Me.OKBtn.Location = New System.Drawing.Point(11, 409)
        Me.OKBtn.Name = "OKBtn"
        Me.OKBtn.Size = New System.Drawing.Size(214, 33)
        Me.OKBtn.TabIndex = 3
        Me.OKBtn.Text = "Run"
        Me.OKBtn.UseVisualStyleBackColor = True
        '
        'CancelBtn
        '
        Me.CancelBtn.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CancelBtn.Location = New System.Drawing.Point(236, 409)
        Me.CancelBtn.Name = "CancelBtn"
        Me.CancelBtn.Size = New System.Drawing.Size(214, 33)
        Me.CancelBtn.TabIndex = 4
        Me.CancelBtn.Text = "Cancel"
        Me.CancelBtn.UseVisualStyleBackColor = True
        '
        'RunMC
        '
        Me.AcceptButton = Me.OKBtn
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.CancelBtn
        Me.ClientSize = New System.Drawing.Size(463, 452)
        Me.Controls.Add(Me.CancelBtn)
        Me.Controls.Add(Me.OKBtn)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Name = "RunMC"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "RunMC"
        Me.TopMost = True
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
	Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
	Friend WithEvents FastMCRadio As System.Windows.Forms.RadioButton
	Friend WithEvents ClassicMCRadio As System.Windows.Forms.RadioButton
	Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
	Friend WithEvents Label3 As System.Windows.Forms.Label
	Friend WithEvents OutputCellBox As System.Windows.Forms.TextBox
	Friend WithEvents Label2 As System.Windows.Forms.Label
	Friend WithEvents InputCellBox As System.Windows.Forms.TextBox
	Friend WithEvents Label1 As System.Windows.Forms.Label
	Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
	Friend WithEvents NumSimBox As System.Windows.Forms.TextBox
	Friend WithEvents Label6 As System.Windows.Forms.Label
	Friend WithEvents OKBtn As System.Windows.Forms.Button
    Friend WithEvents CancelBtn As System.Windows.Forms.Button
	Friend WithEvents Label4 As System.Windows.Forms.Label
End Class
