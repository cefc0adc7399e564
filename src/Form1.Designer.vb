<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.fwLoadButton = New System.Windows.Forms.Button()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.FW_FileName_TexBox = New System.Windows.Forms.TextBox()
        Me.FW_FileName_Label = New System.Windows.Forms.Label()
        Me.FW_Browse_Button = New System.Windows.Forms.Button()
        Me.SerialPort1 = New System.IO.Ports.SerialPort(Me.components)
        Me.ComboBox1 = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.SerialRXTextBox = New System.Windows.Forms.TextBox()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.BackgroundWorkerFWLoad = New System.ComponentModel.BackgroundWorker()
        Me.Lbl_Status = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.TXsel_CheckBox = New System.Windows.Forms.CheckBox()
        Me.RXsel_CheckBox = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'fwLoadButton
        '
        Me.fwLoadButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fwLoadButton.Location = New System.Drawing.Point(12, 124)
        Me.fwLoadButton.Name = "fwLoadButton"
        Me.fwLoadButton.Size = New System.Drawing.Size(400, 40)
        Me.fwLoadButton.TabIndex = 0
        Me.fwLoadButton.Text = "Start Firmware Load "
        Me.fwLoadButton.UseVisualStyleBackColor = True
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        Me.OpenFileDialog1.Filter = "Binary Files |*.bin"
        '
        'FW_FileName_TexBox
        '
        Me.FW_FileName_TexBox.BackColor = System.Drawing.SystemColors.Window
        Me.FW_FileName_TexBox.Enabled = False
        Me.FW_FileName_TexBox.Location = New System.Drawing.Point(12, 85)
        Me.FW_FileName_TexBox.Name = "FW_FileName_TexBox"
        Me.FW_FileName_TexBox.ReadOnly = True
        Me.FW_FileName_TexBox.Size = New System.Drawing.Size(344, 20)
        Me.FW_FileName_TexBox.TabIndex = 1
        '
        'FW_FileName_Label
        '
        Me.FW_FileName_Label.AutoSize = True
        Me.FW_FileName_Label.ForeColor = System.Drawing.Color.White
        Me.FW_FileName_Label.Location = New System.Drawing.Point(12, 69)
        Me.FW_FileName_Label.Name = "FW_FileName_Label"
        Me.FW_FileName_Label.Size = New System.Drawing.Size(152, 13)
        Me.FW_FileName_Label.TabIndex = 2
        Me.FW_FileName_Label.Text = "Firmware File Select Path (.bin)"
        '
        'FW_Browse_Button
        '
        Me.FW_Browse_Button.Location = New System.Drawing.Point(362, 85)
        Me.FW_Browse_Button.Name = "FW_Browse_Button"
        Me.FW_Browse_Button.Size = New System.Drawing.Size(50, 20)
        Me.FW_Browse_Button.TabIndex = 3
        Me.FW_Browse_Button.Text = "Browse"
        Me.FW_Browse_Button.UseVisualStyleBackColor = True
        '
        'SerialPort1
        '
        Me.SerialPort1.BaudRate = 115200
        Me.SerialPort1.Handshake = System.IO.Ports.Handshake.XOnXOff
        '
        'ComboBox1
        '
        Me.ComboBox1.FormattingEnabled = True
        Me.ComboBox1.Location = New System.Drawing.Point(12, 25)
        Me.ComboBox1.Name = "ComboBox1"
        Me.ComboBox1.Size = New System.Drawing.Size(100, 21)
        Me.ComboBox1.TabIndex = 5
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.ForeColor = System.Drawing.Color.White
        Me.Label1.Location = New System.Drawing.Point(12, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(89, 13)
        Me.Label1.TabIndex = 6
        Me.Label1.Text = "Select COM Port:"
        '
        'SerialRXTextBox
        '
        Me.SerialRXTextBox.BackColor = System.Drawing.SystemColors.Window
        Me.SerialRXTextBox.Font = New System.Drawing.Font("Consolas", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SerialRXTextBox.Location = New System.Drawing.Point(12, 265)
        Me.SerialRXTextBox.Multiline = True
        Me.SerialRXTextBox.Name = "SerialRXTextBox"
        Me.SerialRXTextBox.ReadOnly = True
        Me.SerialRXTextBox.Size = New System.Drawing.Size(400, 184)
        Me.SerialRXTextBox.TabIndex = 10
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(12, 199)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(400, 20)
        Me.ProgressBar1.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.ProgressBar1.TabIndex = 12
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.ForeColor = System.Drawing.Color.White
        Me.Label2.Location = New System.Drawing.Point(12, 183)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(98, 13)
        Me.Label2.TabIndex = 13
        Me.Label2.Text = "Send File Progress:"
        '
        'BackgroundWorkerFWLoad
        '
        Me.BackgroundWorkerFWLoad.WorkerReportsProgress = True
        Me.BackgroundWorkerFWLoad.WorkerSupportsCancellation = True
        '
        'Lbl_Status
        '
        Me.Lbl_Status.AutoSize = True
        Me.Lbl_Status.ForeColor = System.Drawing.Color.White
        Me.Lbl_Status.Location = New System.Drawing.Point(113, 183)
        Me.Lbl_Status.Name = "Lbl_Status"
        Me.Lbl_Status.Size = New System.Drawing.Size(22, 13)
        Me.Lbl_Status.TabIndex = 14
        Me.Lbl_Status.Text = "NA"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.ForeColor = System.Drawing.Color.White
        Me.Label3.Location = New System.Drawing.Point(9, 249)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(91, 13)
        Me.Label3.TabIndex = 15
        Me.Label3.Text = "Status Messages:"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Arial", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.ForeColor = System.Drawing.Color.White
        Me.Label4.Location = New System.Drawing.Point(248, 19)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(177, 27)
        Me.Label4.TabIndex = 16
        Me.Label4.Text = "MōVI Controller"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.ForeColor = System.Drawing.Color.White
        Me.Label5.Location = New System.Drawing.Point(252, 44)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(159, 15)
        Me.Label5.TabIndex = 17
        Me.Label5.Text = "Firmware Updater Tool V1.0"
        '
        'TXsel_CheckBox
        '
        Me.TXsel_CheckBox.AutoSize = True
        Me.TXsel_CheckBox.Checked = True
        Me.TXsel_CheckBox.CheckState = System.Windows.Forms.CheckState.Checked
        Me.TXsel_CheckBox.ForeColor = System.Drawing.Color.White
        Me.TXsel_CheckBox.Location = New System.Drawing.Point(137, 19)
        Me.TXsel_CheckBox.Name = "TXsel_CheckBox"
        Me.TXsel_CheckBox.Size = New System.Drawing.Size(78, 17)
        Me.TXsel_CheckBox.TabIndex = 18
        Me.TXsel_CheckBox.Text = "Transmitter"
        Me.TXsel_CheckBox.UseVisualStyleBackColor = True
        Me.TXsel_CheckBox.Visible = False
        '
        'RXsel_CheckBox
        '
        Me.RXsel_CheckBox.AutoSize = True
        Me.RXsel_CheckBox.ForeColor = System.Drawing.Color.White
        Me.RXsel_CheckBox.Location = New System.Drawing.Point(137, 42)
        Me.RXsel_CheckBox.Name = "RXsel_CheckBox"
        Me.RXsel_CheckBox.Size = New System.Drawing.Size(69, 17)
        Me.RXsel_CheckBox.TabIndex = 19
        Me.RXsel_CheckBox.Text = "Receiver"
        Me.RXsel_CheckBox.UseVisualStyleBackColor = True
        Me.RXsel_CheckBox.Visible = False
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(425, 462)
        Me.Controls.Add(Me.RXsel_CheckBox)
        Me.Controls.Add(Me.TXsel_CheckBox)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Lbl_Status)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.SerialRXTextBox)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.ComboBox1)
        Me.Controls.Add(Me.FW_Browse_Button)
        Me.Controls.Add(Me.FW_FileName_Label)
        Me.Controls.Add(Me.FW_FileName_TexBox)
        Me.Controls.Add(Me.fwLoadButton)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(441, 500)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(441, 500)
        Me.Name = "Form1"
        Me.Text = "Priletor MōVI Controller Firmware Updater"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents fwLoadButton As System.Windows.Forms.Button
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents FW_FileName_TexBox As System.Windows.Forms.TextBox
    Friend WithEvents FW_FileName_Label As System.Windows.Forms.Label
    Friend WithEvents FW_Browse_Button As System.Windows.Forms.Button
    Friend WithEvents SerialPort1 As System.IO.Ports.SerialPort
    Friend WithEvents ComboBox1 As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents SerialRXTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents BackgroundWorkerFWLoad As System.ComponentModel.BackgroundWorker
    Friend WithEvents Lbl_Status As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents TXsel_CheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents RXsel_CheckBox As System.Windows.Forms.CheckBox

End Class
