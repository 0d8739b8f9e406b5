' Shows a window that runs a VibraCHECK download through VCKService into a given folder and
' reports its progress and result. Load subscribes to the service's callbacks and starts both the
' download and a timer. Callbacks raised on the service's thread update the labels by re-invoking
' themselves on the form's thread. The finish and date-error callbacks only set flags, which
' Timer_Tick polls; Timer_Tick also counts the elapsed seconds and shows the final result before
' closing. m_CloseLock guards the finish flag shared by Load, Closing and the finish callback, and
' Closed removes each handler that Load added.
Imports Dalnolix.VibraCHECK.Service

Public Class FormUpLoadFdrProgress

    ''' <summary>
    ''' The path is only stored here; Load passes it to UpLoadFdrInit.
    ''' </summary>
    Public Sub New(ByVal Path As String)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        m_Path = Path
    End Sub

    Private Sub FormUpLoadFdrProgress_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Handles a las Callback del Service
        AddHandler VCKService.OnULFdrFechayHoraError, AddressOf VCKService_OnULFdrFechayHoraError
        AddHandler VCKService.OnULFdrProgress, AddressOf VCKService_OnULFdrProgress
        AddHandler VCKService.OnULFdrAnalisisInit, AddressOf VCKService_OnULFdrAnalisisInit
        AddHandler VCKService.OnULFdrTendenciasInit, AddressOf VCKService_OnULFdrTendenciasInit
        AddHandler VCKService.OnULFdrOdsInit, AddressOf VCKService_OnULFdrOdsInit
        AddHandler VCKService.OnULFdrFinish, AddressOf VCKService_OnULFdrFinish
        ' The window is put on screen before UpLoadFdrInit runs, rather than after Load returns.
        Show()

        Dim Result As Boolean = False

        'Iniciar la descarga del VibraCHECK
        SyncLock m_CloseLock
            ' Init and the reset of the flag share one lock. A finish callback that another thread
            ' raises during Init waits for the lock, so its True is not overwritten by the False
            ' set afterwards.
            Result = VCKService.UpLoadFdrInit(m_Path)
            If Result Then m_UpLoadFdrFinish = False
        End SyncLock

        If Not Result Then
            'No se pudo iniciar la descarga
            MsgBox("No se pudo iniciar la descarga de las mediciones del VibraCHECK", MsgBoxStyle.Critical, "Transfer")
            ' m_UpLoadFdrFinish is still True and the timer is stopped here, so Closing neither
            ' asks nor cancels and the form closes at once.
            Close()
        Else
            'Iniciar el timer
            Timer.Start()
        End If

    End Sub

    Private Sub FormUpLoadFdrProgress_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed

        ' Stopping the timer first keeps Timer_Tick from running on the closed form.
        Timer.Stop()

        'Remueve los Handles a las Callback del Service
        RemoveHandler VCKService.OnULFdrFechayHoraError, AddressOf VCKService_OnULFdrFechayHoraError
        RemoveHandler VCKService.OnULFdrProgress, AddressOf VCKService_OnULFdrProgress
        RemoveHandler VCKService.OnULFdrAnalisisInit, AddressOf VCKService_OnULFdrAnalisisInit
        RemoveHandler VCKService.OnULFdrTendenciasInit, AddressOf VCKService_OnULFdrTendenciasInit
        RemoveHandler VCKService.OnULFdrOdsInit, AddressOf VCKService_OnULFdrOdsInit
        RemoveHandler VCKService.OnULFdrFinish, AddressOf VCKService_OnULFdrFinish

    End Sub

    Private Sub FormUpLoadFdrProgress_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing

        Dim Preguntar As Boolean
        SyncLock m_CloseLock
            Preguntar = Not m_UpLoadFdrFinish
        End SyncLock

        ' While the download runs, the form never closes here. A Yes only asks the service to
        ' cancel, and the form closes from Timer_Tick once the finish callback arrives. The question
        ' is asked outside the lock, so the finish callback never waits for the answer, and with the
        ' timer stopped, so a finish meanwhile is acted on once it is answered.
        If Preguntar Then
            e.Cancel = True
            Timer.Stop()
            If MsgBox("¿Desea cancelar la descarga?", MsgBoxStyle.YesNo, "Transfer") = MsgBoxResult.Yes Then
                VCKService.UpLoadFdrCancel()
            End If
            Timer.Start()
        ElseIf Timer.Enabled Then
            ' Finished, but Timer_Tick has not shown the result yet: it does, then closes the form.
            e.Cancel = True
        End If

    End Sub

    Private Sub B_Cancelar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles B_Cancelar.Click

        Close()

    End Sub

    Private Sub Timer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer.Tick

        ' The finish flag is checked first, so a finished download is reported and closed even if
        ' a date request is pending.
        If m_UpLoadFdrFinish Then

            Timer.Stop()

            L_Detalle.Text = "Descarga Terminada"

            ' A cancelled download ends without a message. Every other result brings the form
            ' forward and is reported.
            If VCKService.UpLoadFdrResultado() <> VCKService.EResult.Cancel Then
                Activate()

                Select Case VCKService.UpLoadFdrResultado()
                    Case VCKService.EResult.VersionErr
                        MsgBox("Instale la última versión del Transfer para poder descargar el VibraCHECK", MsgBoxStyle.Critical, "Transfer")

                    Case VCKService.EResult.ComErr
                        MsgBox("No se pudo completar la descarga del VibraCHECK," & vbNewLine & _
                               "por problemas en la comunicación", MsgBoxStyle.Critical, "Transfer")

                    Case VCKService.EResult.OK
                        ' Within OK, the count of files that could not be saved selects the
                        ' message. For example, with UpLoadFdrCount 3 and UpLoadFdrErrorCount 1,
                        ' the message says 1 of the 3 files could not be saved.
                        If VCKService.UpLoadFdrErrorCount = 0 Then
                            If VCKService.UpLoadFdrCount = 0 Then
                                MsgBox("No hay archivos disponibles para descargar del VibraCHECK", MsgBoxStyle.Information, "Transfer")
                            ElseIf VCKService.UpLoadFdrCount = 1 Then
                                MsgBox("Se ha descargado 1 archivo satisfactoriamente", MsgBoxStyle.Information, "Transfer")
                            Else
                                MsgBox("Se han descargado " & VCKService.UpLoadFdrCount.ToString & " archivos satisfactoriamente", MsgBoxStyle.Information, "Transfer")
                            End If
                        Else
                            ' With one file and any error, the single-file wording is used instead
                            ' of the counts.
                            If VCKService.UpLoadFdrCount = 1 Then
                                MsgBox("No se ha podido guardar el archivo que se ha descargado." & vbNewLine & vbNewLine & _
                                       "Compruebe que el archivo no están siendo utilizado por otra aplicación." & vbNewLine & _
                                       "Compruebe que tiene suficiente espacio en el disco" & vbNewLine & _
                                       "Seleccione una nueva carpeta para realizar la descarga.", MsgBoxStyle.Critical, "Transfer")
                            Else
                                MsgBox("No se han podido guardar " & VCKService.UpLoadFdrErrorCount.ToString() & " de los " & VCKService.UpLoadFdrCount.ToString & " archivos disponibles." & vbNewLine & vbNewLine & _
                                       "Compruebe que los archivos no están siendo utilizados por otra aplicación." & vbNewLine & _
                                       "Compruebe que tiene suficiente espacio en el disco." & vbNewLine & _
                                       "Seleccione una nueva carpeta para realizar la descarga.", MsgBoxStyle.Critical, "Transfer")
                            End If
                        End If
                End Select

            End If

            ' The timer is stopped and the finish flag is set, so Closing lets this Close through.
            Close()

        ElseIf m_FyHError Then

            ' The flag is cleared before the modal dialog because the timer keeps ticking while
            ' the dialog is open, and a set flag would open a second dialog.
            m_FyHError = False

            Activate()
            Dim Form As New FormFecha
            If Form.ShowDialog = Windows.Forms.DialogResult.OK Then
                m_FyHUpLoad = True
                VCKService.UpLoadFdrSetFecha(Form.Fecha)
            Else
                m_FyHUpLoad = False
            End If
            Form.Dispose()
            ' m_FyHUpLoad is written before the event is set, so the waiting callback reads the
            ' user's choice when it wakes.
            m_FyHEvent.Set()

        Else

            ' Interval milliseconds are added until a full second is reached, and the remainder is
            ' carried. With a 300 ms interval, the fourth tick reaches 1200, adds one second and
            ' keeps 200.
            m_Tick = m_Tick + Timer.Interval
            If m_Tick < 1000 Then Exit Sub
            m_Tick = m_Tick - 1000

            m_Tiempo = m_Tiempo + 1

        End If

    End Sub

    ' ========================================================================
    '                           CALLBACKS 
    ' ========================================================================
#Region " - Callback Methods - "

    Private Sub VCKService_OnULFdrFechayHoraError()

        'Lanza el evento para cargar la Fecha y Hora
        m_FyHError = True
        ' This blocks the service's thread until Timer_Tick has shown the date dialog and set the
        ' event. The AutoResetEvent resets itself, so a later request waits again.
        m_FyHEvent.WaitOne()

        If Not m_FyHUpLoad Then
            ' If the user did not supply a date, the download is cancelled. It then ends through
            ' the finish callback with a Cancel result, which shows no message.
            VCKService.UpLoadFdrCancel()
        End If

    End Sub

    Private Sub VCKService_OnULFdrProgress(ByVal Value As Integer)

        ' Raised on the service's thread: the controls are set on the form's own.
        If InvokeRequired Then
            ' Invoke runs this same method on the form's thread and blocks the service's thread
            ' until it returns.
            Invoke(New VCKService.__Delegate_OnULFdrProgress(AddressOf VCKService_OnULFdrProgress), Value)
            Exit Sub
        End If

        'Establece el Valor en el control
        If Value < 0 Then
            PB_Porcentaje.Value = 0
        ElseIf Value > 100 Then
            PB_Porcentaje.Value = 100
        Else
            PB_Porcentaje.Value = Value
        End If

        'Coloca el Valor en el letrero
        L_Porcentaje.Text = PB_Porcentaje.Value.ToString & "%"

        'Calcula y coloca el tiempo
        If m_Tiempo > 0 Then
            Dim Segundos As Integer
            Dim Minutos As Integer
            Segundos = m_Tiempo Mod 60
            Minutos = m_Tiempo \ 60
            L_Tiempo.Text = Minutos.ToString("00") & ":" & Segundos.ToString("00")
        End If

    End Sub

    Private Sub VCKService_OnULFdrAnalisisInit(ByVal AnlIdx As Integer, ByVal AnlCant As Integer)

        If InvokeRequired Then
            Invoke(New VCKService.__Delegate_OnULFdrAnalisisInit(AddressOf VCKService_OnULFdrAnalisisInit), AnlIdx, AnlCant)
            Exit Sub
        End If

        L_Detalle.Text = "Descargando Análisis " & AnlIdx.ToString & " de " & AnlCant.ToString

    End Sub

    Private Sub VCKService_OnULFdrTendenciasInit()

        If InvokeRequired Then
            Invoke(New VCKService.__Delegate_OnULFdrTendenciasInit(AddressOf VCKService_OnULFdrTendenciasInit))
            Exit Sub
        End If

        L_Detalle.Text = "Descargando Tendencias"

    End Sub

    Private Sub VCKService_OnULFdrOdsInit(ByVal OdsIdx As Integer, ByVal CantMed As Integer)

        If InvokeRequired Then
            Invoke(New VCKService.__Delegate_OnULFdrOdsInit(AddressOf VCKService_OnULFdrOdsInit), OdsIdx, CantMed)
            Exit Sub
        End If

        L_Detalle.Text = "Descargando Ensayo ODS #" & OdsIdx.ToString & _
                         " (" & CantMed.ToString & " mediciones)"

    End Sub

    Private Sub VCKService_OnULFdrFinish()

        SyncLock m_CloseLock
            ' The flag is only set here, under the same lock Load and Closing use. Timer_Tick acts
            ' on it on the form's thread.
            m_UpLoadFdrFinish = True
        End SyncLock

    End Sub

#End Region

    ' ========================================================================
    '                           CAMPOS DEL FORMULARIO 
    ' ========================================================================
#Region " - Form Fields - "

    ''' <summary>
    ''' Starts as True, so a close before a successful Init does not ask for confirmation.
    ''' </summary>
    Private m_UpLoadFdrFinish As Boolean = True
    ''' <summary>
    ''' Object locked by Load, Closing and the finish callback around m_UpLoadFdrFinish.
    ''' </summary>
    Private m_CloseLock As String = "VCKCloseLock"
    Private m_Tick As Integer = 0
    ''' <summary>
    ''' Whole seconds elapsed since the timer started, shown by the progress callback.
    ''' </summary>
    Private m_Tiempo As Integer = 0
    Private m_Path As String

    ''' <summary>
    ''' Signalled by Timer_Tick after the date dialog closes, releasing the blocked date-error
    ''' callback.
    ''' </summary>
    Private m_FyHEvent As New System.Threading.AutoResetEvent(False)
    Private m_FyHError As Boolean = False
    ''' <summary>
    ''' True when the user accepted the date dialog. The released callback reads it to decide
    ''' whether to cancel.
    ''' </summary>
    Private m_FyHUpLoad As Boolean = False

#End Region

End Class
