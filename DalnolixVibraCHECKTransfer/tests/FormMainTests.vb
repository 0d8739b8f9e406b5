Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports Dalnolix.VibraCHECK.Service

''' <summary>
''' The program as a person uses it: FormMain on a UI thread of its own, as Sub Main runs it, with
''' the device stand-in's image named by VCK_DEVICE.
''' </summary>
Public Class FormMainTests

    ''' <summary>
    ''' The image path carries the process id, so test runs in separate processes each get their own
    ''' device file.
    ''' </summary>
    Private Shared ReadOnly Imagen As String = Path.Combine(Path.GetTempPath(), "vck-forms-" & Process.GetCurrentProcess().Id & ".vck")

    ''' <summary>
    ''' Setting VCK_DEVICE here means it is set before any test in the class runs, so every FormMain
    ''' created by Abrir reads this one path.
    ''' </summary>
    Shared Sub New()
        Environment.SetEnvironmentVariable("VCK_DEVICE", Imagen)
    End Sub

    ''' <summary>Ident (serial 987654321, firmware 42) and a clock off the PC's by reloj seconds.</summary>
    Private Shared Sub Enchufar(Optional ByVal reloj As Integer = 0)
        ' The image is 65536 bytes (indices 0 to &HFFFF). Bytes 0-4 hold "VCK-T", byte 8 holds 3,
        ' bytes 9-12 hold "FW-T" and byte 17 holds 42. PropiedadesShowsTheDeviceIdent expects
        ' exactly these values back.
        Dim m(&HFFFF) As Byte
        Text.Encoding.ASCII.GetBytes("VCK-T").CopyTo(m, 0)
        m(8) = 3
        Text.Encoding.ASCII.GetBytes("FW-T").CopyTo(m, 9)
        m(17) = 42
        ' Both the serial (bytes 18-21) and the clock offset (bytes 22-25) are written most
        ' significant byte first. For example, 987654321 = &H3ADE68B1, so m(18)=&H3A and
        ' m(21)=&HB1. A reloj of -3600 is written in two's complement as FF FF F1 F0.
        For i As Integer = 0 To 3
            m(21 - i) = CByte((987654321 >> (8 * i)) And &HFF)
            m(25 - i) = CByte((reloj >> (8 * i)) And &HFF)
        Next
        File.WriteAllBytes(Imagen, m)
    End Sub

    ''' <summary>Starts the program with the device unplugged.</summary>
    Private Shared Function Abrir() As FormMain
        ' Deleting the image first means the form always starts with no device present, whatever
        ' the previous test left behind.
        File.Delete(Imagen)
        Dim form As FormMain = Nothing
        Dim listo As New ManualResetEvent(False)
        ' FormMain gets its own thread with its own message loop, the way Sub Main runs it. The
        ' test thread then reaches the form only through Invoke and BeginInvoke.
        Dim hilo As New Thread(Sub()
                                   form = New FormMain()
                                   AddHandler form.Shown, Sub() listo.Set()
                                   Application.Run(form)
                               End Sub)
        ' As a background thread, a form that never closes cannot keep the test process alive.
        hilo.IsBackground = True
        hilo.Start()
        ' Shown is raised only after the constructor has assigned form, so once the event is set
        ' the returned variable is filled in. The check fails if the form is not shown within 10
        ' seconds.
        Assert.True(listo.WaitOne(10000))
        Return form
    End Function

    ''' <summary>Unplugs the device, then closes as Cerrar does.</summary>
    Private Shared Sub Cerrar(ByVal form As FormMain)
        ' The form is closed only after the service reports the device gone, so every test ends
        ' from the disconnected state.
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
        ' Each handler is rebuilt as a new delegate bound to this form and the named method.
        ' Because delegates with the same target and method compare equal, RemoveHandler detaches
        ' the original subscriptions. Without this, the service's events would keep calling into
        ' disposed forms in later tests.
        Thread.Sleep(400)
        RemoveHandler VCKService.OnConnected, CType([Delegate].CreateDelegate(GetType(VCKService.__Delegate_OnConnected), form, "VCKService_OnConnected"), VCKService.__Delegate_OnConnected)
        RemoveHandler VCKService.OnDisconnected, CType([Delegate].CreateDelegate(GetType(VCKService.__Delegate_OnDisconnected), form, "VCKService_OnDisconnected"), VCKService.__Delegate_OnDisconnected)
    End Sub

    ''' <summary>
    ''' Invoke runs f on the form's UI thread and blocks until it returns, so control state is never
    ''' read from the test thread.
    ''' </summary>
    Private Shared Function Ui(Of T)(ByVal form As Form, ByVal f As Func(Of T)) As T
        Return CType(form.Invoke(f), T)
    End Function

    ''' <summary>
    ''' Controls are read through a non-public instance property with the given name. A wrong name
    ''' makes GetProperty return Nothing, and the call then throws.
    ''' </summary>
    Private Shared Function Control(Of T)(ByVal form As Form, ByVal name As String) As T
        Return CType(form.GetType().GetProperty(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form, Nothing), T)
    End Function

    ''' <summary>
    ''' The condition is polled every 20 ms. The test fails with "timed out" once ms milliseconds
    ''' (5000 by default) have passed without it holding.
    ''' </summary>
    Private Shared Sub Esperar(ByVal condicion As Func(Of Boolean), Optional ByVal ms As Integer = 5000)
        Dim reloj As Stopwatch = Stopwatch.StartNew()
        While Not condicion()
            Assert.True(reloj.ElapsedMilliseconds < ms, "timed out")
            Thread.Sleep(20)
        End While
    End Sub

    ''' <summary>
    ''' The flags come in a fixed order: Cargar, Descargar, FDR_Borrar, FDR_Descargar, then the
    ''' GB_Fecha group.
    ''' </summary>
    Private Shared Function Habilitados(ByVal form As FormMain) As Boolean()
        Return Ui(form, Function() New Boolean() {
            Control(Of Button)(form, "B_VCK_Cargar").Enabled, Control(Of Button)(form, "B_VCK_Descargar").Enabled,
            Control(Of Button)(form, "B_VCK_FDR_Borrar").Enabled, Control(Of Button)(form, "B_VCK_FDR_Descargar").Enabled,
            Control(Of GroupBox)(form, "GB_Fecha").Enabled})
    End Function

    ''' <summary>
    ''' The form counts as connected only if L_Conectado is visible and L_Desconectado is hidden. A
    ''' moment where both labels show does not count.
    ''' </summary>
    Private Shared Function Conectado(ByVal form As FormMain) As Boolean
        Return Ui(form, Function() Control(Of Label)(form, "L_Conectado").Visible AndAlso Not Control(Of Label)(form, "L_Desconectado").Visible)
    End Function

    <Fact>
    Public Sub StartsDisconnectedThenFollowsTheDevice()
        Dim form As FormMain = Abrir()
        Try
            Assert.Equal("Transfer 2.2", Ui(form, Function() form.Text))
            Assert.NotNull(Ui(form, Function() form.Icon))
            ' The disconnected image is kept so it can later be checked against the connected one
            ' by reference.
            Dim desconectada As Image = Ui(form, Function() Control(Of PictureBox)(form, "PB_Estado").Image)
            Assert.NotNull(desconectada)
            Assert.False(Conectado(form))
            Assert.Equal({False, False, False, False, False}, Habilitados(form))

            ' Setting the clock 3600 seconds behind the PC should make the shown date match the
            ' PC's date one hour earlier. This matters just after midnight, when that hour falls
            ' on the day before.
            Enchufar(-3600)
            Esperar(Function() Conectado(form), 1000)
            Assert.Equal({True, True, True, True, True}, Habilitados(form))
            Assert.NotSame(desconectada, Ui(form, Function() Control(Of PictureBox)(form, "PB_Estado").Image))
            Dim hora As Date = Date.Now.AddHours(-1)
            Esperar(Function() Ui(form, Function() Control(Of Label)(form, "L_Fecha").Text).StartsWith(hora.ToShortDateString))
            Dim primera As String = Ui(form, Function() Control(Of Label)(form, "L_Fecha").Text)
            ' The label changing within 2.5 seconds shows that the device time is refreshed
            ' periodically, not read once.
            Esperar(Function() Ui(form, Function() Control(Of Label)(form, "L_Fecha").Text) <> primera, 2500)

            File.Delete(Imagen)
            Esperar(Function() Not Conectado(form), 1000)
            ' Plugging back in and checking straight away reads the state the disconnect left: all
            ' controls off and the date cleared.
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
            ' The properties form can be opened two ways: the menu item, and a double-click on the
            ' status picture. The double-click is sent by calling the protected
            ' Control.OnDoubleClick through reflection.
            Dim abrir() As Action = {
                Sub() Control(Of MenuItem)(form, "MI_VckPropiedades").PerformClick(),
                Sub() GetType(Control).GetMethod("OnDoubleClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Control(Of PictureBox)(form, "PB_Estado"), {EventArgs.Empty})}
            For Each accion As Action In abrir
                ' BeginInvoke returns without waiting for the action to finish, so the test can
                ' poll OpenForms for the FormVck it opens.
                form.BeginInvoke(accion)
                Dim vck As FormVck = Nothing
                Esperar(Function()
                            vck = Ui(form, Function() Application.OpenForms.OfType(Of FormVck)().FirstOrDefault())
                            Return vck IsNot Nothing AndAlso Ui(vck, Function() vck.Visible)
                        End Function)
                Dim textos() As String = Ui(vck, Function() {"TB_SoftwareName", "TB_SoftwareVersion", "TB_HardwareName", "TB_HardwareVersion", "TB_VCSerialNumber"}.Select(Function(n) Control(Of TextBox)(vck, n).Text).ToArray())
                ' The expected texts follow the bytes Enchufar writes. The serial is shown split
                ' as 9876-54321.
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
        ' The device clock starts five hours ahead, so a matching time can only come from B_Fecha.
        Enchufar(5 * 3600)
        Try
            Esperar(Function() Conectado(form))
            form.Invoke(New MethodInvoker(AddressOf Control(Of Button)(form, "B_Fecha").PerformClick))
            Esperar(Function()
                        Dim texto As String = Ui(form, Function() Control(Of Label)(form, "L_Fecha").Text)
                        ' A window of plus or minus one second allows for the tick between the
                        ' click and the read. The next check shows that VCKService.Fecha is
                        ' compared against UTC.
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
        ' PerformClick is run on the form's thread. Disposal of the form shows that Cerrar both
        ' closed it and let its message loop end.
        form.Invoke(New MethodInvoker(AddressOf Control(Of Button)(form, "B_Cerrar").PerformClick))
        Esperar(Function() form.IsDisposed)
        Soltar(form)
        ' With the service loop stopped, nothing notices the device going.
        File.Delete(Imagen)
        ' Half a second is longer than the first test allowed a running service loop to notice a
        ' removed image.
        Thread.Sleep(500)
        Assert.True(VCKService.Conectado)
    End Sub

    <Fact>
    Public Sub SerialNumbersFromOneHundredThousandShowAsTwoBlocks()
        Assert.Equal("99999", TextoService.NumeroDeSerieToString(99999))
        ' Values from 100000 up are split into the value divided by 100000, padded to four digits,
        ' and the remainder, padded to five. So 100000 becomes 0001-00000.
        Assert.Equal("0001-00000", TextoService.NumeroDeSerieToString(100000))
        Assert.Equal("9876-54321", TextoService.NumeroDeSerieToString(987654321))
    End Sub

    ''' <summary>The sample device image, its clock set to the PC's.</summary>
    Private Shared Sub EnchufarMuestra()
        ' The sample image is read from the working directory. Bytes &H16-&H19 are the clock
        ' offset that Enchufar writes at 22-25, so clearing them puts the device clock on the
        ' PC's.
        Dim m() As Byte = File.ReadAllBytes("sample.vck")
        Array.Clear(m, &H16, 4)
        File.WriteAllBytes(Imagen, m)
    End Sub

    ''' <summary>
    ''' Shared because the label handlers in Mostrar run on whichever thread sets the text. It is
    ''' changed only through Interlocked.
    ''' </summary>
    Private Shared Fuera As Integer

    ''' <summary>
    ''' Shows a progress form over FormMain as its buttons do; the texts the named labels take are
    ''' listed, and Fuera counts those set off the form's thread.
    ''' </summary>
    Private Shared Function Mostrar(ByVal main As FormMain, ByVal progreso As Form, ByVal ParamArray etiquetas() As String) As List(Of String)
        Dim textos As New List(Of String)
        ' The counter is reset for each progress form. A test's final check of Fuera = 0 therefore
        ' covers only its own dialog.
        Fuera = 0
        main.BeginInvoke(New MethodInvoker(Sub()
                                               ' The handlers are attached on the UI thread before
                                               ' ShowDialog, so no text set while the dialog is
                                               ' open is missed.
                                               For Each nombre As String In etiquetas
                                                   Dim etiqueta As Label = Control(Of Label)(progreso, nombre)
                                                   AddHandler etiqueta.TextChanged, Sub()
                                                                                         ' InvokeRequired is true only when the text was set
                                                                                         ' from a thread other than the label's, which is
                                                                                         ' exactly what Fuera counts.
                                                                                         If etiqueta.InvokeRequired Then Interlocked.Increment(Fuera)
                                                                                         ' The list is filled from the UI thread and possibly
                                                                                         ' others, and the caller reads it while it grows, so
                                                                                         ' every add is locked.
                                                                                         SyncLock textos
                                                                                             textos.Add(etiqueta.Text)
                                                                                         End SyncLock
                                                                                     End Sub
                                               Next
                                               ' ShowDialog runs inside the queued delegate, so the
                                               ' main form's thread stays in the dialog's modal
                                               ' loop until the dialog closes.
                                               progreso.ShowDialog()
                                           End Sub))
        Esperar(Function() Ui(main, Function() progreso.Visible))
        Return textos
    End Function

    ''' <summary>Waits for a message box to show.</summary>
    Private Shared Function Caja(ByVal main As FormMain) As Form
        Dim abierta As Form = Nothing
        Esperar(Function()
                    ' Message boxes are found by their form type name among the open forms. The
                    ' 15-second limit allows for boxes that only appear once a transfer ends.
                    abierta = Ui(main, Function() Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.GetType().Name = "MessageBoxForm" AndAlso f.Visible))
                    Return abierta IsNot Nothing
                End Function, 15000)
        Return abierta
    End Function

    ''' <summary>Presses a message box's button and waits for it to go.</summary>
    Private Shared Sub Responder(ByVal main As FormMain, ByVal caja As Form, ByVal boton As String)
        ' The button is matched by its exact text. First throws if the box has no button with that
        ' text.
        caja.Invoke(New MethodInvoker(Sub() caja.Controls.OfType(Of Button)().First(Function(b) b.Text = boton).PerformClick()))
        Esperar(Function() Ui(main, Function() Not caja.Visible))
    End Sub

    <Fact>
    Public Sub SendingARouteNeverHoldsItsFinishWhileTheCancelQuestionIsOpen()
        Dim main As FormMain = Abrir()
        EnchufarMuestra()
        Try
            Esperar(Function() Conectado(main))
            ' The progress form is created on the UI thread so it belongs to the same thread that
            ' shows it in Mostrar.
            Dim progreso As Form = Ui(main, Function() New FormDownLoadProgress(Path.GetFullPath("ruta.VCR")))
            Dim textos As List(Of String) = Mostrar(main, progreso, "L_Porcentaje")
            Dim terminado As New ManualResetEvent(False)
            ' sinEsperar records whether the finish event fires within 10 seconds while the cancel
            ' question is still open, meaning the transfer was not held by the question.
            Dim alTerminar As VCKService.__Delegate_OnDLFinish = Sub() terminado.Set()
            AddHandler VCKService.OnDLFinish, alTerminar
            main.BeginInvoke(New MethodInvoker(AddressOf Control(Of Button)(progreso, "B_Cancelar").PerformClick))
            Dim pregunta As Form = Caja(main)
            Dim sinEsperar As Boolean = terminado.WaitOne(10000)
            ' The handler is removed before answering, so the shared service event does not keep
            ' this test's delegate.
            RemoveHandler VCKService.OnDLFinish, alTerminar
            ' Answering No keeps the transfer. The next box is the one confirming the end, and it
            ' is answered with OK.
            Responder(main, pregunta, "No")
            Responder(main, Caja(main), "OK")
            Esperar(Function() progreso.IsDisposed OrElse Not Ui(main, Function() progreso.Visible))
            ' The assertions come after both boxes are answered and the dialog is gone, so a
            ' failed check does not leave modal boxes open when Cerrar runs.
            Assert.True(sinEsperar)
            Assert.Equal(VCKService.EResult.OK, VCKService.DownLoadResultado())
            Assert.Contains("100%", textos)
            Assert.Equal(0, Fuera)
        Finally
            Cerrar(main)
        End Try
    End Sub

    <Fact>
    Public Sub DownloadingTheRouteShowsItsStepsOnTheFormsThread()
        Dim main As FormMain = Abrir()
        EnchufarMuestra()
        ' The output file sits next to the image, so it shares the per-process name and the
        ' finally block can remove it.
        Dim archivo As String = Imagen & ".VCD"
        Try
            Esperar(Function() Conectado(main))
            Dim progreso As Form = Ui(main, Function() New FormUpLoadProgress(archivo))
            Dim textos As List(Of String) = Mostrar(main, progreso, "L_Detalle", "L_Porcentaje")
            ' Once the box is answered, B_Cancelar is pressed to close the progress form.
            Responder(main, Caja(main), "OK")
            main.Invoke(New MethodInvoker(AddressOf Control(Of Button)(progreso, "B_Cancelar").PerformClick))
            Esperar(Function() Not Ui(main, Function() progreso.Visible))
            Assert.Equal(VCKService.EResult.OK, VCKService.UpLoadResultado())
            Assert.True(File.Exists(archivo))
            ' The expected step text means the sample image holds three analyses, the last
            ' reported as 3 of 3.
            Assert.Contains("Descargando Análisis 3 de 3", textos)
            Assert.Equal(0, Fuera)
        Finally
            File.Delete(archivo)
            Cerrar(main)
        End Try
    End Sub

    <Fact>
    Public Sub DownloadingTheRecorderShowsItsStepsOnTheFormsThread()
        Dim main As FormMain = Abrir()
        EnchufarMuestra()
        ' CreateDirectory returns the folder even if it already exists. The full path is what the
        ' progress form receives.
        Dim carpeta As String = Directory.CreateDirectory(Imagen & ".fdr").FullName
        Try
            Esperar(Function() Conectado(main))
            Dim progreso As Form = Ui(main, Function() New FormUpLoadFdrProgress(carpeta))
            Dim textos As List(Of String) = Mostrar(main, progreso, "L_Detalle", "L_Porcentaje")
            Responder(main, Caja(main), "OK")
            Esperar(Function() Not Ui(main, Function() progreso.Visible))
            ' Four files are expected in the folder. The step text shows the sample's first ODS
            ' test with three measurements.
            Assert.Equal(4, Directory.GetFiles(carpeta).Length)
            Assert.Contains("Descargando Ensayo ODS #1 (3 mediciones)", textos)
            Assert.Equal(0, Fuera)
        Finally
            ' The folder is deleted recursively, so the files from the download go with it.
            Directory.Delete(carpeta, True)
            Cerrar(main)
        End Try
    End Sub

End Class
