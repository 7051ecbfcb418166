Imports Banorte.PinPad
Imports Xunit

''' <summary>
''' The rules the jobs rest on, through Form1's own functions.
''' </summary>
Public Class Reglas
    ''' <summary>
    ''' xUnit builds a new Reglas for each test, so every test gets its own Form1 and no state
    ''' carries from one test to the next.
    ''' </summary>
    Dim oForma As New Form1

    Function ExtraeEMV(ByVal sEMV As String, ByRef sPinVerif As String, ByRef sAID As String, ByRef sAPN As String, ByRef sAL As String) As String()
        ' Form1's result is one tag per line, and empty entries are dropped, so an empty EMV
        ' string gives an empty array.
        Return oForma.extraeEMV(sEMV, sPinVerif, sAID, sAPN, sAL).Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    <Fact>
    Sub ExtraeEMVTagsDeUnoYDosBytes()
        Dim sPinVerif As String = "", sAID As String = "", sAPN As String = "", sAL As String = ""
        ' 9F12 is read as a two-byte tag and 4F, 50 and 5A as one-byte tags, each followed by a
        ' one-byte length and that many bytes of value.
        Dim aTags() As String = ExtraeEMV("4F07A0000000031010" & "9F12054445424954" & "500456495341" & "5A084111111111111111" & "5A0412345678",
                                          sPinVerif, sAID, sAPN, sAL)
        ' Each tag comes back as "tag length value". The eight-byte 5A keeps only its last four
        ' digits, with 12 X before them, while the four-byte 5A is left as it is.
        Assert.Equal({"4F 07 A0000000031010", "9F12 05 4445424954", "50 04 56495341", "5A 08 XXXXXXXXXXXX1111", "5A 04 12345678"}, aTags)
        ' With no 9F34 in the input, sPinVerif stays empty; AID is the value of 4F, and APN and AL
        ' are the text of 9F12 and 50.
        Assert.Equal({"", "A0000000031010", "DEBIT", "VISA"}, {sPinVerif, sAID, sAPN, sAL})
    End Sub

    <Fact>
    Sub ExtraeEMVLongitudLarga()
        Dim sPinVerif As String = "", sAID As String = "", sAPN As String = "", sAL As String = ""
        ' Length 8103 is the long form: 81 says one more byte holds the length, here 3, so 414243
        ' becomes AL "ABC" and both length bytes stay in the output; 9F34 starting with 01 then
        ' gives PinVerif "0".
        Assert.Equal({"50 8103 414243", "9F34 03 010203"}, ExtraeEMV("508103414243" & "9F3403010203", sPinVerif, sAID, sAPN, sAL))
        Assert.Equal("ABC", sAL)
        Assert.Equal("0", sPinVerif)
    End Sub

    <Fact>
    Sub ExtraeEMVNoCambiaLoQueYaTiene()
        Dim sPinVerif As String = "x", sAID As String = "AID", sAPN As String = "APN", sAL As String = "AL"
        Assert.Empty(ExtraeEMV("", sPinVerif, sAID, sAPN, sAL))
        ' 4F and 50 are still parsed and listed, yet sAID and sAL keep their earlier values;
        ' sPinVerif and sAPN keep theirs because no 9F34 or 9F12 is present.
        Assert.Equal(2, ExtraeEMV("4F07A0000000031010" & "500456495341", sPinVerif, sAID, sAPN, sAL).Length)
        Assert.Equal({"x", "AID", "APN", "AL"}, {sPinVerif, sAID, sAPN, sAL})
    End Sub

    <Theory>
    <InlineData("03", "1")> <InlineData("05", "1")> <InlineData("1E", "1")> <InlineData("43", "1")> <InlineData("45", "1")> <InlineData("5E", "1")>
    <InlineData("01", "0")> <InlineData("1F", "0")>
    Sub ExtraeEMVPinVerif(ByVal sMetodo As String, ByVal sEsperado As String)
        Dim sPinVerif As String = "", sAID As String = "", sAPN As String = "", sAL As String = ""
        ' Only the first of the three 9F34 bytes varies: 03, 05, 1E, 43, 45 and 5E are expected to
        ' give "1", and 01 and 1F to give "0".
        ExtraeEMV("9F3403" & sMetodo & "0300", sPinVerif, sAID, sAPN, sAL)
        Assert.Equal(sEsperado, sPinVerif)
    End Sub

    <Fact>
    Sub GuardaRespuestaSinPinYConDatosDelBanco()
        ' GetTempFileName creates an empty file, which GuardaRespuesta then fills.
        Dim sSalida As String = IO.Path.GetTempFileName()
        ' The response's AID ends 041010 while its 4F tag ends 031010, and PIN_ENTRY is "0" while
        ' 9F34 starts with 1E.
        Dim tRespuesta As New Hashtable From {{"PAYW_RESULT", "A"}, {"PIN_ENTRY", "0"}, {"AID", "A0000000041010"}, {"APN", "MASTERCARD"}, {"AL", "MC"},
                                               {"EMV_TAGS", "4F07A0000000031010" & "500456495341" & "9F34031E0300"}}
        Dim sError As String = ""
        Assert.True(oForma.GuardaRespuesta(sSalida, tRespuesta, New Hashtable From {{"MODE", "AUT"}, {"TERMINAL_ID", "280-123-456"}}, sError))
        Dim aSalida() As String = IO.File.ReadAllLines(sSalida)
        ' With PIN_ENTRY "0" no PIN_VERIF line is written, even though 9F34 on its own would give
        ' "1".
        Assert.DoesNotContain(aSalida, Function(s) s.StartsWith("PIN_VERIF|"))
        ' MODE from the transaction is not copied to the output, while TERMINAL_ID is.
        Assert.DoesNotContain("MODE|AUT", aSalida)
        ' Expected order: TERMINAL_ID, then AID, APN and AL, then the first TAG_EMV; whatever
        ' comes before TERMINAL_ID is skipped.
        Assert.Equal({"TERMINAL_ID|280-123-456", "AID|A0000000041010", "APN|MASTERCARD", "AL|MC", "TAG_EMV|4F 07 A0000000031010"},
                     aSalida.SkipWhile(Function(s) Not s.StartsWith("TERMINAL_ID|")).Take(5))
        ' Exactly one AID line, the response's, so the 4F tag does not add a second one.
        Assert.Single(aSalida, Function(s) s.StartsWith("AID|"))
    End Sub

    <Fact>
    Sub ExtraeParametrosPuertosYModo()
        Dim sEntrada As String = IO.Path.GetTempFileName()
        ' Keys are given in mixed case, PORT appears twice and a blank line sits in the middle;
        ' COM3 from the later PORT line is the expected port.
        IO.File.WriteAllLines(sEntrada, {"pinpad_type|vx820", "port|COM1", "Baud_Rate|9600", "PORT|COM3", "", "MODE|chd", "AMOUNT|10.00"})
        Dim sPPType As String = "Vx810", sError As String = ""
        Dim tConexion As New Hashtable, tTransaccion As New Hashtable
        Assert.True(oForma.ExtraeParametros(sEntrada, sPPType, tConexion, tTransaccion, sError))
        Assert.Equal("vx820", sPPType)
        ' Parity, data bits and stop bits are not in the input, so N, 8 and 1 are the expected
        ' defaults.
        Assert.Equal({"COM3", "9600", "N", "8", "1"}, {tConexion("PORT"), tConexion("BAUD_RATE"), tConexion("PARITY"), tConexion("DATA_BITS"), tConexion("STOP_BITS")})
        ' Only MODE and AMOUNT go into the transaction; the pinpad type and the connection keys
        ' stay out of it.
        Assert.Equal(2, tTransaccion.Count)
        ' Mode chd is expected to reach the transaction as DEC.
        Assert.Equal("DEC", tTransaccion("MODE"))
        Assert.Equal("10.00", tTransaccion("AMOUNT"))
    End Sub

    <Fact>
    Sub ChipDeclinedGanaAAprobada()
        Dim oPantalla As New IO.StringWriter
        Dim oConsola As IO.TextWriter = Console.Out
        ' displayText writes to Console, so redirecting Console.Out captures the pinpad's screen.
        Console.SetOut(oPantalla)
        Try
            oForma.MuestraMensajeResultadoVx810(New Vx810Segura("EN"), New Hashtable From {{"PAYW_RESULT", "A"}, {"AUTH_CODE", "123456"}, {"CHIP_DECLINED", "1"}})
        Finally
            ' Restoring in Finally keeps a failure inside the block from sending later output to
            ' the StringWriter.
            Console.SetOut(oConsola)
        End Try
        ' CHIP_DECLINED 1 overrides an approved PAYW_RESULT. Trim drops WriteLine's newline, and
        ' the whole capture must equal this one message.
        Assert.Equal("PINPAD: DECLINADA OFFLINE", oPantalla.ToString.Trim)
    End Sub
End Class
