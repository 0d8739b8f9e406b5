Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports Dalnolix.VibraCHECK.Service

''' <summary>
''' The program as a person uses it: FormMain on a UI thread of its own, as Sub Main runs it, with
''' the device stand-in's image named by VCK_DEVICE.
''' </summary>
Public Class FormMainTests

    Private Shared ReadOnly Imagen As String = Path.Combine(Path.GetTempPath(), "vck-forms-" & Process.GetCurrentProcess().Id & ".vck")

    Shared Sub New()
        Environment.SetEnvironmentVariable("VCK_DEVICE", Imagen)
    End Sub

    ''' <summary>Ident (serial 987654321, firmware 42) and a clock off the PC's by reloj seconds.</summary>
    Private Shared Sub Enchufar(Optional ByVal reloj As Integer = 0)
        Dim m(&HFFFF) As Byte
        Text.Encoding.ASCII.GetBytes("VCK-T").CopyTo(m, 0)
        m(8) = 3
        Text.Encoding.ASCII.GetBytes("FW-T").CopyTo(m, 9)
        m(17) = 42
        For i As Integer = 0 To 3
            m(21 - i) = CByte((987654321 >> (8 * i)) And &HFF)
            m(25 - i) = CByte((reloj >> (8 * i)) And &HFF)
        Next
        File.WriteAllBytes(Imagen, m)
    End Sub

    ''' <summary>Starts the program with the device unplugged.</summary>
    Private Shared Function Abrir() As FormMain
        File.Delete(Imagen)
        Dim form As FormMain = Nothing
        Dim listo As New ManualResetEvent(False)
        Dim hilo As New Thread(Sub()
                                   form = New FormMain()
                                   AddHandler form.Shown, Sub() listo.Set()
                                   Application.Run(form)
                               End Sub)
        hilo.IsBackground = True
        hilo.Start()
        Assert.True(listo.WaitOne(10000))
        Return form
    End Function

    ''' <summary>Unplugs the device, then closes as Cerrar does.</summary>
    Private Shared Sub Cerrar(ByVal form As FormMain)
        File.Delete(Imagen)
        Esperar(Function() Not VCKService.Conectado)
        form.Invoke(New MethodInvoker(AddressOf form.Close))
        Soltar(form)
    End Sub

    ''' <summary>
    ''' Gives the service loop time to stop and drops the closed form's handlers from the
    ''' service's events, as the end of the program's process would.
    ''' </summary>
    Private Shared Sub Soltar(ByVal form As FormMain)
        Thread.Sleep(400)
        RemoveHandler VCKService.OnConnected, CType([Delegate].CreateDelegate(GetType(VCKService.__Delegate_OnConnected), form, "VCKService_OnConnected"), VCKService.__Delegate_OnConnected)
        RemoveHandler VCKService.OnDisconnected, CType([Delegate].CreateDelegate(GetType(VCKService.__Delegate_OnDisconnected), form, "VCKService_OnDisconnected"), VCKService.__Delegate_OnDisconnected)
    End Sub

    Private Shared Function Ui(Of T)(ByVal form As Form, ByVal f As Func(Of T)) As T
        Return CType(form.Invoke(f), T)
    End Function

    Private Shared Function Control(Of T)(ByVal form As Form, ByVal name As String) As T
        Return CType(form.GetType().GetProperty(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form, Nothing), T)
    End Function

    Private Shared Sub Esperar(ByVal condicion As Func(Of Boolean), Optional ByVal ms As Integer = 5000)
        Dim reloj As Stopwatch = Stopwatch.StartNew()
        While Not condicion()
            Assert.True(reloj.ElapsedMilliseconds < ms, "timed out")
            Thread.Sleep(20)
        End While
    End Sub

    Private Shared Function Habilitados(ByVal form As FormMain) As Boolean()
        Return Ui(form, Function() New Boolean() {
            Control(Of Button)(form, "B_VCK_Cargar").Enabled, Control(Of Button)(form, "B_VCK_Descargar").Enabled,
            Control(Of Button)(form, "B_VCK_FDR_Borrar").Enabled, Control(Of Button)(form, "B_VCK_FDR_Descargar").Enabled,
            Control(Of GroupBox)(form, "GB_Fecha").Enabled})
    End Function

    Private Shared Function Conectado(ByVal form As FormMain) As Boolean
        Return Ui(form, Function() Control(Of Label)(form, "L_Conectado").Visible AndAlso Not Control(Of Label)(form, "L_Desconectado").Visible)
    End Function

    <Fact>
    Public Sub StartsDisconnectedThenFollowsTheDevice()
        Dim form As FormMain = Abrir()
        Try
            Assert.Equal("Transfer 2.2", Ui(form, Function() form.Text))
            Assert.NotNull(Ui(form, Function() form.Icon))
            Dim desconectada As Image = Ui(form, Function() Control(Of PictureBox)(form, "PB_Estado").Image)
            Assert.NotNull(desconectada)
            Assert.False(Conectado(form))
            Assert.Equal({False, False, False, False, False}, Habilitados(form))

            Enchufar(-3600)
            Esperar(Function() Conectado(form), 1000)
            Assert.Equal({True, True, True, True, True}, Habilitados(form))
            Assert.NotSame(desconectada, Ui(form, Function() Control(Of PictureBox)(form, "PB_Estado").Image))
            Dim hora As Date = Date.Now.AddHours(-1)
            Esperar(Function() Ui(form, Function() Control(Of Label)(form, "L_Fecha").Text).StartsWith(hora.ToShortDateString))
            Dim primera As String = Ui(form, Function() Control(Of Label)(form, "L_Fecha").Text)
            Esperar(Function() Ui(form, Function() Control(Of Label)(form, "L_Fecha").Text) <> primera, 2500)

            File.Delete(Imagen)
            Esperar(Function() Not Conectado(form), 1000)
            Enchufar()
            Assert.Equal({False, False, False, False, False}, Habilitados(form))
            Assert.Equal("", Ui(form, Function() Control(Of Label)(form, "L_Fecha").Text))
        Finally
            Cerrar(form)
        End Try
    End Sub

    <Fact>
    Public Sub PropiedadesShowsTheDeviceIdent()
        Dim form As FormMain = Abrir()
        Enchufar()
        Try
            Esperar(Function() Conectado(form))
            Dim abrir() As Action = {
                Sub() Control(Of MenuItem)(form, "MI_VckPropiedades").PerformClick(),
                Sub() GetType(Control).GetMethod("OnDoubleClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Control(Of PictureBox)(form, "PB_Estado"), {EventArgs.Empty})}
            For Each accion As Action In abrir
                form.BeginInvoke(accion)
                Dim vck As FormVck = Nothing
                Esperar(Function()
                            vck = Ui(form, Function() Application.OpenForms.OfType(Of FormVck)().FirstOrDefault())
                            Return vck IsNot Nothing AndAlso Ui(vck, Function() vck.Visible)
                        End Function)
                Dim textos() As String = Ui(vck, Function() {"TB_SoftwareName", "TB_SoftwareVersion", "TB_HardwareName", "TB_HardwareVersion", "TB_VCSerialNumber"}.Select(Function(n) Control(Of TextBox)(vck, n).Text).ToArray())
                Assert.Equal({"FW-T", "42", "VCK-T", "3", "9876-54321"}, textos)
                vck.Invoke(New MethodInvoker(AddressOf vck.Close))
            Next
        Finally
            Cerrar(form)
        End Try
    End Sub

    <Fact>
    Public Sub AjustarSetsTheDeviceClockToThePcs()
        Dim form As FormMain = Abrir()
        Enchufar(5 * 3600)
        Try
            Esperar(Function() Conectado(form))
            form.Invoke(New MethodInvoker(AddressOf Control(Of Button)(form, "B_Fecha").PerformClick))
            Esperar(Function()
                        Dim texto As String = Ui(form, Function() Control(Of Label)(form, "L_Fecha").Text)
                        Return {-1, 0, 1}.Any(Function(s) texto.EndsWith(Date.Now.AddSeconds(s).ToLongTimeString))
                    End Function, 2000)
            Assert.InRange(Math.Abs((VCKService.Fecha - Date.UtcNow).TotalSeconds), 0, 2)
        Finally
            Cerrar(form)
        End Try
    End Sub

    <Fact>
    Public Sub CerrarClosesTheFormAndStopsTheService()
        Dim form As FormMain = Abrir()
        Enchufar()
        Esperar(Function() Conectado(form))
        form.Invoke(New MethodInvoker(AddressOf Control(Of Button)(form, "B_Cerrar").PerformClick))
        Esperar(Function() form.IsDisposed)
        Soltar(form)
        ' With the service loop stopped, nothing notices the device going.
        File.Delete(Imagen)
        Thread.Sleep(500)
        Assert.True(VCKService.Conectado)
    End Sub

    <Fact>
    Public Sub SerialNumbersFromOneHundredThousandShowAsTwoBlocks()
        Assert.Equal("99999", TextoService.NumeroDeSerieToString(99999))
        Assert.Equal("0001-00000", TextoService.NumeroDeSerieToString(100000))
        Assert.Equal("9876-54321", TextoService.NumeroDeSerieToString(987654321))
    End Sub

End Class
