<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Project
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
        Me.FormUpdateTimer = New System.Windows.Forms.Timer(Me.components)
        Me.ReadWriteThread = New System.ComponentModel.BackgroundWorker()
        Me.USBUpdateTimer = New System.Windows.Forms.Timer(Me.components)
        Me.GroupBoxDeviceInformation = New System.Windows.Forms.GroupBox()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.LabelSerial = New System.Windows.Forms.Label()
        Me.LabelProduct = New System.Windows.Forms.Label()
        Me.LabelManufacturer = New System.Windows.Forms.Label()
        Me.LabelVersion = New System.Windows.Forms.Label()
        Me.LabelOutputDataLength = New System.Windows.Forms.Label()
        Me.LabelInputDataLength = New System.Windows.Forms.Label()
        Me.LabelStatus = New System.Windows.Forms.Label()
        Me.GroupBoxUSBCommunication = New System.Windows.Forms.GroupBox()
        Me.RadioButton4 = New System.Windows.Forms.RadioButton()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.NumericUpDown1 = New System.Windows.Forms.NumericUpDown()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.RadioButton3 = New System.Windows.Forms.RadioButton()
        Me.RadioButton2 = New System.Windows.Forms.RadioButton()
        Me.RadioButton1 = New System.Windows.Forms.RadioButton()
        Me.GroupBoxDeviceInformation.SuspendLayout()
        Me.GroupBoxUSBCommunication.SuspendLayout()
        CType(Me.NumericUpDown1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'FormUpdateTimer
        '
        Me.FormUpdateTimer.Enabled = True
        Me.FormUpdateTimer.Interval = 10
        '
        'ReadWriteThread
        '
        Me.ReadWriteThread.WorkerReportsProgress = True
        '
        'GroupBoxDeviceInformation
        '
        Me.GroupBoxDeviceInformation.Controls.Add(Me.Button1)
        Me.GroupBoxDeviceInformation.Controls.Add(Me.LabelSerial)
        Me.GroupBoxDeviceInformation.Controls.Add(Me.LabelProduct)
        Me.GroupBoxDeviceInformation.Controls.Add(Me.LabelManufacturer)
        Me.GroupBoxDeviceInformation.Controls.Add(Me.LabelVersion)
        Me.GroupBoxDeviceInformation.Controls.Add(Me.LabelOutputDataLength)
        Me.GroupBoxDeviceInformation.Controls.Add(Me.LabelInputDataLength)
        Me.GroupBoxDeviceInformation.Controls.Add(Me.LabelStatus)
        Me.GroupBoxDeviceInformation.Location = New System.Drawing.Point(12, 12)
        Me.GroupBoxDeviceInformation.Name = "GroupBoxDeviceInformation"
        Me.GroupBoxDeviceInformation.Size = New System.Drawing.Size(332, 110)
        Me.GroupBoxDeviceInformation.TabIndex = 35
        Me.GroupBoxDeviceInformation.TabStop = False
        Me.GroupBoxDeviceInformation.Text = "Device Information"
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(226, 16)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(100, 25)
        Me.Button1.TabIndex = 30
        Me.Button1.Text = "Enter Bootloader"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'LabelSerial
        '
        Me.LabelSerial.AutoSize = True
        Me.LabelSerial.Location = New System.Drawing.Point(6, 94)
        Me.LabelSerial.Name = "LabelSerial"
        Me.LabelSerial.Size = New System.Drawing.Size(59, 13)
        Me.LabelSerial.TabIndex = 6
        Me.LabelSerial.Text = "Serial: N/A"
        '
        'LabelProduct
        '
        Me.LabelProduct.AutoSize = True
        Me.LabelProduct.Location = New System.Drawing.Point(6, 81)
        Me.LabelProduct.Name = "LabelProduct"
        Me.LabelProduct.Size = New System.Drawing.Size(70, 13)
        Me.LabelProduct.TabIndex = 5
        Me.LabelProduct.Text = "Product: N/A"
        '
        'LabelManufacturer
        '
        Me.LabelManufacturer.AutoSize = True
        Me.LabelManufacturer.Location = New System.Drawing.Point(6, 68)
        Me.LabelManufacturer.Name = "LabelManufacturer"
        Me.LabelManufacturer.Size = New System.Drawing.Size(96, 13)
        Me.LabelManufacturer.TabIndex = 4
        Me.LabelManufacturer.Text = "Manufacturer: N/A"
        '
        'LabelVersion
        '
        Me.LabelVersion.AutoSize = True
        Me.LabelVersion.Location = New System.Drawing.Point(6, 55)
        Me.LabelVersion.Name = "LabelVersion"
        Me.LabelVersion.Size = New System.Drawing.Size(68, 13)
        Me.LabelVersion.TabIndex = 3
        Me.LabelVersion.Text = "Version: N/A"
        '
        'LabelOutputDataLength
        '
        Me.LabelOutputDataLength.AutoSize = True
        Me.LabelOutputDataLength.Location = New System.Drawing.Point(6, 42)
        Me.LabelOutputDataLength.Name = "LabelOutputDataLength"
        Me.LabelOutputDataLength.Size = New System.Drawing.Size(127, 13)
        Me.LabelOutputDataLength.TabIndex = 2
        Me.LabelOutputDataLength.Text = "Output Data Length: N/A"
        '
        'LabelInputDataLength
        '
        Me.LabelInputDataLength.AutoSize = True
        Me.LabelInputDataLength.Location = New System.Drawing.Point(6, 29)
        Me.LabelInputDataLength.Name = "LabelInputDataLength"
        Me.LabelInputDataLength.Size = New System.Drawing.Size(119, 13)
        Me.LabelInputDataLength.TabIndex = 1
        Me.LabelInputDataLength.Text = "Input Data Length: N/A"
        '
        'LabelStatus
        '
        Me.LabelStatus.AutoSize = True
        Me.LabelStatus.Location = New System.Drawing.Point(6, 16)
        Me.LabelStatus.Name = "LabelStatus"
        Me.LabelStatus.Size = New System.Drawing.Size(109, 13)
        Me.LabelStatus.TabIndex = 0
        Me.LabelStatus.Text = "Status: Disconnected"
        '
        'GroupBoxUSBCommunication
        '
        Me.GroupBoxUSBCommunication.Controls.Add(Me.RadioButton4)
        Me.GroupBoxUSBCommunication.Controls.Add(Me.Button2)
        Me.GroupBoxUSBCommunication.Controls.Add(Me.NumericUpDown1)
        Me.GroupBoxUSBCommunication.Controls.Add(Me.Label6)
        Me.GroupBoxUSBCommunication.Controls.Add(Me.RadioButton3)
        Me.GroupBoxUSBCommunication.Controls.Add(Me.RadioButton2)
        Me.GroupBoxUSBCommunication.Controls.Add(Me.RadioButton1)
        Me.GroupBoxUSBCommunication.Location = New System.Drawing.Point(12, 128)
        Me.GroupBoxUSBCommunication.Name = "GroupBoxUSBCommunication"
        Me.GroupBoxUSBCommunication.Size = New System.Drawing.Size(332, 112)
        Me.GroupBoxUSBCommunication.TabIndex = 36
        Me.GroupBoxUSBCommunication.TabStop = False
        Me.GroupBoxUSBCommunication.Text = "USB Communication Method"
        '
        'RadioButton4
        '
        Me.RadioButton4.AutoSize = True
        Me.RadioButton4.Location = New System.Drawing.Point(6, 42)
        Me.RadioButton4.Name = "RadioButton4"
        Me.RadioButton4.Size = New System.Drawing.Size(78, 17)
        Me.RadioButton4.TabIndex = 36
        Me.RadioButton4.Text = "Continuous"
        Me.RadioButton4.UseVisualStyleBackColor = True
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(201, 60)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(125, 23)
        Me.Button2.TabIndex = 35
        Me.Button2.Text = "Send Data\Update"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'NumericUpDown1
        '
        Me.NumericUpDown1.Location = New System.Drawing.Point(276, 86)
        Me.NumericUpDown1.Maximum = New Decimal(New Integer() {88888, 0, 0, 0})
        Me.NumericUpDown1.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.NumericUpDown1.Name = "NumericUpDown1"
        Me.NumericUpDown1.Size = New System.Drawing.Size(50, 20)
        Me.NumericUpDown1.TabIndex = 34
        Me.NumericUpDown1.Value = New Decimal(New Integer() {100, 0, 0, 0})
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(170, 88)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(100, 13)
        Me.Label6.TabIndex = 33
        Me.Label6.Text = "USB Poll Time (ms):"
        '
        'RadioButton3
        '
        Me.RadioButton3.AutoSize = True
        Me.RadioButton3.Checked = True
        Me.RadioButton3.Location = New System.Drawing.Point(6, 86)
        Me.RadioButton3.Name = "RadioButton3"
        Me.RadioButton3.Size = New System.Drawing.Size(60, 17)
        Me.RadioButton3.TabIndex = 2
        Me.RadioButton3.TabStop = True
        Me.RadioButton3.Text = "Interval"
        Me.RadioButton3.UseVisualStyleBackColor = True
        '
        'RadioButton2
        '
        Me.RadioButton2.AutoSize = True
        Me.RadioButton2.Location = New System.Drawing.Point(6, 63)
        Me.RadioButton2.Name = "RadioButton2"
        Me.RadioButton2.Size = New System.Drawing.Size(60, 17)
        Me.RadioButton2.TabIndex = 1
        Me.RadioButton2.Text = "Manual"
        Me.RadioButton2.UseVisualStyleBackColor = True
        '
        'RadioButton1
        '
        Me.RadioButton1.AutoSize = True
        Me.RadioButton1.Location = New System.Drawing.Point(6, 19)
        Me.RadioButton1.Name = "RadioButton1"
        Me.RadioButton1.Size = New System.Drawing.Size(66, 17)
        Me.RadioButton1.TabIndex = 0
        Me.RadioButton1.Text = "Disabled"
        Me.RadioButton1.UseVisualStyleBackColor = True
        '
        'Project
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(356, 252)
        Me.Controls.Add(Me.GroupBoxUSBCommunication)
        Me.Controls.Add(Me.GroupBoxDeviceInformation)
        Me.Name = "Project"
        Me.Text = "Project"
        Me.GroupBoxDeviceInformation.ResumeLayout(False)
        Me.GroupBoxDeviceInformation.PerformLayout()
        Me.GroupBoxUSBCommunication.ResumeLayout(False)
        Me.GroupBoxUSBCommunication.PerformLayout()
        CType(Me.NumericUpDown1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents FormUpdateTimer As System.Windows.Forms.Timer
    Private WithEvents ReadWriteThread As System.ComponentModel.BackgroundWorker
    Friend WithEvents USBUpdateTimer As System.Windows.Forms.Timer
    Friend WithEvents GroupBoxDeviceInformation As System.Windows.Forms.GroupBox
    Friend WithEvents LabelSerial As System.Windows.Forms.Label
    Friend WithEvents LabelProduct As System.Windows.Forms.Label
    Friend WithEvents LabelManufacturer As System.Windows.Forms.Label
    Friend WithEvents LabelVersion As System.Windows.Forms.Label
    Friend WithEvents LabelOutputDataLength As System.Windows.Forms.Label
    Friend WithEvents LabelInputDataLength As System.Windows.Forms.Label
    Friend WithEvents LabelStatus As System.Windows.Forms.Label
    Friend WithEvents GroupBoxUSBCommunication As System.Windows.Forms.GroupBox
    Friend WithEvents RadioButton3 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton2 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton1 As System.Windows.Forms.RadioButton
    Friend WithEvents NumericUpDown1 As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents RadioButton4 As System.Windows.Forms.RadioButton
    Friend WithEvents Button1 As System.Windows.Forms.Button

End Class
