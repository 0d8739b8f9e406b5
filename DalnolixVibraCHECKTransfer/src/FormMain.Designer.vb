Option Strict On
Option Explicit On 

Partial Class FormMain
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Private WithEvents PB_Estado As System.Windows.Forms.PictureBox
    Private WithEvents IL_Estado As System.Windows.Forms.ImageList
    Private WithEvents L_Conectado As System.Windows.Forms.Label
    Private WithEvents L_Desconectado As System.Windows.Forms.Label
    Private WithEvents P_Botones1 As System.Windows.Forms.Panel
    Private WithEvents P_DivisorBlanco1 As System.Windows.Forms.Panel
    Private WithEvents B_Cerrar As System.Windows.Forms.Button
    Private WithEvents P_DivisorGris1 As System.Windows.Forms.Panel

#Region "Controles del Form"
    Private WithEvents GB_Conexión As System.Windows.Forms.GroupBox
    Private WithEvents CM_VibraCHECK As System.Windows.Forms.ContextMenu
    Private WithEvents MI_VckPropiedades As System.Windows.Forms.MenuItem
    Private WithEvents IL_Vck As System.Windows.Forms.ImageList
    Private WithEvents OpenFileDialog As System.Windows.Forms.OpenFileDialog
    Private WithEvents SaveFileDialog As System.Windows.Forms.SaveFileDialog
    Private WithEvents B_VCK_Cargar As System.Windows.Forms.Button
    Private WithEvents B_VCK_Descargar As System.Windows.Forms.Button
    Private WithEvents B_VCK_FDR_Borrar As System.Windows.Forms.Button
    Private WithEvents B_VCK_FDR_Descargar As System.Windows.Forms.Button
    Private WithEvents FolderBrowserDialog As System.Windows.Forms.FolderBrowserDialog
    Private WithEvents B_Fecha As System.Windows.Forms.Button
    Private WithEvents GB_Fecha As System.Windows.Forms.GroupBox
    Private WithEvents L_Fecha As System.Windows.Forms.Label
    Private WithEvents T_Fecha As System.Windows.Forms.Timer
