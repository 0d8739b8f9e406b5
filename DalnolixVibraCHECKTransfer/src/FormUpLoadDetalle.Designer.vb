Partial Class FormUpLoadDetalle
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    Private WithEvents B_Cerrar As System.Windows.Forms.Button
    Private WithEvents LV_Detalle As System.Windows.Forms.ListView
    Private WithEvents CH_Detalle As System.Windows.Forms.ColumnHeader
    Private WithEvents CH_Punto As System.Windows.Forms.ColumnHeader
    Private WithEvents CH_Espectro As System.Windows.Forms.ColumnHeader
    Private WithEvents CH_Fdo As System.Windows.Forms.ColumnHeader
    Private WithEvents P_Fondo As System.Windows.Forms.Panel
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim ListViewItem2 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem(New String() {"No Medidos", "", "", ""}, -1)
        Dim ListViewItem1 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem(New String() {"Medidos", "", "", ""}, -1)
        Dim ListViewItem3 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem(New String() {"Total", "", "", ""}, -1)
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(FormUpLoadDetalle))
        Me.P_Fondo = New System.Windows.Forms.Panel
        Me.LV_Detalle = New System.Windows.Forms.ListView
        Me.CH_Detalle = New System.Windows.Forms.ColumnHeader
        Me.CH_Punto = New System.Windows.Forms.ColumnHeader
        Me.CH_Espectro = New System.Windows.Forms.ColumnHeader
        Me.CH_Fdo = New System.Windows.Forms.ColumnHeader
        Me.B_Cerrar = New System.Windows.Forms.Button
        Me.P_Fondo.SuspendLayout()
        Me.SuspendLayout()
        'P_Fondo
        Me.P_Fondo.BackColor = System.Drawing.Color.WhiteSmoke
        Me.P_Fondo.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.P_Fondo.Controls.Add(Me.LV_Detalle)
        Me.P_Fondo.Dock = System.Windows.Forms.DockStyle.Top
        Me.P_Fondo.Location = New System.Drawing.Point(0, 0)
        Me.P_Fondo.Name = "P_Fondo"
        Me.P_Fondo.Size = New System.Drawing.Size(522, 168)
        Me.P_Fondo.TabIndex = 1
        'LV_Detalle
        Me.LV_Detalle.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.CH_Detalle, Me.CH_Punto, Me.CH_Espectro, Me.CH_Fdo})
        Me.LV_Detalle.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LV_Detalle.GridLines = True
        ListViewItem2.UseItemStyleForSubItems = False
        ListViewItem1.UseItemStyleForSubItems = False
        ListViewItem3.UseItemStyleForSubItems = False
        Me.LV_Detalle.Items.AddRange(New System.Windows.Forms.ListViewItem() {ListViewItem2, ListViewItem1, ListViewItem3})
        Me.LV_Detalle.Location = New System.Drawing.Point(6, 6)
        Me.LV_Detalle.Name = "LV_Detalle"
        Me.LV_Detalle.Size = New System.Drawing.Size(506, 154)
        Me.LV_Detalle.TabIndex = 0
        Me.LV_Detalle.View = System.Windows.Forms.View.Details
        'CH_Detalle
        Me.CH_Detalle.Text = ""
        Me.CH_Detalle.Width = 100
        'CH_Punto
        Me.CH_Punto.Text = "Puntos"
        Me.CH_Punto.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.CH_Punto.Width = 130
        'CH_Espectro
        Me.CH_Espectro.Text = "Espectros"
        Me.CH_Espectro.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.CH_Espectro.Width = 130
        'CH_Fdo
        Me.CH_Fdo.Text = "Formas De Ondas"
        Me.CH_Fdo.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.CH_Fdo.Width = 130
        'B_Cerrar
        Me.B_Cerrar.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.B_Cerrar.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.B_Cerrar.Location = New System.Drawing.Point(424, 184)
        Me.B_Cerrar.Name = "B_Cerrar"
        Me.B_Cerrar.Size = New System.Drawing.Size(80, 24)
        Me.B_Cerrar.TabIndex = 0
        Me.B_Cerrar.Text = "&Cerrar"
        'FormUpLoadDetalle
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.B_Cerrar
        Me.ClientSize = New System.Drawing.Size(522, 216)
        Me.Controls.Add(Me.B_Cerrar)
        Me.Controls.Add(Me.P_Fondo)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormUpLoadDetalle"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Detalle de la Descarga"
        Me.P_Fondo.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
