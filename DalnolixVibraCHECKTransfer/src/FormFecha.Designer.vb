<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormFecha
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    Friend WithEvents P_Botones1 As System.Windows.Forms.Panel
    Friend WithEvents P_DivisorBlanco1 As System.Windows.Forms.Panel
    Friend WithEvents P_DivisorGris1 As System.Windows.Forms.Panel
    Private WithEvents DTP_Hora As System.Windows.Forms.DateTimePicker
    Private WithEvents DTP_Fecha As System.Windows.Forms.DateTimePicker
    Friend WithEvents B_Aceptar As System.Windows.Forms.Button
    Friend WithEvents B_Cancelar As System.Windows.Forms.Button
    Private WithEvents L_Fecha As System.Windows.Forms.Label
    Private WithEvents L_Hora As System.Windows.Forms.Label
    Private WithEvents L_Titulo As System.Windows.Forms.Label
    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(FormFecha))
        Me.P_Botones1 = New System.Windows.Forms.Panel
        Me.B_Aceptar = New System.Windows.Forms.Button
        Me.B_Cancelar = New System.Windows.Forms.Button
        Me.P_DivisorBlanco1 = New System.Windows.Forms.Panel
        Me.P_DivisorGris1 = New System.Windows.Forms.Panel
        Me.DTP_Hora = New System.Windows.Forms.DateTimePicker
        Me.DTP_Fecha = New System.Windows.Forms.DateTimePicker
        Me.L_Fecha = New System.Windows.Forms.Label
        Me.L_Hora = New System.Windows.Forms.Label
        Me.L_Titulo = New System.Windows.Forms.Label
        Me.P_Botones1.SuspendLayout()
        Me.SuspendLayout()
        '
        'P_Botones1
        '
        Me.P_Botones1.BackColor = System.Drawing.SystemColors.Control
        Me.P_Botones1.Controls.Add(Me.B_Aceptar)
        Me.P_Botones1.Controls.Add(Me.B_Cancelar)
        Me.P_Botones1.Controls.Add(Me.P_DivisorBlanco1)
        Me.P_Botones1.Controls.Add(Me.P_DivisorGris1)
        Me.P_Botones1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.P_Botones1.Location = New System.Drawing.Point(0, 120)
        Me.P_Botones1.Name = "P_Botones1"
        Me.P_Botones1.Size = New System.Drawing.Size(298, 48)
        Me.P_Botones1.TabIndex = 5
        '
        'B_Aceptar
        '
        Me.B_Aceptar.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.B_Aceptar.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.B_Aceptar.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.B_Aceptar.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.B_Aceptar.Location = New System.Drawing.Point(150, 16)
        Me.B_Aceptar.Name = "B_Aceptar"
        Me.B_Aceptar.Size = New System.Drawing.Size(64, 24)
        Me.B_Aceptar.TabIndex = 0
        Me.B_Aceptar.Text = "Aceptar"
        '
        'B_Cancelar
        '
        Me.B_Cancelar.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.B_Cancelar.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.B_Cancelar.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.B_Cancelar.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.B_Cancelar.Location = New System.Drawing.Point(222, 16)
        Me.B_Cancelar.Name = "B_Cancelar"
        Me.B_Cancelar.Size = New System.Drawing.Size(64, 24)
        Me.B_Cancelar.TabIndex = 1
        Me.B_Cancelar.Text = "Cancelar"
        '
        'P_DivisorBlanco1
        '
        Me.P_DivisorBlanco1.BackColor = System.Drawing.SystemColors.Window
        Me.P_DivisorBlanco1.Dock = System.Windows.Forms.DockStyle.Top
        Me.P_DivisorBlanco1.Location = New System.Drawing.Point(0, 1)
        Me.P_DivisorBlanco1.Name = "P_DivisorBlanco1"
        Me.P_DivisorBlanco1.Size = New System.Drawing.Size(298, 1)
        Me.P_DivisorBlanco1.TabIndex = 2
        '
        'P_DivisorGris1
        '
        Me.P_DivisorGris1.BackColor = System.Drawing.SystemColors.ControlDark
        Me.P_DivisorGris1.Dock = System.Windows.Forms.DockStyle.Top
        Me.P_DivisorGris1.Location = New System.Drawing.Point(0, 0)
        Me.P_DivisorGris1.Name = "P_DivisorGris1"
        Me.P_DivisorGris1.Size = New System.Drawing.Size(298, 1)
        Me.P_DivisorGris1.TabIndex = 3
        '
        'DTP_Hora
        '
        Me.DTP_Hora.CustomFormat = "HH:mm:ss"
        Me.DTP_Hora.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.DTP_Hora.Location = New System.Drawing.Point(120, 84)
        Me.DTP_Hora.MaxDate = New Date(2060, 12, 31, 0, 0, 0, 0)
        Me.DTP_Hora.MinDate = New Date(2013, 1, 1, 0, 0, 0, 0)
        Me.DTP_Hora.Name = "DTP_Hora"
        Me.DTP_Hora.ShowUpDown = True
        Me.DTP_Hora.Size = New System.Drawing.Size(96, 20)
        Me.DTP_Hora.TabIndex = 4
        Me.DTP_Hora.Value = New Date(2013, 1, 1, 0, 0, 0, 0)
        '
        'DTP_Fecha
        '
        Me.DTP_Fecha.CustomFormat = "dd/MM/yyyy"
        Me.DTP_Fecha.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.DTP_Fecha.Location = New System.Drawing.Point(120, 52)
        Me.DTP_Fecha.MaxDate = New Date(2060, 12, 31, 0, 0, 0, 0)
        Me.DTP_Fecha.MinDate = New Date(2013, 1, 1, 0, 0, 0, 0)
        Me.DTP_Fecha.Name = "DTP_Fecha"
        Me.DTP_Fecha.Size = New System.Drawing.Size(96, 20)
        Me.DTP_Fecha.TabIndex = 2
        '
        'L_Fecha
        '
        Me.L_Fecha.ForeColor = System.Drawing.Color.RoyalBlue
        Me.L_Fecha.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.L_Fecha.Location = New System.Drawing.Point(72, 54)
        Me.L_Fecha.Name = "L_Fecha"
        Me.L_Fecha.Size = New System.Drawing.Size(48, 16)
        Me.L_Fecha.TabIndex = 1
        Me.L_Fecha.Text = "Fecha:"
        '
        'L_Hora
        '
        Me.L_Hora.ForeColor = System.Drawing.Color.RoyalBlue
        Me.L_Hora.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.L_Hora.Location = New System.Drawing.Point(72, 86)
        Me.L_Hora.Name = "L_Hora"
        Me.L_Hora.Size = New System.Drawing.Size(48, 16)
        Me.L_Hora.TabIndex = 3
        Me.L_Hora.Text = "Hora:"
        '
        'L_Titulo
        '
        Me.L_Titulo.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.L_Titulo.Location = New System.Drawing.Point(8, 8)
        Me.L_Titulo.Name = "L_Titulo"
        Me.L_Titulo.Size = New System.Drawing.Size(288, 32)
        Me.L_Titulo.TabIndex = 0
        Me.L_Titulo.Text = "La hora de VibraCHECK no concuerda con la de la PC. Seleccione la fecha para las " & _
            "mediciones:"
        '
        'FormFecha
        '
        Me.AcceptButton = Me.B_Aceptar
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.B_Cancelar
        Me.ClientSize = New System.Drawing.Size(298, 168)
        Me.Controls.Add(Me.L_Titulo)
        Me.Controls.Add(Me.L_Fecha)
        Me.Controls.Add(Me.L_Hora)
        Me.Controls.Add(Me.DTP_Hora)
        Me.Controls.Add(Me.DTP_Fecha)
        Me.Controls.Add(Me.P_Botones1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormFecha"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Fecha y Hora"
        Me.P_Botones1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
