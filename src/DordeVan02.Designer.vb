<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DordeVan02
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DordeVan02))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.TextBox8 = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.TextBox7 = New System.Windows.Forms.TextBox()
        Me.TextBox5 = New System.Windows.Forms.TextBox()
        Me.TextBox4 = New System.Windows.Forms.TextBox()
        Me.TextBox3 = New System.Windows.Forms.TextBox()
        Me.TextBox2 = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.TextBox6 = New System.Windows.Forms.TextBox()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Barra2 = New System.Windows.Forms.ProgressBar()
        Me.rbTAGCODE = New System.Windows.Forms.RadioButton()
        Me.rbPINCODE = New System.Windows.Forms.RadioButton()
        Me.lvwClientes = New System.Windows.Forms.ListView()
        Me.cmdExportar = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'ToolTip1
        '
        Me.ToolTip1.IsBalloon = True
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "*.*"
        Me.OpenFileDialog1.RestoreDirectory = True
        '
        'TextBox8
        '
        Me.TextBox8.Location = New System.Drawing.Point(231, 144)
        Me.TextBox8.Name = "TextBox8"
        Me.TextBox8.Size = New System.Drawing.Size(241, 20)
        Me.TextBox8.TabIndex = 65
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(71, 147)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(154, 13)
        Me.Label6.TabIndex = 74
        Me.Label6.Text = "Nombre de archivo de backup:"
        '
        'TextBox7
        '
        Me.TextBox7.Location = New System.Drawing.Point(451, 79)
        Me.TextBox7.MaxLength = 4
        Me.TextBox7.Name = "TextBox7"
        Me.TextBox7.Size = New System.Drawing.Size(55, 20)
        Me.TextBox7.TabIndex = 64
        Me.TextBox7.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'TextBox5
        '
        Me.TextBox5.Location = New System.Drawing.Point(358, 53)
        Me.TextBox5.Name = "TextBox5"
        Me.TextBox5.Size = New System.Drawing.Size(55, 20)
        Me.TextBox5.TabIndex = 62
        Me.TextBox5.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'TextBox4
        '
        Me.TextBox4.Location = New System.Drawing.Point(248, 53)
        Me.TextBox4.Name = "TextBox4"
        Me.TextBox4.Size = New System.Drawing.Size(38, 20)
        Me.TextBox4.TabIndex = 61
        Me.TextBox4.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'TextBox3
        '
        Me.TextBox3.Location = New System.Drawing.Point(204, 53)
        Me.TextBox3.Name = "TextBox3"
        Me.TextBox3.Size = New System.Drawing.Size(38, 20)
        Me.TextBox3.TabIndex = 60
        Me.TextBox3.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'TextBox2
        '
        Me.TextBox2.Location = New System.Drawing.Point(160, 53)
        Me.TextBox2.Name = "TextBox2"
        Me.TextBox2.Size = New System.Drawing.Size(38, 20)
        Me.TextBox2.TabIndex = 59
        Me.TextBox2.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(311, 56)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(41, 13)
        Me.Label5.TabIndex = 73
        Me.Label5.Text = "Puerto:"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(71, 56)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(20, 13)
        Me.Label4.TabIndex = 72
        Me.Label4.Text = "IP:"
        '
        'Button1
        '
        Me.Button1.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.Button1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button1.Location = New System.Drawing.Point(478, 143)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(28, 21)
        Me.Button1.TabIndex = 66
        Me.Button1.Text = "..."
        Me.Button1.UseVisualStyleBackColor = False
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(311, 82)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(127, 13)
        Me.Label7.TabIndex = 71
        Me.Label7.Text = "Código de comunicación:"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(71, 82)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(109, 13)
        Me.Label8.TabIndex = 70
        Me.Label8.Text = "Código de Seguridad:"
        '
        'TextBox6
        '
        Me.TextBox6.Location = New System.Drawing.Point(204, 79)
        Me.TextBox6.MaxLength = 8
        Me.TextBox6.Name = "TextBox6"
        Me.TextBox6.Size = New System.Drawing.Size(82, 20)
        Me.TextBox6.TabIndex = 63
        Me.TextBox6.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'TextBox1
        '
        Me.TextBox1.Location = New System.Drawing.Point(116, 53)
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New System.Drawing.Size(38, 20)
        Me.TextBox1.TabIndex = 58
        Me.TextBox1.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label9
        '
        Me.Label9.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.ForeColor = System.Drawing.Color.Navy
        Me.Label9.Location = New System.Drawing.Point(74, 191)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(376, 13)
        Me.Label9.TabIndex = 69
        Me.Label9.Text = "Label9"
        Me.Label9.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Barra2
        '
        Me.Barra2.Location = New System.Drawing.Point(74, 208)
        Me.Barra2.Name = "Barra2"
        Me.Barra2.Size = New System.Drawing.Size(376, 14)
        Me.Barra2.Step = 1
        Me.Barra2.TabIndex = 68
        Me.Barra2.Value = 50
        '
        'rbTAGCODE
        '
        Me.rbTAGCODE.AutoSize = True
        Me.rbTAGCODE.Checked = True
        Me.rbTAGCODE.Location = New System.Drawing.Point(204, 112)
        Me.rbTAGCODE.Name = "rbTAGCODE"
        Me.rbTAGCODE.Size = New System.Drawing.Size(80, 17)
        Me.rbTAGCODE.TabIndex = 75
        Me.rbTAGCODE.TabStop = True
        Me.rbTAGCODE.Text = "TAG CODE"
        Me.rbTAGCODE.UseVisualStyleBackColor = True
        '
        'rbPINCODE
        '
        Me.rbPINCODE.AutoSize = True
        Me.rbPINCODE.Location = New System.Drawing.Point(314, 112)
        Me.rbPINCODE.Name = "rbPINCODE"
        Me.rbPINCODE.Size = New System.Drawing.Size(76, 17)
        Me.rbPINCODE.TabIndex = 76
        Me.rbPINCODE.Text = "PIN CODE"
        Me.rbPINCODE.UseVisualStyleBackColor = True
        '
        'lvwClientes
        '
        Me.lvwClientes.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lvwClientes.HideSelection = False
        Me.lvwClientes.Location = New System.Drawing.Point(32, 252)
        Me.lvwClientes.Name = "lvwClientes"
        Me.lvwClientes.Size = New System.Drawing.Size(534, 255)
        Me.lvwClientes.TabIndex = 1004
        Me.lvwClientes.UseCompatibleStateImageBehavior = False
        Me.lvwClientes.Visible = False
        '
        'cmdExportar
        '
        Me.cmdExportar.BackColor = System.Drawing.Color.RoyalBlue
        Me.cmdExportar.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdExportar.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.cmdExportar.Image = CType(resources.GetObject("cmdExportar.Image"), System.Drawing.Image)
        Me.cmdExportar.Location = New System.Drawing.Point(478, 176)
        Me.cmdExportar.Name = "cmdExportar"
        Me.cmdExportar.Size = New System.Drawing.Size(70, 70)
        Me.cmdExportar.TabIndex = 1006
        Me.cmdExportar.UseVisualStyleBackColor = False
        '
        'DordeVan02
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Lavender
        Me.ClientSize = New System.Drawing.Size(590, 298)
        Me.Controls.Add(Me.cmdExportar)
        Me.Controls.Add(Me.lvwClientes)
        Me.Controls.Add(Me.rbPINCODE)
        Me.Controls.Add(Me.rbTAGCODE)
        Me.Controls.Add(Me.TextBox8)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.TextBox7)
        Me.Controls.Add(Me.TextBox5)
        Me.Controls.Add(Me.TextBox4)
        Me.Controls.Add(Me.TextBox3)
        Me.Controls.Add(Me.TextBox2)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.TextBox6)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.Barra2)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Name = "DordeVan02"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "ADIP User Database"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents TextBox8 As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents TextBox7 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox5 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox4 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox3 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox2 As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents TextBox6 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Barra2 As System.Windows.Forms.ProgressBar
    Friend WithEvents rbTAGCODE As System.Windows.Forms.RadioButton
    Friend WithEvents rbPINCODE As System.Windows.Forms.RadioButton
    Friend WithEvents lvwClientes As System.Windows.Forms.ListView
    Friend WithEvents cmdExportar As System.Windows.Forms.Button

End Class
