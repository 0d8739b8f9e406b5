''' <summary>
''' Dialog that lets the user pick a date and a time in two pickers, both set to the current moment
''' on load, and returns them joined as one Date after OK.
''' </summary>
Public Class FormFecha
    Public ReadOnly Property Fecha() As Date
        Get
            ' Date parts come from DTP_Fecha and clock parts from DTP_Hora, so milliseconds are
            ' always zero.
            Return New Date(DTP_Fecha.Value.Year, _
                            DTP_Fecha.Value.Month, _
                            DTP_Fecha.Value.Day, _
                            DTP_Hora.Value.Hour, _
                            DTP_Hora.Value.Minute, _
                            DTP_Hora.Value.Second)
        End Get
    End Property
    Private Sub B_Aceptar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles B_Aceptar.Click
        DTP_Fecha.Focus()
        DTP_Hora.Focus()
        DialogResult = Windows.Forms.DialogResult.OK
    End Sub
    Private Sub FormFecha_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        DTP_Fecha.Value = Now
        ' Copies the date picker's value rather than calling Now again, so both pickers start from
        ' the same instant.
        DTP_Hora.Value = DTP_Fecha.Value
    End Sub
End Class
