' Stand-in for Banorte's pinpad library (Banorte.PinPad), the Vx810/Vx820 pinpad and the bank,
' none of which can be had here. The pinpad is the text file named by the connection's PORT, with
' NAME|value lines: SERIAL_NUMBER is the pinpad's serial and every other pair is what the pinpad
' reads off the card (EMV_TAGS, PIN_ENTRY, CHIP_DECLINED, ...). The bank declines MODE DEC and
' approves anything else with a random six-digit AUTH_CODE. The pinpad's screen is the console.
Public Class Vx810Segura
    Dim tDispositivo As New Hashtable ' Pares leídos del archivo del pinpad

    Public Sub New(ByVal sIdioma As String)
    End Sub

    ''' <summary>
    ''' Throws when the port's file does not exist, as when no pinpad is connected.
    ''' </summary>
    Public Sub inicializarDispositivo(ByVal tConexion As Hashtable)
        For Each sRenglon As String In IO.File.ReadAllLines(tConexion("PORT"))
            Dim aRenglon() As String = Split(sRenglon.Trim, "|", 2)
            If aRenglon.Length = 2 Then tDispositivo(aRenglon(0)) = aRenglon(1)
        Next
    End Sub

    Public Sub obtenerInformacion(ByVal tInfo As Hashtable)
        tInfo("SERIAL_NUMBER") = tDispositivo("SERIAL_NUMBER")
    End Sub

    Public Sub iniciarTransaccion()
    End Sub

    ''' <summary>
    ''' The bank's part: the card's pairs go back in tRespuesta with PAYW_RESULT (and AUTH_CODE when
    ''' approved). Throws when no card was read or the terminal is not identified.
    ''' </summary>
    Public Sub procesarTransaccion(ByVal tTransaccion As Hashtable, ByVal tRespuesta As Hashtable)
        If Not tDispositivo.ContainsKey("EMV_TAGS") Then Throw New InvalidOperationException("No se leyó ninguna tarjeta.")
        If Not tTransaccion.ContainsKey("TERMINAL_ID") Then Throw New ArgumentException("Falta TERMINAL_ID.")
        For Each DE As DictionaryEntry In tDispositivo
            If Not DE.Key.Equals("SERIAL_NUMBER") Then tRespuesta(DE.Key) = DE.Value
        Next
        If "DEC".Equals(tTransaccion("MODE")) Then
            tRespuesta("PAYW_RESULT") = "D"
        Else
            tRespuesta("PAYW_RESULT") = "A"
            tRespuesta("AUTH_CODE") = New Random().Next(1000000).ToString("000000")
        End If
    End Sub

    Public Sub terminarTransaccion()
    End Sub

    Public Sub liberarDispositivo()
    End Sub

    Public Sub displayText(ByVal sTexto As String)
        Console.WriteLine("PINPAD: " & sTexto)
    End Sub
End Class

Public Class Vx820Segura
    Inherits Vx810Segura

    Public Sub New(ByVal sIdioma As String)
        MyBase.New(sIdioma)
    End Sub
End Class
