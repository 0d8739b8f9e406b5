' Shows upload counts for points, spectra and waveforms in one list view, reading each total and
' unmeasured count from service functions when the form loads.
Imports Dalnolix.VibraCHECK.Service.VCKService


Public Class FormUpLoadDetalle

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Fills column 1 (points): row 0 gets the unmeasured count, row 1 the measured count (total
    ''' minus unmeasured), row 2 the total. For example, Total 10 and NoMedidos 3 give 3, 7, 10, and
    ''' the unmeasured cell turns yellow. The list view must already have three rows with at least
    ''' four cells each.
    ''' </summary>
    Public Sub PntSetDetalle(ByVal Total As Integer, ByVal NoMedidos As Integer)
        Me.LV_Detalle.Items(0).SubItems(1).Text = NoMedidos.ToString
        Me.LV_Detalle.Items(1).SubItems(1).Text = (Total - NoMedidos).ToString
        Me.LV_Detalle.Items(2).SubItems(1).Text = Total.ToString
        If NoMedidos > 0 Then
            Me.LV_Detalle.Items(0).SubItems(1).BackColor = Color.Yellow
        End If
    End Sub

    ''' <summary>
    ''' Same layout as the points method, written to column 2, for spectra.
    ''' </summary>
    Public Sub EspSetDetalle(ByVal Total As Integer, ByVal NoMedidos As Integer)
        Me.LV_Detalle.Items(0).SubItems(2).Text = NoMedidos.ToString
        Me.LV_Detalle.Items(1).SubItems(2).Text = (Total - NoMedidos).ToString
        Me.LV_Detalle.Items(2).SubItems(2).Text = Total.ToString
        If NoMedidos > 0 Then
            Me.LV_Detalle.Items(0).SubItems(2).BackColor = Color.Yellow
        End If
    End Sub

    ''' <summary>
    ''' Same layout as the points method, written to column 3, for waveforms.
    ''' </summary>
    Public Sub FdoSetDetalle(ByVal Total As Integer, ByVal NoMedidos As Integer)
        Me.LV_Detalle.Items(0).SubItems(3).Text = NoMedidos.ToString
        Me.LV_Detalle.Items(1).SubItems(3).Text = (Total - NoMedidos).ToString
        Me.LV_Detalle.Items(2).SubItems(3).Text = Total.ToString
        If NoMedidos > 0 Then
            Me.LV_Detalle.Items(0).SubItems(3).BackColor = Color.Yellow
        End If
    End Sub

    ''' <summary>
    ''' Counts are read once, at load.
    ''' </summary>
    Private Sub FormUpLoadDetalle_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Detalle de Puntos
        PntSetDetalle(UpLoadPntCantidad(), UpLoadPntNoMedidos())
        'Detalle de Espectros
        EspSetDetalle(UpLoadEspCantidad(), UpLoadEspNoMedidos())
        'Detalle de Fomas De Ondas
        FdoSetDetalle(UpLoadFdoCantidad(), UpLoadFdoNoMedidos())
    End Sub
End Class
