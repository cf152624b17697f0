<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Main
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Main))
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.TimerUDPUpdate = New System.Windows.Forms.Timer(Me.components)
        Me.lblIp = New System.Windows.Forms.Label()
        Me.txtX = New System.Windows.Forms.TextBox()
        Me.txtY = New System.Windows.Forms.TextBox()
        Me.txtW = New System.Windows.Forms.TextBox()
        Me.txtH = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.btnSet = New System.Windows.Forms.Button()
        Me.btnApply = New System.Windows.Forms.Button()
        Me.TimerOUT = New System.Windows.Forms.Timer(Me.components)
        Me.numRefresh = New System.Windows.Forms.NumericUpDown()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btnHelp = New System.Windows.Forms.Button()
        Me.cbxRGB = New System.Windows.Forms.CheckBox()
        Me.cbxFlipHor = New System.Windows.Forms.CheckBox()
        Me.cbxFlipVert = New System.Windows.Forms.CheckBox()
        Me.lblPort = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.cmbMode = New System.Windows.Forms.ComboBox()
        Me.cbxResize = New System.Windows.Forms.CheckBox()
        Me.tRefresh = New System.Windows.Forms.Timer(Me.components)
        Me.cbxForceStream = New System.Windows.Forms.CheckBox()
        Me.RB10 = New System.Windows.Forms.RadioButton()
        Me.RB11 = New System.Windows.Forms.RadioButton()
        Me.cmbAdapter = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numRefresh, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'PictureBox1
        '
        Me.PictureBox1.BackColor = System.Drawing.Color.Black
        Me.PictureBox1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PictureBox1.Location = New System.Drawing.Point(12, 38)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(354, 235)
        Me.PictureBox1.TabIndex = 0
        Me.PictureBox1.TabStop = False
        '
        'TimerUDPUpdate
        '
        Me.TimerUDPUpdate.Interval = 5000
        '
        'lblIp
        '
        Me.lblIp.AutoSize = True
        Me.lblIp.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblIp.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblIp.Location = New System.Drawing.Point(10, 14)
        Me.lblIp.Name = "lblIp"
        Me.lblIp.Size = New System.Drawing.Size(104, 13)
        Me.lblIp.TabIndex = 5
        Me.lblIp.Text = "IP: 555.555.555.555"
        '
        'txtX
        '
        Me.txtX.Location = New System.Drawing.Point(26, 280)
        Me.txtX.Name = "txtX"
        Me.txtX.Size = New System.Drawing.Size(36, 20)
        Me.txtX.TabIndex = 3
        '
        'txtY
        '
        Me.txtY.Location = New System.Drawing.Point(86, 280)
        Me.txtY.Name = "txtY"
        Me.txtY.Size = New System.Drawing.Size(36, 20)
        Me.txtY.TabIndex = 4
        '
        'txtW
        '
        Me.txtW.Location = New System.Drawing.Point(151, 280)
        Me.txtW.Name = "txtW"
        Me.txtW.Size = New System.Drawing.Size(36, 20)
        Me.txtW.TabIndex = 5
        '
        'txtH
        '
        Me.txtH.Location = New System.Drawing.Point(213, 280)
        Me.txtH.Name = "txtH"
        Me.txtH.Size = New System.Drawing.Size(36, 20)
        Me.txtH.TabIndex = 6
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label3.Location = New System.Drawing.Point(12, 283)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(14, 13)
        Me.Label3.TabIndex = 10
        Me.Label3.Text = "X"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label4.Location = New System.Drawing.Point(71, 283)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(14, 13)
        Me.Label4.TabIndex = 11
        Me.Label4.Text = "Y"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label5.Location = New System.Drawing.Point(131, 283)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(18, 13)
        Me.Label5.TabIndex = 12
        Me.Label5.Text = "W"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label6.Location = New System.Drawing.Point(198, 283)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(15, 13)
        Me.Label6.TabIndex = 13
        Me.Label6.Text = "H"
        '
        'btnSet
        '
        Me.btnSet.Location = New System.Drawing.Point(314, 277)
        Me.btnSet.Name = "btnSet"
        Me.btnSet.Size = New System.Drawing.Size(52, 25)
        Me.btnSet.TabIndex = 8
        Me.btnSet.Text = "Pick"
        Me.btnSet.UseVisualStyleBackColor = True
        '
        'btnApply
        '
        Me.btnApply.Location = New System.Drawing.Point(256, 277)
        Me.btnApply.Name = "btnApply"
        Me.btnApply.Size = New System.Drawing.Size(52, 25)
        Me.btnApply.TabIndex = 7
        Me.btnApply.Text = "Apply"
        Me.btnApply.UseVisualStyleBackColor = True
        '
        'TimerOUT
        '
        Me.TimerOUT.Interval = 20000
        '
        'numRefresh
        '
        Me.numRefresh.Location = New System.Drawing.Point(298, 11)
        Me.numRefresh.Maximum = New Decimal(New Integer() {30, 0, 0, 0})
        Me.numRefresh.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.numRefresh.Name = "numRefresh"
        Me.numRefresh.Size = New System.Drawing.Size(40, 20)
        Me.numRefresh.TabIndex = 1
        Me.numRefresh.Value = New Decimal(New Integer() {10, 0, 0, 0})
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Location = New System.Drawing.Point(267, 14)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(27, 13)
        Me.Label1.TabIndex = 17
        Me.Label1.Text = "FPS"
        '
        'btnHelp
        '
        Me.btnHelp.Location = New System.Drawing.Point(345, 8)
        Me.btnHelp.Name = "btnHelp"
        Me.btnHelp.Size = New System.Drawing.Size(24, 25)
        Me.btnHelp.TabIndex = 2
        Me.btnHelp.Text = "?"
        Me.btnHelp.UseVisualStyleBackColor = True
        '
        'cbxRGB
        '
        Me.cbxRGB.AutoSize = True
        Me.cbxRGB.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cbxRGB.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cbxRGB.Location = New System.Drawing.Point(169, 12)
        Me.cbxRGB.Name = "cbxRGB"
        Me.cbxRGB.Size = New System.Drawing.Size(55, 18)
        Me.cbxRGB.TabIndex = 0
        Me.cbxRGB.Text = "RGB"
        Me.cbxRGB.UseVisualStyleBackColor = True
        '
        'cbxFlipHor
        '
        Me.cbxFlipHor.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cbxFlipHor.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cbxFlipHor.Location = New System.Drawing.Point(12, 306)
        Me.cbxFlipHor.Name = "cbxFlipHor"
        Me.cbxFlipHor.Size = New System.Drawing.Size(86, 18)
        Me.cbxFlipHor.TabIndex = 9
        Me.cbxFlipHor.Text = "Flip Horizontal"
        Me.cbxFlipHor.UseVisualStyleBackColor = True
        '
        'cbxFlipVert
        '
        Me.cbxFlipVert.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cbxFlipVert.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cbxFlipVert.Location = New System.Drawing.Point(103, 306)
        Me.cbxFlipVert.Name = "cbxFlipVert"
        Me.cbxFlipVert.Size = New System.Drawing.Size(75, 17)
        Me.cbxFlipVert.TabIndex = 10
        Me.cbxFlipVert.Text = "Flip Vertical"
        Me.cbxFlipVert.UseVisualStyleBackColor = True
        '
        'lblPort
        '
        Me.lblPort.AutoSize = True
        Me.lblPort.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPort.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblPort.Location = New System.Drawing.Point(114, 14)
        Me.lblPort.Name = "lblPort"
        Me.lblPort.Size = New System.Drawing.Size(26, 13)
        Me.lblPort.TabIndex = 22
        Me.lblPort.Text = "Port"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label7.Location = New System.Drawing.Point(325, 332)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(45, 13)
        Me.Label7.TabIndex = 23
        Me.Label7.Text = "Rev: 12"
        '
        'cmbMode
        '
        Me.cmbMode.FormattingEnabled = True
        Me.cmbMode.Items.AddRange(New Object() {"BMP", "Jpeg"})
        Me.cmbMode.Location = New System.Drawing.Point(216, 11)
        Me.cmbMode.Name = "cmbMode"
        Me.cmbMode.Size = New System.Drawing.Size(48, 21)
        Me.cmbMode.TabIndex = 24
        Me.cmbMode.Text = "BMP"
        '
        'cbxResize
        '
        Me.cbxResize.Enabled = False
        Me.cbxResize.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cbxResize.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cbxResize.Location = New System.Drawing.Point(182, 306)
        Me.cbxResize.Name = "cbxResize"
        Me.cbxResize.Size = New System.Drawing.Size(98, 17)
        Me.cbxResize.TabIndex = 25
        Me.cbxResize.Text = "Resize (144x144)"
        Me.cbxResize.UseVisualStyleBackColor = True
        '
        'tRefresh
        '
        Me.tRefresh.Enabled = True
        Me.tRefresh.Interval = 40
        '
        'cbxForceStream
        '
        Me.cbxForceStream.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cbxForceStream.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cbxForceStream.Location = New System.Drawing.Point(288, 306)
        Me.cbxForceStream.Name = "cbxForceStream"
        Me.cbxForceStream.Size = New System.Drawing.Size(81, 18)
        Me.cbxForceStream.TabIndex = 26
        Me.cbxForceStream.Text = "Force Stream"
        Me.cbxForceStream.UseVisualStyleBackColor = True
        '
        'RB10
        '
        Me.RB10.AutoSize = True
        Me.RB10.Checked = True
        Me.RB10.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.RB10.Location = New System.Drawing.Point(9, 330)
        Me.RB10.Name = "RB10"
        Me.RB10.Size = New System.Drawing.Size(79, 18)
        Me.RB10.TabIndex = 27
        Me.RB10.TabStop = True
        Me.RB10.Text = "MSEX 1.0"
        Me.RB10.UseVisualStyleBackColor = True
        '
        'RB11
        '
        Me.RB11.AutoSize = True
        Me.RB11.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.RB11.Location = New System.Drawing.Point(82, 330)
        Me.RB11.Name = "RB11"
        Me.RB11.Size = New System.Drawing.Size(79, 18)
        Me.RB11.TabIndex = 28
        Me.RB11.Text = "MSEX 1.1"
        Me.RB11.UseVisualStyleBackColor = True
        '
        'cmbAdapter
        '
        Me.cmbAdapter.FormattingEnabled = True
        Me.cmbAdapter.Location = New System.Drawing.Point(197, 328)
        Me.cmbAdapter.Name = "cmbAdapter"
        Me.cmbAdapter.Size = New System.Drawing.Size(121, 21)
        Me.cmbAdapter.TabIndex = 29
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label2.Location = New System.Drawing.Point(152, 332)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(44, 13)
        Me.Label2.TabIndex = 30
        Me.Label2.Text = "Adapter"
        '
        'Main
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(378, 351)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.cmbAdapter)
        Me.Controls.Add(Me.RB11)
        Me.Controls.Add(Me.RB10)
        Me.Controls.Add(Me.cbxForceStream)
        Me.Controls.Add(Me.cbxResize)
        Me.Controls.Add(Me.cmbMode)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.lblPort)
        Me.Controls.Add(Me.cbxFlipVert)
        Me.Controls.Add(Me.cbxFlipHor)
        Me.Controls.Add(Me.btnHelp)
        Me.Controls.Add(Me.numRefresh)
        Me.Controls.Add(Me.btnApply)
        Me.Controls.Add(Me.btnSet)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.txtH)
        Me.Controls.Add(Me.txtW)
        Me.Controls.Add(Me.txtY)
        Me.Controls.Add(Me.txtX)
        Me.Controls.Add(Me.lblIp)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cbxRGB)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(384, 380)
        Me.MinimumSize = New System.Drawing.Size(384, 380)
        Me.Name = "Main"
        Me.Text = "Pandoras Box CITP Desktop Streamer"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numRefresh, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents TimerUDPUpdate As System.Windows.Forms.Timer
    Friend WithEvents lblIp As System.Windows.Forms.Label
    Friend WithEvents txtX As System.Windows.Forms.TextBox
    Friend WithEvents txtY As System.Windows.Forms.TextBox
    Friend WithEvents txtW As System.Windows.Forms.TextBox
    Friend WithEvents txtH As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents btnSet As System.Windows.Forms.Button
    Friend WithEvents btnApply As System.Windows.Forms.Button
    Friend WithEvents TimerOUT As System.Windows.Forms.Timer
    Friend WithEvents numRefresh As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btnHelp As System.Windows.Forms.Button
    Friend WithEvents cbxRGB As System.Windows.Forms.CheckBox
    Friend WithEvents cbxFlipHor As System.Windows.Forms.CheckBox
    Friend WithEvents cbxFlipVert As System.Windows.Forms.CheckBox
    Friend WithEvents lblPort As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents cmbMode As System.Windows.Forms.ComboBox
    Friend WithEvents cbxResize As System.Windows.Forms.CheckBox
    Friend WithEvents tRefresh As System.Windows.Forms.Timer
    Friend WithEvents cbxForceStream As System.Windows.Forms.CheckBox
    Friend WithEvents RB10 As System.Windows.Forms.RadioButton
    Friend WithEvents RB11 As System.Windows.Forms.RadioButton
    Friend WithEvents cmbAdapter As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label

End Class
