Partial Public Class FormVck
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Private WithEvents GB_VibraCHECK As System.Windows.Forms.GroupBox
    Private WithEvents TB_VCSerialNumber As System.Windows.Forms.TextBox
    Private WithEvents TB_HardwareVersion As System.Windows.Forms.TextBox
    Private WithEvents TB_HardwareName As System.Windows.Forms.TextBox
    Private WithEvents TB_SoftwareVersion As System.Windows.Forms.TextBox
    Private WithEvents TB_SoftwareName As System.Windows.Forms.TextBox
    Private WithEvents L_VCSerialNumber As System.Windows.Forms.Label
    Private WithEvents L_HardwareVersion As System.Windows.Forms.Label
    Private WithEvents L_HardwareName As System.Windows.Forms.Label
    Private WithEvents L_SoftwareVersion As System.Windows.Forms.Label
    Private WithEvents P_Botones1 As System.Windows.Forms.Panel
    Private WithEvents P_DivisorBlanco1 As System.Windows.Forms.Panel
    Private WithEvents B_Cerrar As System.Windows.Forms.Button
    Private WithEvents P_DivisorGris1 As System.Windows.Forms.Panel
    Private WithEvents L_SoftWareName As System.Windows.Forms.Label
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(FormVck))
        Me.GB_VibraCHECK = New System.Windows.Forms.GroupBox
        Me.TB_VCSerialNumber = New System.Windows.Forms.TextBox
        Me.TB_HardwareVersion = New System.Windows.Forms.TextBox
        Me.TB_HardwareName = New System.Windows.Forms.TextBox
        Me.TB_SoftwareVersion = New System.Windows.Forms.TextBox
        Me.TB_SoftwareName = New System.Windows.Forms.TextBox
        Me.L_VCSerialNumber = New System.Windows.Forms.Label
        Me.L_HardwareVersion = New System.Windows.Forms.Label
        Me.L_HardwareName = New System.Windows.Forms.Label
        Me.L_SoftwareVersion = New System.Windows.Forms.Label
        Me.L_SoftWareName = New System.Windows.Forms.Label
        Me.P_Botones1 = New System.Windows.Forms.Panel
        Me.P_DivisorBlanco1 = New System.Windows.Forms.Panel
        Me.B_Cerrar = New System.Windows.Forms.Button
        Me.P_DivisorGris1 = New System.Windows.Forms.Panel
        Me.GB_VibraCHECK.SuspendLayout()
        Me.P_Botones1.SuspendLayout()
        Me.SuspendLayout()
        '
        'GB_VibraCHECK
        '
        Me.GB_VibraCHECK.Controls.Add(Me.TB_VCSerialNumber)
        Me.GB_VibraCHECK.Controls.Add(Me.TB_HardwareVersion)
        Me.GB_VibraCHECK.Controls.Add(Me.TB_HardwareName)
        Me.GB_VibraCHECK.Controls.Add(Me.TB_SoftwareVersion)
        Me.GB_VibraCHECK.Controls.Add(Me.TB_SoftwareName)
        Me.GB_VibraCHECK.Controls.Add(Me.L_VCSerialNumber)
        Me.GB_VibraCHECK.Controls.Add(Me.L_HardwareVersion)
        Me.GB_VibraCHECK.Controls.Add(Me.L_HardwareName)
        Me.GB_VibraCHECK.Controls.Add(Me.L_SoftwareVersion)
        Me.GB_VibraCHECK.Controls.Add(Me.L_SoftWareName)
        Me.GB_VibraCHECK.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.GB_VibraCHECK.Location = New System.Drawing.Point(8, 8)
        Me.GB_VibraCHECK.Name = "GB_VibraCHECK"
        Me.GB_VibraCHECK.Size = New System.Drawing.Size(352, 148)
        Me.GB_VibraCHECK.TabIndex = 0
        Me.GB_VibraCHECK.TabStop = False
        Me.GB_VibraCHECK.Text = "Acerca del VibraCHECK"
        '
        'TB_VCSerialNumber
        '
        Me.TB_VCSerialNumber.BackColor = System.Drawing.SystemColors.Window
        Me.TB_VCSerialNumber.Location = New System.Drawing.Point(136, 117)
        Me.TB_VCSerialNumber.Name = "TB_VCSerialNumber"
        Me.TB_VCSerialNumber.ReadOnly = True
        Me.TB_VCSerialNumber.Size = New System.Drawing.Size(200, 20)
        Me.TB_VCSerialNumber.TabIndex = 9
        Me.TB_VCSerialNumber.TabStop = False
        Me.TB_VCSerialNumber.Text = ""
        '
        'TB_HardwareVersion
        '
        Me.TB_HardwareVersion.BackColor = System.Drawing.SystemColors.Window
        Me.TB_HardwareVersion.Location = New System.Drawing.Point(136, 93)
        Me.TB_HardwareVersion.Name = "TB_HardwareVersion"
        Me.TB_HardwareVersion.ReadOnly = True
        Me.TB_HardwareVersion.Size = New System.Drawing.Size(200, 20)
        Me.TB_HardwareVersion.TabIndex = 7
        Me.TB_HardwareVersion.TabStop = False
        Me.TB_HardwareVersion.Text = ""
        '
        'TB_HardwareName
        '
        Me.TB_HardwareName.BackColor = System.Drawing.SystemColors.Window
        Me.TB_HardwareName.Location = New System.Drawing.Point(136, 69)
        Me.TB_HardwareName.Name = "TB_HardwareName"
        Me.TB_HardwareName.ReadOnly = True
        Me.TB_HardwareName.Size = New System.Drawing.Size(200, 20)
        Me.TB_HardwareName.TabIndex = 5
        Me.TB_HardwareName.TabStop = False
        Me.TB_HardwareName.Text = ""
        '
        'TB_SoftwareVersion
        '
        Me.TB_SoftwareVersion.BackColor = System.Drawing.SystemColors.Window
        Me.TB_SoftwareVersion.Location = New System.Drawing.Point(136, 45)
        Me.TB_SoftwareVersion.Name = "TB_SoftwareVersion"
        Me.TB_SoftwareVersion.ReadOnly = True
        Me.TB_SoftwareVersion.Size = New System.Drawing.Size(200, 20)
        Me.TB_SoftwareVersion.TabIndex = 3
        Me.TB_SoftwareVersion.TabStop = False
        Me.TB_SoftwareVersion.Text = ""
        '
        'TB_SoftwareName
        '
        Me.TB_SoftwareName.BackColor = System.Drawing.SystemColors.Window
        Me.TB_SoftwareName.Location = New System.Drawing.Point(136, 21)
        Me.TB_SoftwareName.Name = "TB_SoftwareName"
        Me.TB_SoftwareName.ReadOnly = True
        Me.TB_SoftwareName.Size = New System.Drawing.Size(200, 20)
        Me.TB_SoftwareName.TabIndex = 1
        Me.TB_SoftwareName.TabStop = False
        Me.TB_SoftwareName.Text = ""
        '
        'L_VCSerialNumber
        '
        Me.L_VCSerialNumber.ForeColor = System.Drawing.Color.SteelBlue
        Me.L_VCSerialNumber.Location = New System.Drawing.Point(8, 120)
        Me.L_VCSerialNumber.Name = "L_VCSerialNumber"
        Me.L_VCSerialNumber.Size = New System.Drawing.Size(128, 16)
        Me.L_VCSerialNumber.TabIndex = 8
        Me.L_VCSerialNumber.Text = "Número de Serie:"
        '
        'L_HardwareVersion
        '
        Me.L_HardwareVersion.ForeColor = System.Drawing.Color.SteelBlue
        Me.L_HardwareVersion.Location = New System.Drawing.Point(8, 96)
        Me.L_HardwareVersion.Name = "L_HardwareVersion"
        Me.L_HardwareVersion.Size = New System.Drawing.Size(128, 16)
        Me.L_HardwareVersion.TabIndex = 6
        Me.L_HardwareVersion.Text = "Revisión del Hardware:"
        '
        'L_HardwareName
        '
        Me.L_HardwareName.ForeColor = System.Drawing.Color.SteelBlue
        Me.L_HardwareName.Location = New System.Drawing.Point(8, 72)
        Me.L_HardwareName.Name = "L_HardwareName"
        Me.L_HardwareName.Size = New System.Drawing.Size(128, 16)
        Me.L_HardwareName.TabIndex = 4
        Me.L_HardwareName.Text = "Nombre del Hardware:"
        '
        'L_SoftwareVersion
        '
        Me.L_SoftwareVersion.ForeColor = System.Drawing.Color.SteelBlue
        Me.L_SoftwareVersion.Location = New System.Drawing.Point(8, 48)
        Me.L_SoftwareVersion.Name = "L_SoftwareVersion"
        Me.L_SoftwareVersion.Size = New System.Drawing.Size(128, 16)
        Me.L_SoftwareVersion.TabIndex = 2
        Me.L_SoftwareVersion.Text = "Versión del Firmware:"
        '
        'L_SoftWareName
        '
        Me.L_SoftWareName.ForeColor = System.Drawing.Color.SteelBlue
        Me.L_SoftWareName.Location = New System.Drawing.Point(8, 24)
        Me.L_SoftWareName.Name = "L_SoftWareName"
        Me.L_SoftWareName.Size = New System.Drawing.Size(128, 16)
        Me.L_SoftWareName.TabIndex = 0
        Me.L_SoftWareName.Text = "Nombre del Firmware:"
        '
        'P_Botones1
        '
        Me.P_Botones1.BackColor = System.Drawing.SystemColors.Control
        Me.P_Botones1.Controls.Add(Me.P_DivisorBlanco1)
        Me.P_Botones1.Controls.Add(Me.B_Cerrar)
        Me.P_Botones1.Controls.Add(Me.P_DivisorGris1)
        Me.P_Botones1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.P_Botones1.Location = New System.Drawing.Point(0, 168)
        Me.P_Botones1.Name = "P_Botones1"
        Me.P_Botones1.Size = New System.Drawing.Size(368, 48)
        Me.P_Botones1.TabIndex = 1
        '
        'P_DivisorBlanco1
        '
        Me.P_DivisorBlanco1.BackColor = System.Drawing.SystemColors.Window
        Me.P_DivisorBlanco1.Dock = System.Windows.Forms.DockStyle.Top
        Me.P_DivisorBlanco1.Location = New System.Drawing.Point(0, 1)
        Me.P_DivisorBlanco1.Name = "P_DivisorBlanco1"
        Me.P_DivisorBlanco1.Size = New System.Drawing.Size(368, 1)
        Me.P_DivisorBlanco1.TabIndex = 1
        '
        'B_Cerrar
        '
        Me.B_Cerrar.Anchor = (System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right)
        Me.B_Cerrar.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.B_Cerrar.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.B_Cerrar.Location = New System.Drawing.Point(294, 16)
        Me.B_Cerrar.Name = "B_Cerrar"
        Me.B_Cerrar.Size = New System.Drawing.Size(64, 24)
        Me.B_Cerrar.TabIndex = 0
        Me.B_Cerrar.Text = "&Cerrar"
        '
        'P_DivisorGris1
        '
        Me.P_DivisorGris1.BackColor = System.Drawing.SystemColors.ControlDark
        Me.P_DivisorGris1.Dock = System.Windows.Forms.DockStyle.Top
        Me.P_DivisorGris1.Location = New System.Drawing.Point(0, 0)
        Me.P_DivisorGris1.Name = "P_DivisorGris1"
        Me.P_DivisorGris1.Size = New System.Drawing.Size(368, 1)
        Me.P_DivisorGris1.TabIndex = 2
        '
        'FormVck
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.Color.WhiteSmoke
        Me.CancelButton = Me.B_Cerrar
        Me.ClientSize = New System.Drawing.Size(368, 216)
        Me.Controls.Add(Me.P_Botones1)
        Me.Controls.Add(Me.GB_VibraCHECK)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormVck"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Propiedades del VibraCHECK"
        Me.GB_VibraCHECK.ResumeLayout(False)
        Me.P_Botones1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
