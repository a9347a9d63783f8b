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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.pgb_bar1 = New System.Windows.Forms.ProgressBar()
        Me.btn_Update = New System.Windows.Forms.Button()
        Me.txt_lbl = New System.Windows.Forms.Label()
        Me.txt_lblm = New System.Windows.Forms.Label()
        Me.txt_lblo = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'pgb_bar1
        '
        Me.pgb_bar1.Location = New System.Drawing.Point(15, 51)
        Me.pgb_bar1.Name = "pgb_bar1"
        Me.pgb_bar1.Size = New System.Drawing.Size(259, 23)
        Me.pgb_bar1.TabIndex = 0
        '
        'btn_Update
        '
        Me.btn_Update.Location = New System.Drawing.Point(15, 80)
        Me.btn_Update.Name = "btn_Update"
        Me.btn_Update.Size = New System.Drawing.Size(259, 32)
        Me.btn_Update.TabIndex = 1
        Me.btn_Update.Text = "Flash-Update starten"
        Me.btn_Update.UseVisualStyleBackColor = True
        '
        'txt_lbl
        '
        Me.txt_lbl.AutoSize = True
        Me.txt_lbl.Location = New System.Drawing.Point(12, 35)
        Me.txt_lbl.Name = "txt_lbl"
        Me.txt_lbl.Size = New System.Drawing.Size(129, 13)
        Me.txt_lbl.TabIndex = 2
        Me.txt_lbl.Text = "Bereit zur Update-Prüfung"
        '
        'txt_lblm
        '
        Me.txt_lblm.AutoSize = True
        Me.txt_lblm.Location = New System.Drawing.Point(12, 22)
        Me.txt_lblm.Name = "txt_lblm"
        Me.txt_lblm.Size = New System.Drawing.Size(0, 13)
        Me.txt_lblm.TabIndex = 3
        '
        'txt_lblo
        '
        Me.txt_lblo.AutoSize = True
        Me.txt_lblo.Location = New System.Drawing.Point(12, 9)
        Me.txt_lblo.Name = "txt_lblo"
        Me.txt_lblo.Size = New System.Drawing.Size(0, 13)
        Me.txt_lblo.TabIndex = 4
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(284, 122)
        Me.Controls.Add(Me.txt_lblo)
        Me.Controls.Add(Me.txt_lblm)
        Me.Controls.Add(Me.txt_lbl)
        Me.Controls.Add(Me.btn_Update)
        Me.Controls.Add(Me.pgb_bar1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "Form1"
        Me.Text = "BRITETRO: PelneVex"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents pgb_bar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents btn_Update As System.Windows.Forms.Button
    Friend WithEvents txt_lbl As System.Windows.Forms.Label
    Friend WithEvents txt_lblm As System.Windows.Forms.Label
    Friend WithEvents txt_lblo As System.Windows.Forms.Label

End Class
