Imports Xunit

''' <summary>
''' Each job as the point of sale runs it: mono ini032701m.exe entrada salida log, in a folder of its
''' own, with a device file for the pinpad stand-in.
''' </summary>
Public Class Trabajos
    ' AID 4F, AL 50 (VISA), PAN 5A, 9F34 1E (firma con PIN) y 9F26
    Const sEMV As String = "4F07A0000000031010" & "500456495341" & "5A084111111111111111" & "9F34031E0300" & "9F260812345678ABCDEF01"

    ''' <summary>
    ''' Writes entrada.txt and pinpad.txt (when given) into a new folder, runs the program there and
    ''' returns what the pinpad showed.
    ''' </summary>
    Shared Function Corre(ByVal sCarpeta As String, ByVal aEntrada() As String, ByVal aPinpad() As String, ParamArray aArgs() As String) As String
        ' Passing Nothing leaves the file absent, which the error tests rely on.
        If aEntrada IsNot Nothing Then IO.File.WriteAllLines(IO.Path.Combine(sCarpeta, "entrada.txt"), aEntrada)
        If aPinpad IsNot Nothing Then IO.File.WriteAllLines(IO.Path.Combine(sCarpeta, "pinpad.txt"), aPinpad)
        Dim sExe As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ini032701m.exe")
        ' The exe path is quoted, but the arguments are joined with plain spaces, so none of them
        ' may contain a space.
        Dim psi As New ProcessStartInfo("mono", """" & sExe & """ " & String.Join(" ", aArgs))
        ' The working directory makes relative names such as pinpad.txt, salida.txt and the
        ' default log ini032701m.err resolve inside the new folder.
        psi.WorkingDirectory = sCarpeta
        ' Redirecting standard output requires UseShellExecute to be False.
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        Using p As Process = Process.Start(psi)
            ' Reading all output before WaitForExit keeps the child from blocking on a full pipe;
            ' that output is everything the pinpad displayed.
            Dim sPinpad As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return sPinpad
        End Using
    End Function

    Shared Function NuevaCarpeta() As String
        ' GetRandomFileName only makes a name; the folder is created next, so each run starts in
        ' an empty folder.
        Dim sCarpeta As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        IO.Directory.CreateDirectory(sCarpeta)
        Return sCarpeta
    End Function

    Shared Function Lee(ByVal sCarpeta As String, ByVal sArchivo As String) As String()
        ' Splitting on both CRLF and LF and removing empty entries handles either line ending and
        ' drops the trailing newline.
        Return IO.File.ReadAllText(IO.Path.Combine(sCarpeta, sArchivo)).Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    Shared Function Venta(ByVal sTipo As String, ByVal sModo As String, ByRef aSalida() As String) As String
        Dim sCarpeta As String = NuevaCarpeta()
        ' pinpad.txt is the PORT, so the pinpad reads its pairs from that file; its serial
        ' 280-123-456 is expected back as TERMINAL_ID.
        Dim sPinpad As String = Corre(sCarpeta, {"PINPAD_TYPE|" & sTipo, "PORT|pinpad.txt", "MODE|" & sModo, "AMOUNT|125.50", "MERCHANT_ID|7654321"},
                                      {"SERIAL_NUMBER|280-123-456", "EMV_TAGS|" & sEMV, "PIN_ENTRY|1"}, "entrada.txt", "salida.txt", "errores.log")
        ' A successful sale must not create the error log.
        Assert.False(IO.File.Exists(IO.Path.Combine(sCarpeta, "errores.log")))
        aSalida = Lee(sCarpeta, "salida.txt")
        Return sPinpad
    End Function

    <Fact>
    Sub VentaVx810Aprobada()
        Dim aSalida() As String = Nothing
        Dim sPinpad As String = Venta("VX810", "AUT", aSalida)
        Assert.Contains("PAYW_RESULT|A", aSalida)
        ' Substring(10) skips "AUTH_CODE|", and Single also checks that the code appears only
        ' once.
        Dim sAutorizacion As String = Assert.Single(aSalida, Function(s) s.StartsWith("AUTH_CODE|")).Substring(10)
        Assert.Matches("^\d{6}$", sAutorizacion)
        Assert.Contains("PINPAD: APROBADA: " & sAutorizacion, sPinpad)
        ' APN is empty because sEMV has no 9F12. PIN_VERIF is 1 because PIN_ENTRY is 1 and 9F34
        ' starts with 1E. AID and AL come from tags 4F and 50, and the PAN is masked.
        For Each sRenglon As String In {"TERMINAL_ID|280-123-456", "EMV_TAGS|" & sEMV, "PIN_ENTRY|1", "PIN_VERIF|1",
                                        "AID|A0000000031010", "APN|", "AL|VISA", "TAG_EMV|5A 08 XXXXXXXXXXXX1111", "TAG_EMV|9F26 08 12345678ABCDEF01"}
            Assert.Contains(sRenglon, aSalida)
        Next
        ' sEMV holds five tags (4F, 50, 5A, 9F34, 9F26), and each is expected as its own TAG_EMV
        ' line.
        Assert.Equal(5, aSalida.Count(Function(s) s.StartsWith("TAG_EMV|")))
    End Sub

    <Fact>
    Sub VentaVx820Rechazada()
        Dim aSalida() As String = Nothing
        ' A lowercase pinpad type is accepted, and mode DEC makes the bank decline, so no
        ' AUTH_CODE is written.
        Dim sPinpad As String = Venta("vx820", "DEC", aSalida)
        Assert.Contains("PAYW_RESULT|D", aSalida)
        Assert.DoesNotContain(aSalida, Function(s) s.StartsWith("AUTH_CODE|"))
        Assert.Contains("PINPAD: RECHAZADA", sPinpad)
    End Sub

    <Fact>
    Sub PruebaChipDeclined()
        Dim aSalida() As String = Nothing
        Venta("VX810", "CHD", aSalida)
        ' The output may begin with a byte order mark. CHIP_DECLINED|1 must be the first line, and
        ' mode CHD reaches the bank as DEC, which gives D.
        Assert.Equal("CHIP_DECLINED|1", aSalida(0).TrimStart(ChrW(&HFEFF)))
        Assert.Contains("PAYW_RESULT|D", aSalida)
    End Sub

    ''' <summary>
    ''' A full disk after the charge: the answer that could not be saved stays in the log.
    ''' </summary>
    <Fact>
    Sub VentaSinEspacioParaLaSalida()
        Dim sCarpeta As String = NuevaCarpeta()
        ' /dev/full can be opened but every write to it fails for lack of space, so the charge
        ' goes through and only saving fails; the sale still runs without PINPAD_TYPE.
        Corre(sCarpeta, {"PORT|pinpad.txt", "MODE|AUT"}, {"SERIAL_NUMBER|280-123-456", "EMV_TAGS|" & sEMV}, "entrada.txt", "/dev/full", "errores.log")
        Dim aLog() As String = Lee(sCarpeta, "errores.log")
        ' The first log line carries E0005 with the exception text, and the full response follows
        ' on the lines after it.
        Assert.Contains("| E0005. Error al guardar la respuesta, pero sí se realizó la transacción: ", aLog(0))
        Assert.Contains("PAYW_RESULT|A", aLog)
        Assert.Contains("TAG_EMV|9F26 08 12345678ABCDEF01", aLog)
    End Sub

    ''' <summary>
    ''' The log holds only the latest error, whatever it held before.
    ''' </summary>
    <Theory>
    <InlineData("entrada.txt", "salida.txt", "E0003\. Error al extraer los parámetros: .+")>
    <InlineData("entrada.txt", "falta/salida.txt", "E0002\. No se puede escribir en el archivo falta/salida\.txt\. .+")>
    <InlineData("PINPAD_TYPE|VX999", "salida.txt", "E0004\. Error al realizar la transacción: ")>
    <InlineData("PORT|COM9", "salida.txt", "E0004\. Error al realizar la transacción: Error al comunicarse con el pinpad\.")>
    <InlineData("PORT|pinpad.txt", "salida.txt", "E0004\. Error al realizar la transacción: Error al comunicarse con Banorte\.")>
    Sub ErroresEnElLog(ByVal sEntrada As String, ByVal sSalida As String, ByVal sError As String)
        Dim sCarpeta As String = NuevaCarpeta()
        ' The log starts with an old line, which the run must replace rather than append to.
        IO.File.WriteAllText(IO.Path.Combine(sCarpeta, "errores.log"), "error anterior" & vbCrLf)
        ' A value without a pipe means no entrada.txt is written, so extraction fails with E0003;
        ' otherwise the value becomes the first line, with MODE|AUT added.
        Dim aEntrada() As String = If(sEntrada.Contains("|"), {sEntrada, "MODE|AUT"}, Nothing)
        ' pinpad.txt holds only the serial, so with PORT|pinpad.txt no EMV_TAGS are read and the
        ' bank step throws. COM9 names a missing file, falta/ is a folder that does not exist, and
        ' VX999 gives an empty message.
        Corre(sCarpeta, aEntrada, {"SERIAL_NUMBER|280-123-456"}, "entrada.txt", sSalida, "errores.log")
        ' The single line is an optional byte order mark, a date and time, " | " and the message,
        ' matched to the end of the line.
        Assert.Matches("^\uFEFF?\d\d/\d\d/\d{4} \d\d:\d\d \| " & sError & "$", Assert.Single(Lee(sCarpeta, "errores.log")))
        ' FileInfo.Length throws for a missing file, so the output file must exist and be empty
        ' after any of these failures.
        If sSalida = "salida.txt" Then Assert.Equal(0, New IO.FileInfo(IO.Path.Combine(sCarpeta, sSalida)).Length)
    End Sub

    <Fact>
    Sub ErroresEnElLogPorDefecto()
        ' Wrong argument count
        Dim sCarpeta As String = NuevaCarpeta()
        ' With two arguments instead of three there is no log path, so the error goes to
        ' ini032701m.err in the working folder.
        Corre(sCarpeta, Nothing, Nothing, "entrada.txt", "salida.txt")
        Assert.EndsWith("| Número de parametros erroneo.", Assert.Single(Lee(sCarpeta, "ini032701m.err")))
        ' A log path that can't be written: the error is appended to the default log
        IO.Directory.CreateDirectory(IO.Path.Combine(sCarpeta, "registros"))
        ' A folder given as the log path cannot be written, so the E0003 for the missing
        ' entrada.txt goes to ini032701m.err instead.
        Corre(sCarpeta, Nothing, Nothing, "entrada.txt", "salida.txt", "registros")
        Dim aLog() As String = Lee(sCarpeta, "ini032701m.err")
        ' Two lines, the first run's error and this one, show that the default log is appended to,
        ' not replaced.
        Assert.Equal(2, aLog.Length)
        Assert.Contains("| E0003. Error al extraer los parámetros: ", aLog(1))
    End Sub
End Class
