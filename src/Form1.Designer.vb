<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.BUTRead = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.TBStartAdd = New System.Windows.Forms.TextBox()
        Me.TBLength = New System.Windows.Forms.TextBox()
        Me.SerialPort1 = New System.IO.Ports.SerialPort(Me.components)
        Me.BUTSetFile = New System.Windows.Forms.Button()
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.TBFilename = New System.Windows.Forms.TextBox()
        Me.CBCommport = New System.Windows.Forms.ComboBox()
        Me.BUTWrite = New System.Windows.Forms.Button()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'BUTRead
        '
        Me.BUTRead.Location = New System.Drawing.Point(48, 174)
        Me.BUTRead.Name = "BUTRead"
        Me.BUTRead.Size = New System.Drawing.Size(75, 23)
        Me.BUTRead.TabIndex = 0
        Me.BUTRead.Text = "Read"
        Me.BUTRead.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(13, 26)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(98, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Start Address (Hex)"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 52)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(68, 13)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Length (Hex)"
        '
        'TBStartAdd
        '
        Me.TBStartAdd.Location = New System.Drawing.Point(117, 23)
        Me.TBStartAdd.Name = "TBStartAdd"
        Me.TBStartAdd.Size = New System.Drawing.Size(100, 20)
        Me.TBStartAdd.TabIndex = 3
        '
        'TBLength
        '
        Me.TBLength.Location = New System.Drawing.Point(117, 52)
        Me.TBLength.Name = "TBLength"
        Me.TBLength.Size = New System.Drawing.Size(100, 20)
        Me.TBLength.TabIndex = 4
        '
        'SerialPort1
        '
        Me.SerialPort1.BaudRate = 921600
        Me.SerialPort1.Handshake = System.IO.Ports.Handshake.RequestToSend
        Me.SerialPort1.PortName = "COM3"
        Me.SerialPort1.ReadTimeout = 1000
        Me.SerialPort1.RtsEnable = True
        '
        'BUTSetFile
        '
        Me.BUTSetFile.Location = New System.Drawing.Point(12, 89)
        Me.BUTSetFile.Name = "BUTSetFile"
        Me.BUTSetFile.Size = New System.Drawing.Size(75, 23)
        Me.BUTSetFile.TabIndex = 5
        Me.BUTSetFile.Text = "Select File"
        Me.BUTSetFile.UseVisualStyleBackColor = True
        '
        'SaveFileDialog1
        '
        Me.SaveFileDialog1.DefaultExt = "bin"
        Me.SaveFileDialog1.OverwritePrompt = False
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(4, 147)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(50, 13)
        Me.Label3.TabIndex = 7
        Me.Label3.Text = "Com Port"
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(7, 212)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(274, 23)
        Me.ProgressBar1.TabIndex = 8
        Me.ProgressBar1.Visible = False
        '
        'TBFilename
        '
        Me.TBFilename.Location = New System.Drawing.Point(93, 89)
        Me.TBFilename.Name = "TBFilename"
        Me.TBFilename.Size = New System.Drawing.Size(179, 20)
        Me.TBFilename.TabIndex = 9
        '
        'CBCommport
        '
        Me.CBCommport.FormattingEnabled = True
        Me.CBCommport.Location = New System.Drawing.Point(93, 139)
        Me.CBCommport.Name = "CBCommport"
        Me.CBCommport.Size = New System.Drawing.Size(121, 21)
        Me.CBCommport.TabIndex = 10
        '
        'BUTWrite
        '
        Me.BUTWrite.Location = New System.Drawing.Point(161, 174)
        Me.BUTWrite.Name = "BUTWrite"
        Me.BUTWrite.Size = New System.Drawing.Size(75, 23)
        Me.BUTWrite.TabIndex = 11
        Me.BUTWrite.Text = "Write"
        Me.BUTWrite.UseVisualStyleBackColor = True
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(197, 113)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(75, 23)
        Me.Button1.TabIndex = 6
        Me.Button1.Text = "Read Model"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(284, 249)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.BUTWrite)
        Me.Controls.Add(Me.CBCommport)
        Me.Controls.Add(Me.TBFilename)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.BUTSetFile)
        Me.Controls.Add(Me.TBLength)
        Me.Controls.Add(Me.TBStartAdd)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.BUTRead)
        Me.Name = "Form1"
        Me.Text = "AT Flash Utility"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents BUTRead As Button
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents TBStartAdd As TextBox
    Friend WithEvents TBLength As TextBox
    Friend WithEvents SerialPort1 As IO.Ports.SerialPort
    Friend WithEvents BUTSetFile As Button
    Friend WithEvents SaveFileDialog1 As SaveFileDialog
    Friend WithEvents Label3 As Label
    Friend WithEvents ProgressBar1 As ProgressBar
    Friend WithEvents TBFilename As TextBox
    Friend WithEvents CBCommport As ComboBox
    Friend WithEvents BUTWrite As Button
    Friend WithEvents Button1 As Button
End Class
