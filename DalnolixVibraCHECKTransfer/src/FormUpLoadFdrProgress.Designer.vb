Partial Class FormUpLoadFdrProgress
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

    Private WithEvents B_Cancelar As System.Windows.Forms.Button
    Private WithEvents PB_Porcentaje As System.Windows.Forms.ProgressBar
    Private WithEvents P_Botones As System.Windows.Forms.Panel
    Private WithEvents L_Tiempo As System.Windows.Forms.Label
    Private WithEvents P_Button2 As System.Windows.Forms.Panel
    Private WithEvents L_Porcentaje As System.Windows.Forms.Label
    Private WithEvents P_Button1 As System.Windows.Forms.Panel
    Private WithEvents Timer As System.Windows.Forms.Timer
    Private WithEvents L_Detalle As System.Windows.Forms.Label

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.B_Cancelar = New System.Windows.Forms.Button
        Me.PB_Porcentaje = New System.Windows.Forms.ProgressBar
        Me.P_Botones = New System.Windows.Forms.Panel
        Me.P_Button2 = New System.Windows.Forms.Panel
        Me.P_Button1 = New System.Windows.Forms.Panel
        Me.Timer = New System.Windows.Forms.Timer(Me.components)
        Me.L_Porcentaje = New System.Windows.Forms.Label
        Me.L_Tiempo = New System.Windows.Forms.Label
        Me.L_Detalle = New System.Windows.Forms.Label
        Me.P_Botones.SuspendLayout()
        Me.SuspendLayout()
        '
        'B_Cancelar
        '
        Me.B_Cancelar.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.B_Cancelar.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.B_Cancelar.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.B_Cancelar.Location = New System.Drawing.Point(296, 16)
        Me.B_Cancelar.Name = "B_Cancelar"
        Me.B_Cancelar.Size = New System.Drawing.Size(64, 24)
        Me.B_Cancelar.TabIndex = 1
        Me.B_Cancelar.Text = "Cancelar"
        '
        'PB_Porcentaje
        '
        Me.PB_Porcentaje.Location = New System.Drawing.Point(16, 24)
        Me.PB_Porcentaje.Name = "PB_Porcentaje"
        Me.PB_Porcentaje.Size = New System.Drawing.Size(336, 24)
        Me.PB_Porcentaje.TabIndex = 1
        '
        'P_Botones
        '
        Me.P_Botones.Controls.Add(Me.B_Cancelar)
        Me.P_Botones.Controls.Add(Me.P_Button2)
        Me.P_Botones.Controls.Add(Me.P_Button1)
        Me.P_Botones.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.P_Botones.Location = New System.Drawing.Point(0, 80)
        Me.P_Botones.Name = "P_Botones"
        Me.P_Botones.Size = New System.Drawing.Size(370, 48)
        Me.P_Botones.TabIndex = 4
        '
        'P_Button2
        '
        Me.P_Button2.BackColor = System.Drawing.SystemColors.Window
        Me.P_Button2.Dock = System.Windows.Forms.DockStyle.Top
        Me.P_Button2.Location = New System.Drawing.Point(0, 1)
        Me.P_Button2.Name = "P_Button2"
        Me.P_Button2.Size = New System.Drawing.Size(370, 1)
        Me.P_Button2.TabIndex = 2
        '
        'P_Button1
        '
        Me.P_Button1.BackColor = System.Drawing.SystemColors.ControlDark
        Me.P_Button1.Dock = System.Windows.Forms.DockStyle.Top
        Me.P_Button1.Location = New System.Drawing.Point(0, 0)
        Me.P_Button1.Name = "P_Button1"
        Me.P_Button1.Size = New System.Drawing.Size(370, 1)
        Me.P_Button1.TabIndex = 3
        '
        'L_Porcentaje
        '
        Me.L_Porcentaje.Location = New System.Drawing.Point(16, 56)
        Me.L_Porcentaje.Name = "L_Porcentaje"
        Me.L_Porcentaje.Size = New System.Drawing.Size(88, 16)
        Me.L_Porcentaje.TabIndex = 2
        '
        'L_Tiempo
        '
        Me.L_Tiempo.Location = New System.Drawing.Point(265, 56)
        Me.L_Tiempo.Name = "L_Tiempo"
        Me.L_Tiempo.Size = New System.Drawing.Size(88, 16)
        Me.L_Tiempo.TabIndex = 3
        Me.L_Tiempo.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'L_Detalle
        '
        Me.L_Detalle.Location = New System.Drawing.Point(16, 8)
        Me.L_Detalle.Name = "L_Detalle"
        Me.L_Detalle.Size = New System.Drawing.Size(336, 16)
        Me.L_Detalle.TabIndex = 0
        '
        'FormUpLoadFdrProgress
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.B_Cancelar
        Me.ClientSize = New System.Drawing.Size(370, 128)
        Me.Controls.Add(Me.L_Detalle)
        Me.Controls.Add(Me.L_Porcentaje)
        Me.Controls.Add(Me.L_Tiempo)
        Me.Controls.Add(Me.P_Botones)
        Me.Controls.Add(Me.PB_Porcentaje)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormUpLoadFdrProgress"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Descargando mediciones..."
        Me.P_Botones.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
