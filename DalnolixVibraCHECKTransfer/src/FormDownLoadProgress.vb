Imports Dalnolix.VibraCHECK.Service
Imports System.ComponentModel

Public Class FormDownLoadProgress

#Region " Windows Form Designer generated code "

    Public Sub New(ByVal FileName As String)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        m_FileName = FileName
        'Add any initialization after the InitializeComponent() call

    End Sub

#End Region

#Region "Variables"

    ''' <summary>
    ''' It starts True so the form can close freely before a transfer has started or when starting
    ''' fails.
    ''' </summary>
    Private m_DownLoadFinish As Boolean = True
    Private m_CloseLock As String = "VCKCloseLock"
    Private m_Tick As Integer = 0
    Private m_Tiempo As Integer = 0
    Private m_FileName As String

#End Region

#Region "Form entry"

    Private Sub FormDownLoadProgress_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        AddHandler Service.VCKService.OnDLProgress, AddressOf VCKService_OnDLProgress
        AddHandler Service.VCKService.OnDLFinish, AddressOf VCKService_OnDLFinish
        Me.Show()
        ' iniciar download del vibracheck
        Dim s_Result As Boolean = False
        ' The finish handler takes the same lock, so a finish raised during the start call is only
        ' recorded after the flag is cleared here, never overwritten.
        SyncLock m_CloseLock
            s_Result = Service.VCKService.DownLoadFromFile(m_FileName)
            If s_Result = True Then
                m_DownLoadFinish = False
            End If
        End SyncLock
        If s_Result = False Then
            MsgBox("No se pudo iniciar del VibraCHECK", MsgBoxStyle.OKOnly Or MsgBoxStyle.Critical, "Transfer")
            Me.Close()
        Else
            Timer.Start()
        End If
    End Sub

    Private Sub FormDownLoadProgress_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        Timer.Stop()
        ' The service events outlive this form, so the handlers are removed here.
        RemoveHandler Service.VCKService.OnDLProgress, AddressOf VCKService_OnDLProgress
        RemoveHandler Service.VCKService.OnDLFinish, AddressOf VCKService_OnDLFinish
    End Sub

    Private Sub FormDownLoadProgress_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Dim s_Preguntar As Boolean
        SyncLock m_CloseLock
            s_Preguntar = Not m_DownLoadFinish
        End SyncLock
        ' While a transfer runs, closing is always refused; answering Yes only requests
        ' cancellation, and the timer closes the form once the finish is flagged. The question is
        ' asked outside the lock, so the finish handler never waits for the answer, and with the
        ' timer stopped, so a finish meanwhile is acted on once it is answered.
        If s_Preguntar Then
            e.Cancel = True
            Timer.Stop()
            If MsgBox("¿Desea cancelar la carga del VibraCHECK?", MsgBoxStyle.YesNo, "Transfer") = MsgBoxResult.Yes Then
                Service.VCKService.DownLoadCancel()
            End If
            Timer.Start()
        ElseIf Timer.Enabled Then
            ' Finished, but the timer has not shown the result yet: it does, then closes the form.
            e.Cancel = True
        End If
    End Sub

#End Region

#Region "Actions"

    Private Sub Timer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer.Tick
        If m_DownLoadFinish = True Then
            Timer.Stop()
            Me.Activate()
            ' download finalizado
            Select Case Service.VCKService.DownLoadResultado()
                Case Service.VCKService.EResult.FileTypeErr
                    MsgBox("El archivo " + IO.Path.GetFileName(m_FileName) + " no es una archivo válido que se pueda enviar al VibraCHECK", MsgBoxStyle.OKOnly Or MsgBoxStyle.Information, "Transfer")
                Case Service.VCKService.EResult.FileErr
                    MsgBox("No se pudo leer el archivo " + IO.Path.GetFileName(m_FileName), MsgBoxStyle.OKOnly Or MsgBoxStyle.Critical, "Transfer")
                Case Service.VCKService.EResult.ComErr
                    MsgBox("No se pudo cargar el VibraCHECK," + vbCrLf + "por problemas en la comunicación", MsgBoxStyle.OKOnly Or MsgBoxStyle.Critical, "Transfer")
                Case Service.VCKService.EResult.OK
                    MsgBox("VibraCHECK cargado", MsgBoxStyle.OKOnly Or MsgBoxStyle.Information, "Transfer")
            End Select
            Me.Close()
        End If
        ' m_Tick keeps the leftover milliseconds, so m_Tiempo counts whole seconds whatever the
        ' interval; with 250 ms, four ticks add one second.
        m_Tick += Timer.Interval
        If m_Tick < 1000 Then Return
        m_Tick -= 1000
        m_Tiempo += 1
    End Sub

    Private Sub B_Cancelar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles B_Cancelar.Click
        Me.Close()
    End Sub

#End Region

#Region "VCKService Events"

    ''' <summary>
    ''' The value is clamped to 0..100 because assigning a value outside the bar's range throws.
    ''' </summary>
    Private Sub VCKService_OnDLProgress(ByVal Value As Integer)
        ' Raised on the service's thread: the controls are set on the form's own.
        If InvokeRequired Then
            Invoke(New Service.VCKService.__Delegate_OnDLProgress(AddressOf VCKService_OnDLProgress), Value)
            Return
        End If
        If Value < 0 Then
            PB_Porcentaje.Value = 0
        ElseIf Value > 100 Then
            PB_Porcentaje.Value = 100
        Else
            PB_Porcentaje.Value = Value
        End If
        L_Porcentaje.Text = PB_Porcentaje.Value.ToString() + "%"
        ' Elapsed time is only shown on progress events; 75 seconds reads "01:15".
        If m_Tiempo > 0 Then
            Dim s_Segundos As Integer = m_Tiempo Mod 60
            Dim s_Minutos As Integer = m_Tiempo \ 60
            L_Tiempo.Text = s_Minutos.ToString("00") + ":" + s_Segundos.ToString("00")
        End If
    End Sub

    Private Sub VCKService_OnDLFinish()
        SyncLock m_CloseLock
            m_DownLoadFinish = True
        End SyncLock
    End Sub

#End Region

End Class
