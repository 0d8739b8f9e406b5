' Main window of a tool that moves route and measurement data between the PC and a VibraCHECK
' device through the shared VCKService. The constructor subscribes to the service's connect and
' disconnect events. Load starts the service and Closed ends it, so the button handlers run
' between those two calls. Connection events are marshalled onto the UI thread, where they enable
' or disable the transfer buttons, swap the status image and start or stop a timer that shows the
' device clock. Each transfer button picks a file or folder, rechecks the connection and then runs
' a modal progress form, and the measurement buttons first pass a firmware version gate that reads
' the identity cached at connect time.
Option Strict On
Option Explicit On 

Imports Dalnolix.VibraCHECK.Service

Public Class FormMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Entry point: Application.Run keeps the message loop alive until FormMain closes, which also
    ''' raises Closed and so ends the service.
    ''' </summary>
    <STAThread()> Shared Sub Main()
        ' Se inicia el form principal
        Application.Run(New FormMain())
    End Sub

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

        'Aviso si el VCK es conectado o desconectado 
        AddHandler VCKService.OnConnected, AddressOf VCKService_OnConnected
        AddHandler VCKService.OnDisconnected, AddressOf VCKService_OnDisconnected

        ' Image 0 is the disconnected picture, the same one restored on disconnect, while image 1
        ' is set on connect.
        PB_Estado.Image = IL_Estado.Images(0)
    End Sub

    ''' <summary>
    ''' Identity read from the device on each connect; VersionCheck reads its FirmwareVersion, so it
    ''' holds the values of the last connected device.
    ''' </summary>
    Private m_VckId As VibraCHECK.Entity.VckIdent

    Private Sub FormMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        VCKService.Init() 'Iniciar el servicio antes que ninguna operación

        'Seteo de los Textos de los botones
        B_VCK_Cargar.Text = "ENVIAR" & vbCrLf & "RUTAS"
        B_VCK_Descargar.Text = "DESCARGAR" & vbCrLf & "RUTAS"
        B_VCK_FDR_Borrar.Text = "BORRAR" & vbCrLf & "MEDICIONES"
        B_VCK_FDR_Descargar.Text = "DESCARGAR" & vbCrLf & "MEDICIONES"
    End Sub

    Private Sub FormMain_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        ' Pairs with Init in Load and runs once the form has closed, including when B_Cerrar calls
        ' Close.
        VCKService.End() 'Cerrado del servicio al terminar
    End Sub

    Private Sub B_Cerrar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles B_Cerrar.Click
        Me.Close()
    End Sub

    Private Sub FormMain_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
    End Sub

    Private Sub CM_VibraCHECK_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles CM_VibraCHECK.Popup
        'Menu de retorno esta activo si se encuentra conectado el vck
        MI_VckPropiedades.Enabled = VCKService.Conectado
    End Sub

    Private Sub PB_Estado_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles PB_Estado.DoubleClick
        ' Guarded here because the double-click has no enabled state of its own, unlike the menu
        ' item, which the Popup handler disables while the device is offline.
        If VCKService.Conectado Then
            'Permite setear la hora y las unidades del vck
            Dim ofrmVck As New FormVck
            ofrmVck.ShowDialog()
            ' ShowDialog does not dispose the form when it closes, so it is disposed explicitly
            ' here and after every other modal form below.
            ofrmVck.Dispose()
        End If
    End Sub

    Private Sub MI_VckPropiedades_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_VckPropiedades.Click
        'Permite setear la hora y las unidades del vck
        Dim ofrmVck As New FormVck
        ofrmVck.ShowDialog()
        ofrmVck.Dispose()
    End Sub

    Private Sub B_VCK_Cargar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles B_VCK_Cargar.Click

        If Me.OpenFileDialog.ShowDialog() = DialogResult.OK Then
            If Not VCKService.Conectado Then
                MsgBox("El VibraCHECK se ha desconectado, por lo tanto no se puede iniciar la carga", MsgBoxStyle.Critical, "Transfer")
                Exit Sub
            Else
                'Comfirmación para borrado de datos
                If MsgBox("El VibraCHECK contiene datos." + vbCrLf + "¿Desea borrarlos y continuar?", MsgBoxStyle.Exclamation Or MsgBoxStyle.YesNo, "Transfer") <> MsgBoxResult.Yes Then
                    'Salida: El vck conserva sus datos
                    Exit Sub
                Else
                    ' The connection is checked again because the device may be unplugged while
                    ' the modal confirmation is open.
                    If Not VCKService.Conectado Then
                        MsgBox("El VibraCHECK se ha desconectado, por lo tanto no se puede iniciar la carga", MsgBoxStyle.Critical, "Transfer")
                        Exit Sub
                    End If
                End If
            End If

            ' The progress form receives the chosen file path and performs the transfer; this
            ' handler only validates and waits for it to close.
            Dim ofrmDownLoad As New FormDownLoadProgress(Me.OpenFileDialog.FileName)
            ofrmDownLoad.ShowDialog()
            ofrmDownLoad.Dispose()
        End If
    End Sub

    Private Sub B_VCK_Descargar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles B_VCK_Descargar.Click
        If Me.SaveFileDialog.ShowDialog() = DialogResult.OK Then
            ' Checked after the save dialog closes, since the device can disconnect while the user
            ' is choosing the file.
            If Not VCKService.Conectado Then
                MsgBox("El VibraCHECK se ha desconectado, por lo tanto no se puede iniciar la descarga", MsgBoxStyle.Critical, "Transfer")
                Exit Sub
            End If
            Dim ofrmUpLoad As New FormUpLoadProgress(Me.SaveFileDialog.FileName)
            ofrmUpLoad.ShowDialog()
            ofrmUpLoad.Dispose()
        End If
    End Sub

    Private Sub B_VCK_FDR_Descargar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles B_VCK_FDR_Descargar.Click

        'Version de VCK
        If Not VersionCheck() Then Exit Sub

        ' VersionCheck has already run at this point, so an unsupported firmware is rejected
        ' before the user picks a destination folder.
        If Me.FolderBrowserDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
            If Not VCKService.Conectado Then
                MsgBox("El VibraCHECK se ha desconectado, por lo tanto no se puede iniciar la descarga", MsgBoxStyle.Critical, "Transfer")
                Exit Sub
            End If

            Dim ofrmUpLoad As New FormUpLoadFdrProgress(Me.FolderBrowserDialog.SelectedPath)
            ofrmUpLoad.ShowDialog()
            ofrmUpLoad.Dispose()
        End If
    End Sub

    Private Sub B_VCK_FDR_Borrar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles B_VCK_FDR_Borrar.Click

        'Version de VCK
        If Not VersionCheck() Then Exit Sub

        'Borar el VCK
        Select Case VCKService.FdrClearTest

            ' FdrClearTest probes the device first: a communication error or an empty memory ends
            ' here without erasing, and any other result falls through to the confirmation below.
            Case VCKService.EResult.ComErr
                MsgBox("No se pudo borrar el VibraCHECK por problemas de comunicación," + vbCrLf + "compruebe que el mismo esté conectado", MsgBoxStyle.Critical, "Transfer")

            Case VCKService.EResult.FdrEmpty
                MsgBox("El VibraCHECK se encuantra vacio", MsgBoxStyle.Information, "Transfer")

            Case Else
                ' Only a Yes answer reaches FdrErase; results of FdrErase other than ComErr and OK
                ' show no message.
                If MsgBox("El VibraCHECK contiene datos." & vbCrLf & "¿Desea borrarlos?", MsgBoxStyle.Exclamation Or MsgBoxStyle.YesNo, "Transfer") <> MsgBoxResult.Yes Then Exit Sub
                'Borar el VCK
                Select Case VCKService.FdrErase

                    Case VCKService.EResult.ComErr
                        MsgBox("No se pudo borrar el VibraCHECK por problemas de comunicación," + vbCrLf + "compruebe que el mismo esté conectado", MsgBoxStyle.Critical, "Transfer")

                    Case VCKService.EResult.OK
                        MsgBox("El VibraCHECK ha sido borrado", MsgBoxStyle.Information, "Transfer")
                End Select
        End Select

    End Sub

    ' Ubica la hora y fecha del computador al reloj del vibracheck
    Private Sub B_Fecha_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles B_Fecha.Click
        VCKService.AjustarFecha()
    End Sub


    'Delgado vCK Conectado desde el Service
    Private Sub VCKService_OnConnected()
        Try
            ' Invoke runs the update synchronously on the form's UI thread; any exception, such as
            ' when the form's handle no longer exists, is swallowed so it does not propagate back
            ' into the service.
            Invoke(New DOnConnected(AddressOf VCKService_OnConnected_Event))
        Catch ex As Exception
        End Try
    End Sub

    Private Sub VCKService_OnConnected_Event()
        Try

            'Avisar que el VCK esta conectado
            L_Conectado.Show()
            L_Desconectado.Hide()

            ' Refresh repaints the labels immediately instead of waiting for the next paint cycle.
            L_Conectado.Refresh()
            L_Desconectado.Refresh()
            PB_Estado.Image = IL_Estado.Images(1)

            ' Cached here so VersionCheck can read the firmware version without querying the
            ' device again.
            m_VckId = VCKService.Ident

            'Activación de los botones
            B_VCK_Cargar.Enabled = True
            B_VCK_Descargar.Enabled = True
            B_VCK_FDR_Borrar.Enabled = True
            B_VCK_FDR_Descargar.Enabled = True

            'Inicio de la Fecha
            T_Fecha.Start()
            'Activación del grupo de la fecha
            GB_Fecha.Enabled = True
            GB_Fecha.Refresh()
        Catch ex As Exception
        End Try
    End Sub

    Private Delegate Sub DOnConnected()


    'Delgado vCK Desconectado desde el Service
    Private Sub VCKService_OnDisconnected()
        Try
            ' Same marshalling as the connect path; a failed Invoke is ignored.
            Invoke(New DOnDisconnected(AddressOf VCKService_OnDisconnected_Event))
        Catch ex As Exception
        End Try
    End Sub

    Private Sub VCKService_OnDisconnected_Event()
        Try
            ' Reverses the connect handler, so each control it enabled is disabled again and the
            ' clock display stops.
            L_Desconectado.Show()
            L_Conectado.Hide()

            'Dasctivación de los botones
            B_VCK_Cargar.Enabled = False
            B_VCK_Descargar.Enabled = False
            B_VCK_FDR_Borrar.Enabled = False
            B_VCK_FDR_Descargar.Enabled = False

            'Detención de la Fecha
            T_Fecha.Stop()
            'Desactivación de la fecha
            GB_Fecha.Enabled = False
            'Borrar Vlor de la fecha
            L_Fecha.Text = ""

            ' Back to the disconnected image that the constructor set.
            PB_Estado.Image = IL_Estado.Images(0)
            L_Conectado.Refresh()
            L_Desconectado.Refresh()
        Catch ex As Exception
        End Try
    End Sub

    Private Delegate Sub DOnDisconnected()

    ' Muestra la hora del VibraCHECK
    Private Sub T_Fecha_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles T_Fecha.Tick
        ' Each tick reads the device clock through the service and converts it to local time; the
        ' label shows the short date on one line and the long time on the next.
        Dim tmpFecha As Date = VCKService.Fecha.ToLocalTime
        L_Fecha.Text = tmpFecha.ToShortDateString & vbCrLf & tmpFecha.ToLongTimeString
    End Sub

    ''' <summary>
    ''' Gate for the measurement operations based on the cached firmware version: 40 or above
    ''' passes, 30 to 39 asks for a firmware update, and below 30 reports the model as unsupported.
    ''' For example, version 35 shows the update message and returns False.
    ''' </summary>
    Private Function VersionCheck() As Boolean
        'Versiones de VCK
        If m_VckId.FirmwareVersion >= 40 Then
            Return True
        ElseIf m_VckId.FirmwareVersion >= 30 Then
            MsgBox( _
            "Esta opción no esta disponible para la versión de firmware que actualmente tiene el VibraCHECK." & vbCrLf & _
            "Actualice el firmware utilizando el VibraCHEK Update y vuelva a intentarlo.", _
            MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "Transfer")
        Else
            MsgBox( _
            "Esta opción no esta disponible para este modelo de VibraCHECK", _
            MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "Transfer")
        End If

        ' Reached by both rejection branches after their message is shown.
        Return False
    End Function

End Class
