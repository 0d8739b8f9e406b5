''' <summary>
''' Formats serial numbers: values below 100000 print unchanged, while larger ones are split at
''' 100000, so 12345678 gives 0123-45678.
''' </summary>
Public Class TextoService

    Public Shared Function NumeroDeSerieToString(ByVal Value As Integer) As String
        If Value < 100000 Then Return Value.ToString
        Dim prefijo, sufijo As Integer
        sufijo = Value Mod 100000
        prefijo = Value \ 100000
        Return prefijo.ToString("D4") & "-" & sufijo.ToString("D5")
    End Function

End Class
