Imports System.Threading
Imports System.ComponentModel
Imports System.IO

Imports Dalnolix.VibraCHECK
Imports Dalnolix.VibraCHECK.Service.VCKService

Public Class FormUpLoadProgress

    ''' <summary>
    ''' Starts True so the form can close freely until UpLoadInitToFile succeeds.
    ''' </summary>
    Private m_UpLoadFinish As Boolean = True
    Private m_CloseLock As String = "VCKCloseLock"
    Private m_Tick As Integer = 0
    Private m_Tiempo As Integer = 0
    Private m_FileName As String

#Region "Constructor"

    Public Sub New(ByVal FileName As String)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        m_FileName = FileName

    End Sub

#End Region

#Region " Variables "

    Private m_FyHEvent As AutoResetEvent = New AutoResetEvent(False)
    Private m_FyHError As Boolean = False
    Private m_FyHUpLoad As Boolean = False

#End Region

#Region " Form Events "

    Private Sub FormUpLoadProgress_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        AddHandler Dalnolix.VibraCHECK.Service.VCKService.OnULFechayHoraError, AddressOf Me.VCKService_OnULFechayHoraError
        AddHandler Dalnolix.VibraCHECK.Service.VCKService.OnULProgress, AddressOf Me.VCKService_OnULProgress
        AddHandler Dalnolix.VibraCHECK.Service.VCKService.OnULAnalisisInit, AddressOf Me.VCKService_OnULAnalisisInit
        AddHandler Dalnolix.VibraCHECK.Service.VCKService.OnULFinish, AddressOf Me.VCKService_OnULFinish

        ' Show the window before UpLoadInitToFile runs, so it is already visible during the start
        ' and behind any error message.
        Me.Show()

        Dim result As Boolean = False

        SyncLock (m_CloseLock)
            result = Dalnolix.VibraCHECK.Service.VCKService.UpLoadInitToFile(m_FileName)
            If (result) Then
                m_UpLoadFinish = False
            End If
        End SyncLock

        ' On failure m_UpLoadFinish is still True, so Closing does not cancel this Close.
        If Not (result) Then
            MsgBox("No se pudo iniciar la descarga hacia el archivo", MsgBoxStyle.Critical, "Transfer")
            Me.Close()
            Return
        End If

        Me.Timer.Start()
        Me.L_Detalle.Text = "Descargando Mediciones"

    End Sub

    ''' <summary>
    ''' The service events are Shared, so without removing the handlers the service would keep
    ''' calling into this closed form.
    ''' </summary>
    Private Sub FormUpLoadProgress_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        Me.Timer.Stop()
        RemoveHandler Dalnolix.VibraCHECK.Service.VCKService.OnULFechayHoraError, AddressOf Me.VCKService_OnULFechayHoraError
        RemoveHandler Dalnolix.VibraCHECK.Service.VCKService.OnULProgress, AddressOf Me.VCKService_OnULProgress
        RemoveHandler Dalnolix.VibraCHECK.Service.VCKService.OnULAnalisisInit, AddressOf Me.VCKService_OnULAnalisisInit
        RemoveHandler Dalnolix.VibraCHECK.Service.VCKService.OnULFinish, AddressOf Me.VCKService_OnULFinish
    End Sub

    Private Sub FormUpLoadProgress_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles MyBase.Closing

        Dim preguntar As Boolean
        SyncLock (m_CloseLock)
            preguntar = Not m_UpLoadFinish
        End SyncLock

        If (preguntar) Then

            ' While the upload runs, closing is always refused. Answering Yes only requests a
            ' cancel, and OnULFinish later lets Timer_Tick close the form or leave it open. The
            ' question is asked outside the lock, so OnULFinish never waits for the answer, and with
            ' the timer stopped, so a finish meanwhile is acted on once it is answered.
            e.Cancel = True
            Me.Timer.Stop()

            If (MsgBox("¿Desea cancelar la descarga?", MsgBoxStyle.YesNo, "Transfer") = MsgBoxResult.Yes) Then
                Dalnolix.VibraCHECK.Service.VCKService.UpLoadCancel()
            End If

            Me.Timer.Start()

        ElseIf (Me.Timer.Enabled) Then
            ' Finished, but Timer_Tick has not shown the result yet: it does that first.
            e.Cancel = True
        End If

    End Sub

#End Region

#Region " Button's Events "

    Private Sub B_Cancelar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles B_Cancelar.Click
        Me.Close()
    End Sub

    Private Sub B_Detalle_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles B_Detalle.Click
        Dim Form As Form = New FormUpLoadDetalle()
        Form.ShowDialog()
        Form.Dispose()
    End Sub

#End Region

#Region " Timer's Events "

    Private Sub Timer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer.Tick

        If (m_UpLoadFinish) Then

            Me.Timer.Stop()
            Me.L_Detalle.Text = "Descarga Terminada"

            ' A cancelled upload closes the form without a message. Any other result leaves it open
            ' with Cerrar and Detalle enabled.
            If (Dalnolix.VibraCHECK.Service.VCKService.UpLoadResultado() <> EResult.Cancel) Then

                Me.Activate()

                Select Case (Dalnolix.VibraCHECK.Service.VCKService.UpLoadResultado())
                    Case EResult.FileErr
                        MsgBox("No se pudo leer el archivo " & Path.GetFileName(m_FileName), MsgBoxStyle.Information, "Transfer")
                    Case EResult.ComErr
                        MsgBox("No se pudo completar la descarga del VibraCHECK," & vbCrLf & "por problemas en la comunicación", MsgBoxStyle.Critical, "Transfer")
                    Case EResult.OK
                        MsgBox("Se ha descargado el VibraCHECK satisfactoriamente", MsgBoxStyle.Information, "Transfer")
                End Select

                Me.B_Cancelar.Text = "Cerrar"
                Me.B_Detalle.Enabled = True

            Else
                Me.Close()
            End If

        ElseIf (m_FyHError) Then

            m_FyHError = False
            Me.Activate()

            Dim Form As New FormFecha
            If Form.ShowDialog = Windows.Forms.DialogResult.OK Then
                ' Set m_FyHUpLoad before m_FyHEvent.Set(), because the waiting callback reads it
                ' as soon as it wakes and cancels the upload when it is False.
                m_FyHUpLoad = True
                Dalnolix.VibraCHECK.Service.VCKService.UpLoadFdrSetFecha(Form.Fecha)
            Else
                m_FyHUpLoad = False
            End If
            Form.Dispose()

            ' Aviso que termine de actualizar la fecha o que decidi cancelar
            m_FyHEvent.Set()

        End If

        ' Ordeno los tics
        m_Tick += Timer.Interval

        ' Each full 1000 ms adds one second and keeps the remainder. With a 300 ms interval, the
        ' fourth tick reaches 1200, counts one second and carries 200.
        If (m_Tick >= 1000) Then
            m_Tick -= 1000
            m_Tiempo += 1
        End If

    End Sub

#End Region

#Region "Callback's Progress"

    ''' <summary>
    ''' Runs on the service's thread and blocks it until Timer_Tick has shown FormFecha and set
    ''' m_FyHEvent. It must not be raised on the UI thread, or WaitOne would stop the timer that
    ''' releases it.
    ''' </summary>
    Private Sub VCKService_OnULFechayHoraError()

        ' Aviso que hay un error
        m_FyHError = True

        ' Me quedo suspendido hasta que terminen de actualizar la fecha o cancele
        m_FyHEvent.WaitOne()

        If (m_FyHUpLoad = False) Then
            Dalnolix.VibraCHECK.Service.VCKService.UpLoadCancel()
        End If

    End Sub

    Private Sub VCKService_OnULProgress(ByVal Value As Integer)

        ' Raised on the service's thread: the controls are set on the form's own.
        If (Me.InvokeRequired) Then
            Me.Invoke(New Dalnolix.VibraCHECK.Service.VCKService.__Delegate_OnULProgress(AddressOf Me.VCKService_OnULProgress), Value)
            Return
        End If

        ' ProgressBar.Value throws outside Minimum..Maximum (0..100 here), so out-of-range values
        ' are clamped.
        If (Value < 0) Then
            Me.PB_Porcentaje.Value = 0
        ElseIf (Value > 100) Then
            Me.PB_Porcentaje.Value = 100
        Else
            Me.PB_Porcentaje.Value = Value
        End If

        Me.L_Porcentaje.Text = Me.PB_Porcentaje.Value.ToString + "%"

        ' The time stays blank until the first second, and minutes are not capped: 3725 s shows
        ' "62:05".
        If (m_Tiempo > 0) Then

            Dim Segundos As Integer = m_Tiempo Mod 60
            Dim Minutos As Integer = m_Tiempo \ 60

            Me.L_Tiempo.Text = Minutos.ToString("00") + ":" + Segundos.ToString("00")

        End If

    End Sub

    Private Sub VCKService_OnULAnalisisInit(ByVal AnlIdx As Integer, ByVal AnlCant As Integer)
        If (Me.InvokeRequired) Then
            Me.Invoke(New Dalnolix.VibraCHECK.Service.VCKService.__Delegate_OnULAnalisisInit(AddressOf Me.VCKService_OnULAnalisisInit), AnlIdx, AnlCant)
            Return
        End If
        Me.L_Detalle.Text = "Descargando Análisis " + AnlIdx.ToString + " de " + AnlCant.ToString
    End Sub

    Private Sub VCKService_OnULFinish()
        SyncLock (m_CloseLock)
            m_UpLoadFinish = True
        End SyncLock
    End Sub

#End Region

End Class
