Partial Class MainForm
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents btnExecute As System.Windows.Forms.Button
    Friend WithEvents statusBar As System.Windows.Forms.StatusBar
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainForm))

        Me.btnExecute = New System.Windows.Forms.Button

        Me.statusBar = New System.Windows.Forms.StatusBar

        Me.btnClose = New System.Windows.Forms.Button

        Me.PictureBox1 = New System.Windows.Forms.PictureBox

        Me.Label1 = New System.Windows.Forms.Label

        Me.Label2 = New System.Windows.Forms.Label

        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()

        Me.SuspendLayout()

        'btnExecute
        '

        Me.btnExecute.Location = New System.Drawing.Point(143, 145)

        Me.btnExecute.Name = "btnExecute"

        Me.btnExecute.Size = New System.Drawing.Size(120, 23)

        Me.btnExecute.TabIndex = 2

        Me.btnExecute.Text = "Apply Update"

        'statusBar
        '

        Me.statusBar.Location = New System.Drawing.Point(0, 206)

        Me.statusBar.Name = "statusBar"

        Me.statusBar.Size = New System.Drawing.Size(407, 32)

        Me.statusBar.SizingGrip = False

        Me.statusBar.TabIndex = 3

        'btnClose
        '

        Me.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel

        Me.btnClose.Location = New System.Drawing.Point(143, 173)

        Me.btnClose.Name = "btnClose"

        Me.btnClose.Size = New System.Drawing.Size(120, 23)

        Me.btnClose.TabIndex = 5

        Me.btnClose.Text = "Close"

        'PictureBox1
        '

        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)

        Me.PictureBox1.Location = New System.Drawing.Point(158, 12)

        Me.PictureBox1.Name = "PictureBox1"

        Me.PictureBox1.Size = New System.Drawing.Size(60, 50)

        Me.PictureBox1.TabIndex = 6

        Me.PictureBox1.TabStop = False

        'Label1
        '

        Me.Label1.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))

        Me.Label1.ForeColor = System.Drawing.Color.Navy

        Me.Label1.Location = New System.Drawing.Point(53, 65)

        Me.Label1.Name = "Label1"

        Me.Label1.Size = New System.Drawing.Size(282, 32)

        Me.Label1.TabIndex = 7

        Me.Label1.Text = "Switched-On Home Edition 2010 Course Update"

        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter

        'Label2
        '

        Me.Label2.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))

        Me.Label2.ForeColor = System.Drawing.Color.Navy

        Me.Label2.Location = New System.Drawing.Point(47, 90)

        Me.Label2.Name = "Label2"

        Me.Label2.Size = New System.Drawing.Size(312, 48)

        Me.Label2.TabIndex = 8

        Me.Label2.Text = "This update patches English I"

        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter

        'MainForm
        '

        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)

        Me.CancelButton = Me.btnClose

        Me.ClientSize = New System.Drawing.Size(407, 238)

        Me.Controls.Add(Me.Label2)

        Me.Controls.Add(Me.Label1)

        Me.Controls.Add(Me.PictureBox1)

        Me.Controls.Add(Me.btnClose)

        Me.Controls.Add(Me.statusBar)

        Me.Controls.Add(Me.btnExecute)

        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle

        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)

        Me.MaximizeBox = False

        Me.Name = "MainForm"

        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen

        Me.Text = "SOS 2010 Course Update"

        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()

        Me.ResumeLayout(False)

    End Sub

End Class
