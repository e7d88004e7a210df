<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormaBackup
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormaBackup))
        Me.slika = New System.Windows.Forms.PictureBox()
        Me.lbOpis = New System.Windows.Forms.Label()
        Me.LinkLabel1 = New System.Windows.Forms.LinkLabel()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.BackgroundWorkerRestore = New System.ComponentModel.BackgroundWorker()
        Me.BackgroundWorkerBackup = New System.ComponentModel.BackgroundWorker()
        Me.BackgroundWorkerSeljenjeRestore = New System.ComponentModel.BackgroundWorker()
        Me.BackgroundWorkerSeljenjeBackup = New System.ComponentModel.BackgroundWorker()
        Me.timerCekanjeFakturiranje = New System.Windows.Forms.Timer(Me.components)
        CType(Me.slika, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'slika
        '
        Me.slika.Image = My.Resources.Resources.backup
        Me.slika.Location = New System.Drawing.Point(36, 52)
        Me.slika.Name = "slika"
        Me.slika.Size = New System.Drawing.Size(120, 100)
        Me.slika.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.slika.TabIndex = 2
        Me.slika.TabStop = False
        '
        'lbOpis
        '
        Me.lbOpis.BackColor = System.Drawing.Color.Transparent
        Me.lbOpis.Font = New System.Drawing.Font("Tahoma", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lbOpis.ForeColor = System.Drawing.Color.DimGray
        Me.lbOpis.Location = New System.Drawing.Point(69, 5)
        Me.lbOpis.Name = "lbOpis"
        Me.lbOpis.Size = New System.Drawing.Size(139, 31)
        Me.lbOpis.TabIndex = 3
        '
        'LinkLabel1
        '
        Me.LinkLabel1.AutoSize = True
        Me.LinkLabel1.Location = New System.Drawing.Point(157, 139)
        Me.LinkLabel1.Name = "LinkLabel1"
        Me.LinkLabel1.Size = New System.Drawing.Size(50, 13)
        Me.LinkLabel1.TabIndex = 4
        Me.LinkLabel1.TabStop = True
        Me.LinkLabel1.Text = "ZATVORI"
        Me.LinkLabel1.Visible = False
        '
        'Timer1
        '
        Me.Timer1.Interval = 5000
        '
        'BackgroundWorkerRestore
        '
        '
        'BackgroundWorkerBackup
        '
        '
        'BackgroundWorkerSeljenjeRestore
        '
        '
        'BackgroundWorkerSeljenjeBackup
        '
        '
        'timerCekanjeFakturiranje
        '
        Me.timerCekanjeFakturiranje.Interval = 5000
        '
        'FormaBackup
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.BackgroundImage = CType(resources.GetObject("$this.BackgroundImage"), System.Drawing.Image)
        Me.ClientSize = New System.Drawing.Size(212, 158)
        Me.ControlBox = False
        Me.Controls.Add(Me.LinkLabel1)
        Me.Controls.Add(Me.lbOpis)
        Me.Controls.Add(Me.slika)
        Me.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormaBackup"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.TopMost = True
        CType(Me.slika, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents slika As System.Windows.Forms.PictureBox
    Friend WithEvents lbOpis As System.Windows.Forms.Label
    Friend WithEvents LinkLabel1 As System.Windows.Forms.LinkLabel
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents BackgroundWorkerRestore As System.ComponentModel.BackgroundWorker
    Friend WithEvents BackgroundWorkerBackup As System.ComponentModel.BackgroundWorker
    Friend WithEvents BackgroundWorkerSeljenjeRestore As System.ComponentModel.BackgroundWorker
    Friend WithEvents BackgroundWorkerSeljenjeBackup As System.ComponentModel.BackgroundWorker
    Friend WithEvents timerCekanjeFakturiranje As Timer
End Class