#End Region

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(FormMain))
        Me.IL_Estado = New System.Windows.Forms.ImageList(Me.components)
        Me.PB_Estado = New System.Windows.Forms.PictureBox
        Me.CM_VibraCHECK = New System.Windows.Forms.ContextMenu
        Me.MI_VckPropiedades = New System.Windows.Forms.MenuItem
        Me.L_Desconectado = New System.Windows.Forms.Label
        Me.L_Conectado = New System.Windows.Forms.Label
        Me.P_Botones1 = New System.Windows.Forms.Panel
        Me.P_DivisorBlanco1 = New System.Windows.Forms.Panel
        Me.B_Cerrar = New System.Windows.Forms.Button
        Me.P_DivisorGris1 = New System.Windows.Forms.Panel
        Me.GB_Conexión = New System.Windows.Forms.GroupBox
        Me.IL_Vck = New System.Windows.Forms.ImageList(Me.components)
        Me.B_VCK_Cargar = New System.Windows.Forms.Button
        Me.B_VCK_Descargar = New System.Windows.Forms.Button
        Me.OpenFileDialog = New System.Windows.Forms.OpenFileDialog
        Me.SaveFileDialog = New System.Windows.Forms.SaveFileDialog
        Me.B_VCK_FDR_Borrar = New System.Windows.Forms.Button
        Me.B_VCK_FDR_Descargar = New System.Windows.Forms.Button
        Me.FolderBrowserDialog = New System.Windows.Forms.FolderBrowserDialog
        Me.B_Fecha = New System.Windows.Forms.Button
        Me.GB_Fecha = New System.Windows.Forms.GroupBox
        Me.L_Fecha = New System.Windows.Forms.Label
        Me.T_Fecha = New System.Windows.Forms.Timer(Me.components)
        Me.P_Botones1.SuspendLayout()
        Me.GB_Conexión.SuspendLayout()
        Me.GB_Fecha.SuspendLayout()
        Me.SuspendLayout()
        '
        'IL_Estado
        '
        Me.IL_Estado.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit
        Me.IL_Estado.ImageSize = New System.Drawing.Size(132, 52)
        Me.IL_Estado.ImageStream = CType(resources.GetObject("IL_Estado.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.IL_Estado.TransparentColor = System.Drawing.Color.White
        '
        'PB_Estado
        '
        Me.PB_Estado.ContextMenu = Me.CM_VibraCHECK
        Me.PB_Estado.Location = New System.Drawing.Point(48, 24)
        Me.PB_Estado.Name = "PB_Estado"
        Me.PB_Estado.Size = New System.Drawing.Size(132, 52)
        Me.PB_Estado.TabIndex = 1
        Me.PB_Estado.TabStop = False
        '
        'CM_VibraCHECK
        '
        Me.CM_VibraCHECK.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MI_VckPropiedades})
        '
        'MI_VckPropiedades
        '
        Me.MI_VckPropiedades.Index = 0
        Me.MI_VckPropiedades.Text = "&Propiedades"
        '
        'L_Desconectado
        '
        Me.L_Desconectado.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.L_Desconectado.ForeColor = System.Drawing.Color.Red
        Me.L_Desconectado.Location = New System.Drawing.Point(52, 76)
        Me.L_Desconectado.Name = "L_Desconectado"
        Me.L_Desconectado.Size = New System.Drawing.Size(132, 24)
        Me.L_Desconectado.TabIndex = 0
        Me.L_Desconectado.Text = "DESCONECTADO"
        Me.L_Desconectado.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'L_Conectado
        '
        Me.L_Conectado.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.L_Conectado.ForeColor = System.Drawing.Color.Green
        Me.L_Conectado.Location = New System.Drawing.Point(48, 72)
        Me.L_Conectado.Name = "L_Conectado"
        Me.L_Conectado.Size = New System.Drawing.Size(132, 24)
        Me.L_Conectado.TabIndex = 1
        Me.L_Conectado.Text = "CONECTADO"
        Me.L_Conectado.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.L_Conectado.Visible = False
        '
        'P_Botones1
        '
        Me.P_Botones1.BackColor = System.Drawing.SystemColors.Control
        Me.P_Botones1.Controls.Add(Me.P_DivisorBlanco1)
        Me.P_Botones1.Controls.Add(Me.B_Cerrar)
        Me.P_Botones1.Controls.Add(Me.P_DivisorGris1)
        Me.P_Botones1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.P_Botones1.Location = New System.Drawing.Point(0, 336)
        Me.P_Botones1.Name = "P_Botones1"
        Me.P_Botones1.Size = New System.Drawing.Size(248, 48)
        Me.P_Botones1.TabIndex = 6
        '
        'P_DivisorBlanco1
        '
        Me.P_DivisorBlanco1.BackColor = System.Drawing.SystemColors.Window
        Me.P_DivisorBlanco1.Dock = System.Windows.Forms.DockStyle.Top
        Me.P_DivisorBlanco1.Location = New System.Drawing.Point(0, 1)
        Me.P_DivisorBlanco1.Name = "P_DivisorBlanco1"
        Me.P_DivisorBlanco1.Size = New System.Drawing.Size(248, 1)
        Me.P_DivisorBlanco1.TabIndex = 1
        '
        'B_Cerrar
        '
        Me.B_Cerrar.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.B_Cerrar.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.B_Cerrar.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.B_Cerrar.Location = New System.Drawing.Point(175, 16)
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
        Me.P_DivisorGris1.Size = New System.Drawing.Size(248, 1)
        Me.P_DivisorGris1.TabIndex = 2
        '
        'GB_Conexión
        '
        Me.GB_Conexión.Controls.Add(Me.PB_Estado)
        Me.GB_Conexión.Controls.Add(Me.L_Conectado)
        Me.GB_Conexión.Controls.Add(Me.L_Desconectado)
        Me.GB_Conexión.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.GB_Conexión.Location = New System.Drawing.Point(8, 8)
        Me.GB_Conexión.Name = "GB_Conexión"
        Me.GB_Conexión.Size = New System.Drawing.Size(232, 112)
        Me.GB_Conexión.TabIndex = 0
        Me.GB_Conexión.TabStop = False
        Me.GB_Conexión.Text = "Conexión"
        '
        'IL_Vck
        '
        Me.IL_Vck.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit
        Me.IL_Vck.ImageSize = New System.Drawing.Size(96, 96)
        Me.IL_Vck.TransparentColor = System.Drawing.Color.Transparent
        '
        'B_VCK_Cargar
        '
        Me.B_VCK_Cargar.BackColor = System.Drawing.SystemColors.Control
        Me.B_VCK_Cargar.Enabled = False
        Me.B_VCK_Cargar.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.B_VCK_Cargar.Location = New System.Drawing.Point(8, 132)
        Me.B_VCK_Cargar.Name = "B_VCK_Cargar"
        Me.B_VCK_Cargar.Size = New System.Drawing.Size(112, 60)
        Me.B_VCK_Cargar.TabIndex = 1
        Me.B_VCK_Cargar.Text = "Enviar Rutas"
        '
        'B_VCK_Descargar
        '
        Me.B_VCK_Descargar.BackColor = System.Drawing.SystemColors.Control
        Me.B_VCK_Descargar.Enabled = False
        Me.B_VCK_Descargar.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.B_VCK_Descargar.Location = New System.Drawing.Point(128, 132)
        Me.B_VCK_Descargar.Name = "B_VCK_Descargar"
        Me.B_VCK_Descargar.Size = New System.Drawing.Size(112, 60)
        Me.B_VCK_Descargar.TabIndex = 2
        Me.B_VCK_Descargar.Text = "Descargar Rutas"
        '
        'OpenFileDialog
        '
        Me.OpenFileDialog.DefaultExt = "VCR"
        Me.OpenFileDialog.Filter = "Archivos de Rutas  (*.VCR)|*.VCR"
        Me.OpenFileDialog.RestoreDirectory = True
        '
        'SaveFileDialog
        '
        Me.SaveFileDialog.DefaultExt = "VCD"
        Me.SaveFileDialog.Filter = "Archivos de Datos  (*.VCD)|*.VCD"
        Me.SaveFileDialog.RestoreDirectory = True
        '
        'B_VCK_FDR_Borrar
        '
        Me.B_VCK_FDR_Borrar.BackColor = System.Drawing.SystemColors.Control
        Me.B_VCK_FDR_Borrar.Enabled = False
        Me.B_VCK_FDR_Borrar.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.B_VCK_FDR_Borrar.Location = New System.Drawing.Point(8, 200)
        Me.B_VCK_FDR_Borrar.Name = "B_VCK_FDR_Borrar"
        Me.B_VCK_FDR_Borrar.Size = New System.Drawing.Size(112, 56)
        Me.B_VCK_FDR_Borrar.TabIndex = 3
        Me.B_VCK_FDR_Borrar.Text = "Borrar Mediciones"
        '
        'B_VCK_FDR_Descargar
        '
        Me.B_VCK_FDR_Descargar.BackColor = System.Drawing.SystemColors.Control
        Me.B_VCK_FDR_Descargar.Enabled = False
        Me.B_VCK_FDR_Descargar.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.B_VCK_FDR_Descargar.Location = New System.Drawing.Point(128, 200)
        Me.B_VCK_FDR_Descargar.Name = "B_VCK_FDR_Descargar"
        Me.B_VCK_FDR_Descargar.Size = New System.Drawing.Size(112, 56)
        Me.B_VCK_FDR_Descargar.TabIndex = 4
        Me.B_VCK_FDR_Descargar.Text = "Descargar Mediciones"
        '
        'B_Fecha
        '
        Me.B_Fecha.BackColor = System.Drawing.SystemColors.Control
        Me.B_Fecha.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.B_Fecha.Location = New System.Drawing.Point(128, 20)
        Me.B_Fecha.Name = "B_Fecha"
        Me.B_Fecha.Size = New System.Drawing.Size(96, 32)
        Me.B_Fecha.TabIndex = 1
        Me.B_Fecha.Text = "Ajustar"
        '
        'GB_Fecha
        '
        Me.GB_Fecha.Controls.Add(Me.L_Fecha)
        Me.GB_Fecha.Controls.Add(Me.B_Fecha)
        Me.GB_Fecha.Enabled = False
        Me.GB_Fecha.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.GB_Fecha.Location = New System.Drawing.Point(8, 264)
        Me.GB_Fecha.Name = "GB_Fecha"
        Me.GB_Fecha.Size = New System.Drawing.Size(232, 64)
        Me.GB_Fecha.TabIndex = 5
        Me.GB_Fecha.TabStop = False
        Me.GB_Fecha.Text = "Fecha y Hora"
        '
        'L_Fecha
        '
        Me.L_Fecha.Location = New System.Drawing.Point(12, 20)
        Me.L_Fecha.Name = "L_Fecha"
        Me.L_Fecha.Size = New System.Drawing.Size(84, 32)
        Me.L_Fecha.TabIndex = 0
        Me.L_Fecha.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'FormMain
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.Color.WhiteSmoke
        Me.CancelButton = Me.B_Cerrar
        Me.ClientSize = New System.Drawing.Size(248, 384)
        Me.Controls.Add(Me.GB_Fecha)
        Me.Controls.Add(Me.B_VCK_FDR_Descargar)
        Me.Controls.Add(Me.B_VCK_FDR_Borrar)
        Me.Controls.Add(Me.B_VCK_Descargar)
        Me.Controls.Add(Me.GB_Conexión)
        Me.Controls.Add(Me.P_Botones1)
        Me.Controls.Add(Me.B_VCK_Cargar)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Transfer 2.2"
        Me.P_Botones1.ResumeLayout(False)
        Me.GB_Conexión.ResumeLayout(False)
        Me.GB_Fecha.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
