<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDI_245Example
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
        Me.rbChan1 = New System.Windows.Forms.RadioButton()
        Me.rbChan2 = New System.Windows.Forms.RadioButton()
        Me.rbChan3 = New System.Windows.Forms.RadioButton()
        Me.rbChan4 = New System.Windows.Forms.RadioButton()
        Me.cbChannelConfig = New System.Windows.Forms.ComboBox()
        Me.gbChannelConfig = New System.Windows.Forms.GroupBox()
        Me.cbDigIn = New System.Windows.Forms.CheckBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.gbChannels = New System.Windows.Forms.GroupBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.cbSampleRate = New System.Windows.Forms.ComboBox()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.lblPort = New System.Windows.Forms.Label()
        Me.lblSerial = New System.Windows.Forms.Label()
        Me.lblModel = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btnStart = New System.Windows.Forms.Button()
        Me.btnStop = New System.Windows.Forms.Button()
        Me.gbOutput = New System.Windows.Forms.GroupBox()
        Me.btnClear = New System.Windows.Forms.Button()
        Me.lbOutput = New System.Windows.Forms.ListBox()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.lblSamplingRate = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.gbChannelConfig.SuspendLayout()
        Me.gbChannels.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.gbOutput.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.SuspendLayout()
        '
        'rbChan1
        '
        Me.rbChan1.AutoSize = True
        Me.rbChan1.Checked = True
        Me.rbChan1.Location = New System.Drawing.Point(5, 19)
        Me.rbChan1.Name = "rbChan1"
        Me.rbChan1.Size = New System.Drawing.Size(31, 17)
        Me.rbChan1.TabIndex = 0
        Me.rbChan1.TabStop = True
        Me.rbChan1.Text = "1"
        Me.rbChan1.UseVisualStyleBackColor = True
        '
        'rbChan2
        '
        Me.rbChan2.AutoSize = True
        Me.rbChan2.Location = New System.Drawing.Point(5, 42)
        Me.rbChan2.Name = "rbChan2"
        Me.rbChan2.Size = New System.Drawing.Size(31, 17)
        Me.rbChan2.TabIndex = 1
        Me.rbChan2.Text = "2"
        Me.rbChan2.UseVisualStyleBackColor = True
        '
        'rbChan3
        '
        Me.rbChan3.AutoSize = True
        Me.rbChan3.Location = New System.Drawing.Point(5, 65)
        Me.rbChan3.Name = "rbChan3"
        Me.rbChan3.Size = New System.Drawing.Size(31, 17)
        Me.rbChan3.TabIndex = 2
        Me.rbChan3.Text = "3"
        Me.rbChan3.UseVisualStyleBackColor = True
        '
        'rbChan4
        '
        Me.rbChan4.AutoSize = True
        Me.rbChan4.Location = New System.Drawing.Point(5, 88)
        Me.rbChan4.Name = "rbChan4"
        Me.rbChan4.Size = New System.Drawing.Size(31, 17)
        Me.rbChan4.TabIndex = 3
        Me.rbChan4.Text = "4"
        Me.rbChan4.UseVisualStyleBackColor = True
        '
        'cbChannelConfig
        '
        Me.cbChannelConfig.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cbChannelConfig.FormattingEnabled = True
        Me.cbChannelConfig.Items.AddRange(New Object() {"Off", "J TC", "K TC", "T TC", "B TC", "R TC", "S TC", "E TC", "N TC", ".01", ".025", ".05", ".1", ".25", ".5", "1", "2.5", "5", "10", "25", "50"})
        Me.cbChannelConfig.Location = New System.Drawing.Point(123, 54)
        Me.cbChannelConfig.Name = "cbChannelConfig"
        Me.cbChannelConfig.Size = New System.Drawing.Size(68, 21)
        Me.cbChannelConfig.TabIndex = 6
        Me.cbChannelConfig.Text = "Off"
        '
        'gbChannelConfig
        '
        Me.gbChannelConfig.Controls.Add(Me.cbDigIn)
        Me.gbChannelConfig.Controls.Add(Me.Label5)
        Me.gbChannelConfig.Controls.Add(Me.cbChannelConfig)
        Me.gbChannelConfig.Controls.Add(Me.gbChannels)
        Me.gbChannelConfig.Location = New System.Drawing.Point(12, 102)
        Me.gbChannelConfig.Name = "gbChannelConfig"
        Me.gbChannelConfig.Size = New System.Drawing.Size(197, 144)
        Me.gbChannelConfig.TabIndex = 8
        Me.gbChannelConfig.TabStop = False
        Me.gbChannelConfig.Text = "Channel Configuration"
        '
        'cbDigIn
        '
        Me.cbDigIn.AutoSize = True
        Me.cbDigIn.Location = New System.Drawing.Point(123, 91)
        Me.cbDigIn.Name = "cbDigIn"
        Me.cbDigIn.Size = New System.Drawing.Size(54, 17)
        Me.cbDigIn.TabIndex = 13
        Me.cbDigIn.Text = "Dig In"
        Me.cbDigIn.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(120, 38)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(42, 13)
        Me.Label5.TabIndex = 15
        Me.Label5.Text = "Range:"
        '
        'gbChannels
        '
        Me.gbChannels.Controls.Add(Me.rbChan4)
        Me.gbChannels.Controls.Add(Me.rbChan1)
        Me.gbChannels.Controls.Add(Me.rbChan2)
        Me.gbChannels.Controls.Add(Me.rbChan3)
        Me.gbChannels.Location = New System.Drawing.Point(12, 16)
        Me.gbChannels.Name = "gbChannels"
        Me.gbChannels.Size = New System.Drawing.Size(105, 111)
        Me.gbChannels.TabIndex = 14
        Me.gbChannels.TabStop = False
        Me.gbChannels.Text = "Analog Channels"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(238, 103)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(96, 13)
        Me.Label4.TabIndex = 10
        Me.Label4.Text = "Sampling rate (Hz):"
        '
        'cbSampleRate
        '
        Me.cbSampleRate.FormattingEnabled = True
        Me.cbSampleRate.Items.AddRange(New Object() {"3.58", "4.004", "5.0", "6.006", "6.99", "8.0", "9.009", "10.0", "20.0", "30.08", "40.0", "50.0", "60.15", "70.175", "80.0", "89.89", "100.0", "200.0", "296.3", "400.0", "500.0", "615.38", "727.27", "800.0", "888.89", "1000.0", "1600.0", "2000"})
        Me.cbSampleRate.Location = New System.Drawing.Point(238, 118)
        Me.cbSampleRate.Name = "cbSampleRate"
        Me.cbSampleRate.Size = New System.Drawing.Size(96, 21)
        Me.cbSampleRate.TabIndex = 9
        Me.cbSampleRate.Text = "10"
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.lblPort)
        Me.GroupBox4.Controls.Add(Me.lblSerial)
        Me.GroupBox4.Controls.Add(Me.lblModel)
        Me.GroupBox4.Controls.Add(Me.Label3)
        Me.GroupBox4.Controls.Add(Me.Label2)
        Me.GroupBox4.Controls.Add(Me.Label1)
        Me.GroupBox4.Location = New System.Drawing.Point(12, 6)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(341, 80)
        Me.GroupBox4.TabIndex = 10
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Detected Device"
        '
        'lblPort
        '
        Me.lblPort.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblPort.Location = New System.Drawing.Point(239, 43)
        Me.lblPort.Name = "lblPort"
        Me.lblPort.Size = New System.Drawing.Size(73, 22)
        Me.lblPort.TabIndex = 5
        Me.lblPort.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblSerial
        '
        Me.lblSerial.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblSerial.Location = New System.Drawing.Point(126, 43)
        Me.lblSerial.Name = "lblSerial"
        Me.lblSerial.Size = New System.Drawing.Size(73, 22)
        Me.lblSerial.TabIndex = 4
        Me.lblSerial.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblModel
        '
        Me.lblModel.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblModel.Location = New System.Drawing.Point(12, 43)
        Me.lblModel.Name = "lblModel"
        Me.lblModel.Size = New System.Drawing.Size(73, 22)
        Me.lblModel.TabIndex = 3
        Me.lblModel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(123, 27)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(74, 13)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "Serial number:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(236, 27)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(69, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Hooked port:"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(9, 27)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(77, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Model number:"
        '
        'btnStart
        '
        Me.btnStart.Location = New System.Drawing.Point(21, 29)
        Me.btnStart.Name = "btnStart"
        Me.btnStart.Size = New System.Drawing.Size(75, 23)
        Me.btnStart.TabIndex = 11
        Me.btnStart.Text = "Start"
        Me.btnStart.UseVisualStyleBackColor = True
        '
        'btnStop
        '
        Me.btnStop.Enabled = False
        Me.btnStop.Location = New System.Drawing.Point(21, 58)
        Me.btnStop.Name = "btnStop"
        Me.btnStop.Size = New System.Drawing.Size(75, 23)
        Me.btnStop.TabIndex = 12
        Me.btnStop.Text = "Stop"
        Me.btnStop.UseVisualStyleBackColor = True
        '
        'gbOutput
        '
        Me.gbOutput.Controls.Add(Me.Label7)
        Me.gbOutput.Controls.Add(Me.lblSamplingRate)
        Me.gbOutput.Controls.Add(Me.btnClear)
        Me.gbOutput.Controls.Add(Me.lbOutput)
        Me.gbOutput.Location = New System.Drawing.Point(359, 6)
        Me.gbOutput.Name = "gbOutput"
        Me.gbOutput.Size = New System.Drawing.Size(349, 240)
        Me.gbOutput.TabIndex = 13
        Me.gbOutput.TabStop = False
        Me.gbOutput.Text = "Output"
        '
        'btnClear
        '
        Me.btnClear.Location = New System.Drawing.Point(268, 200)
        Me.btnClear.Name = "btnClear"
        Me.btnClear.Size = New System.Drawing.Size(75, 23)
        Me.btnClear.TabIndex = 1
        Me.btnClear.Text = "Clear"
        Me.btnClear.UseVisualStyleBackColor = True
        '
        'lbOutput
        '
        Me.lbOutput.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbOutput.FormattingEnabled = True
        Me.lbOutput.ItemHeight = 14
        Me.lbOutput.Location = New System.Drawing.Point(6, 19)
        Me.lbOutput.Name = "lbOutput"
        Me.lbOutput.Size = New System.Drawing.Size(337, 172)
        Me.lbOutput.TabIndex = 0
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.btnStop)
        Me.GroupBox3.Controls.Add(Me.btnStart)
        Me.GroupBox3.Location = New System.Drawing.Point(238, 145)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(115, 101)
        Me.GroupBox3.TabIndex = 14
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Scan"
        '
        'lblSamplingRate
        '
        Me.lblSamplingRate.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblSamplingRate.Location = New System.Drawing.Point(176, 201)
        Me.lblSamplingRate.Name = "lblSamplingRate"
        Me.lblSamplingRate.Size = New System.Drawing.Size(54, 22)
        Me.lblSamplingRate.TabIndex = 6
        Me.lblSamplingRate.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(6, 206)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(164, 13)
        Me.Label7.TabIndex = 6
        Me.Label7.Text = "Actual sampling rate per channel:"
        '
        'frmDI_245Example
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(720, 258)
        Me.Controls.Add(Me.gbOutput)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.cbSampleRate)
        Me.Controls.Add(Me.gbChannelConfig)
        Me.Controls.Add(Me.GroupBox4)
        Me.Controls.Add(Me.GroupBox3)
        Me.Name = "frmDI_245Example"
        Me.Text = "DI-245 .NET Example"
        Me.gbChannelConfig.ResumeLayout(False)
        Me.gbChannelConfig.PerformLayout()
        Me.gbChannels.ResumeLayout(False)
        Me.gbChannels.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.gbOutput.ResumeLayout(False)
        Me.gbOutput.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents rbChan1 As System.Windows.Forms.RadioButton
    Friend WithEvents rbChan2 As System.Windows.Forms.RadioButton
    Friend WithEvents rbChan3 As System.Windows.Forms.RadioButton
    Friend WithEvents rbChan4 As System.Windows.Forms.RadioButton
    Friend WithEvents cbChannelConfig As System.Windows.Forms.ComboBox
    Friend WithEvents gbChannelConfig As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents lblPort As System.Windows.Forms.Label
    Friend WithEvents lblSerial As System.Windows.Forms.Label
    Friend WithEvents lblModel As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents cbSampleRate As System.Windows.Forms.ComboBox
    Friend WithEvents btnStart As System.Windows.Forms.Button
    Friend WithEvents btnStop As System.Windows.Forms.Button
    Friend WithEvents gbOutput As System.Windows.Forms.GroupBox
    Friend WithEvents lbOutput As System.Windows.Forms.ListBox
    Friend WithEvents gbChannels As System.Windows.Forms.GroupBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents btnClear As System.Windows.Forms.Button
    Friend WithEvents cbDigIn As System.Windows.Forms.CheckBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents lblSamplingRate As System.Windows.Forms.Label

End Class
