' When the form loads it reads the device identity once from VCKService.Ident and copies the
' firmware and hardware names and versions plus the serial number into its text boxes.
Imports Dalnolix.VibraCHECK.Service
Imports Dalnolix.VibraCHECK.Entity

Partial Public Class FormVck

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    Private Sub FormVck_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim vckIdent As VckIdent = VCKService.Ident

        TB_SoftwareName.Text = vckIdent.FirmwareName
        TB_SoftwareVersion.Text = vckIdent.FirmwareVersion.ToString
        TB_HardwareName.Text = vckIdent.HardwareName
        TB_HardwareVersion.Text = vckIdent.HardwareVersion.ToString
        ' The serial number is shown split into prefix and suffix groups by TextoService.
        TB_VCSerialNumber.Text = TextoService.NumeroDeSerieToString(vckIdent.SerialNumber)
    End Sub

End Class
