Imports Banorte.PinPad
Public Class Form1
    Dim sRutaLogErrorDefault As String = System.Environment.CurrentDirectory & "\ini032701m.err"
    Dim sRutaLogError As String = sRutaLogErrorDefault ' Ruta (con el nombre del archivo) del log de errores
    ''' <summary>
    ''' Set by ExtraeParametros and read by GuardaRespuesta. It is a field because it must last
    ''' across both calls.
    ''' </summary>
    Dim bPruebaChipDeclined As Boolean = False

    Private Sub ventaBanorte_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        ' The whole run happens inside Load, on the UI thread. Showing the form first lets the
        ' status messages be seen while the pinpad waits.
        Me.Show()

        ' Tablas de hash para guardar los valores que se obtengan del archivo de texto de entrada y los que se reciben de Banorte
        Dim tConexion As New Hashtable
        Dim tTransaccion As New Hashtable
        Dim tRespuesta As New Hashtable

        ' Variables generales
        Dim sPPType As String = "Vx810" ' Tipo de terminal
        Dim sError As String = ""       ' Mensaje de error, si lo hubiera
        Dim bError As Boolean = False   ' Identifica si ocurre algún error

        ' Exactly three arguments are required: the input file, the output file and the error log
        ' path. Index 0 of GetCommandLineArgs is the program itself.
        If System.Environment.GetCommandLineArgs.Length = 4 Then
            ' Ruta del archivo que contiene los parámetros de entrada
            Dim sRutaEntrada As String = System.Environment.GetCommandLineArgs(1)

            ' Ruta del archivo que se usará para escribir los parámetros de salida
            Dim sRutaSalida As String = System.Environment.GetCommandLineArgs(2)

            ' Archivo con la ruta donde se guardarán los errores (si lo hay)
            sRutaLogError = System.Environment.GetCommandLineArgs(3)

            ' The output file is created empty before any payment. A bad path then fails before
            ' the card is charged, and a later failure leaves an empty file for the caller.
            MensajeEstatus("Creando archivo de salida.")
            ' Verifica que se pueda escribir en el disco
            If Me.CreaArchivo(sRutaSalida, sError) Then
                MensajeEstatus("Extrayendo parámetros.")
                ' Extrae y guarda los parámetros
                If Me.ExtraeParametros(sRutaEntrada, sPPType, tConexion, tTransaccion, sError) Then
                    MensajeEstatus("Realizando la transacción. Siga las instrucciones del pinpad.")
                    ' Realiza la transacción
                    If Me.RealizaTransaccion(sPPType, tConexion, tTransaccion, tRespuesta, sError) Then
                        ' Guarda la respuesta
                        If Not Me.GuardaRespuesta(sRutaSalida, tRespuesta, tTransaccion, sError) Then
                            ' E0005 marks the case where the charge went through but the output
                            ' file is incomplete.
                            Me.RegistraError("E0005", "Error al guardar la respuesta, pero sí se realizó la transacción: " & sError)
                        End If
                    Else
                        Me.RegistraError("E0004", "Error al realizar la transacción: " & sError)
                    End If
                Else
                    RegistraError("E0003", "Error al extraer los parámetros: " & sError)
                End If
            Else
                RegistraError("E0002", "No se puede escribir en el archivo " & sRutaSalida & ". " & sError)
            End If
        Else
            MensajeEstatus("E0000 Número de parámetros erroneo.")
            ' With the wrong argument count there is no log path yet, so the error is appended to
            ' the default log.
            My.Computer.FileSystem.WriteAllText(sRutaLogErrorDefault, Format(Now, "dd/MM/yyyy HH:mm ") & "| Número de parametros erroneo." & Environment.NewLine, True)
        End If

        ' Closing the only form ends the program. Results reach the caller only through the output
        ' file and the error log.
        Me.Close()
    End Sub
    ''' <summary>
    ''' File.Create truncates an existing file to zero length. On failure the exception message is
    ''' returned in sError.
    ''' </summary>
    Function CreaArchivo(ByVal sRutaArchivo As String, ByRef sError As String) As Boolean
        ' Esta función verifica que la ruta donde se guardará el archivo de salida 
        ' sea válida y que se tenga acceso de escritura al disco.
        Try
            Dim fs As IO.FileStream = IO.File.Create(sRutaArchivo)
            fs.Close()
        Catch ex As Exception
            sError = ex.Message
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Expects one "NAME|value" pair per line. PINPAD_TYPE and the five serial-port names match in
    ''' any case. For those, the last occurrence wins and a missing one keeps the default COM9,
    ''' 19200, N, 8, 1. Everything else goes to tTransaccion.
    ''' </summary>
    Public Function ExtraeParametros(ByVal sRutaEntrada As String, ByRef sPPType As String, ByRef tConexion As Hashtable, ByRef tTransaccion As Hashtable, ByRef sError As String) As Boolean
        ' Esta función espera que el archivo de metada esté codificado en UTF-8
        ' Lee y extrae los parámetros del archivo, los guarda en variables y 
        ' los valida

        Dim sPort As String = "COM9"
        Dim sBaud_Rate As String = "19200"
        Dim sParity As String = "N"
        Dim sData_Bits As String = "8"
        Dim sStop_Bits As String = "1"

        Dim sTextoPrametros As String = "" ' Aqui se guradará todo el texto del archivo de entrada

        ' Lee el archivo
        Try
            sTextoPrametros = My.Computer.FileSystem.ReadAllText(sRutaEntrada)
        Catch ex As Exception
            sError = ex.Message
            Return False
        End Try

        ' Vacia los renglones en un areglo 
        Dim aRenglonesArchivo As String() = Split(sTextoPrametros, Environment.NewLine)

        ' Para cada renglon
        Dim sRenglon As String
        For Each sRenglon In aRenglonesArchivo
            If Not String.IsNullOrWhiteSpace(sRenglon) Then
                ' se divide el renglón en un arreglo cuyo primer elemento es el nombre del parámetro y
                ' el segundo es el valor de éste, finalmente se guardará uno en cada variable
                Dim aRenglon() As String = Split(sRenglon.Trim, "|")
                If aRenglon.Length < 2 Then
                    sError = "Falta el separador | en el renglón " & sRenglon
                    Return False
                End If
                If aRenglon(0).ToUpper().Equals("PINPAD_TYPE") Then
                    sPPType = aRenglon(1)
                ElseIf aRenglon(0).ToUpper().Equals("PORT") Then
                    sPort = aRenglon(1)
                ElseIf aRenglon(0).ToUpper().Equals("BAUD_RATE") Then
                    sBaud_Rate = aRenglon(1)
                ElseIf aRenglon(0).ToUpper().Equals("PARITY") Then
                    sParity = aRenglon(1)
                ElseIf aRenglon(0).ToUpper().Equals("DATA_BITS") Then
                    sData_Bits = aRenglon(1)
                ElseIf aRenglon(0).ToUpper().Equals("STOP_BITS") Then
                    sStop_Bits = aRenglon(1)
                Else
                    If Not String.IsNullOrWhiteSpace(aRenglon(0)) Then
                        If aRenglon(0).ToUpper().Equals("MODE") Then
                            If aRenglon(1).ToUpper().Equals("CHD") Then
                                ' MODE|CHD is sent to the bank as MODE=DEC, and the output then
                                ' starts with CHIP_DECLINED|1. The key keeps the case it had in
                                ' the file.
                                tTransaccion.Add(aRenglon(0), "DEC")
                                bPruebaChipDeclined = True
                            Else
                                tTransaccion.Add(aRenglon(0), aRenglon(1))
                                bPruebaChipDeclined = False
                            End If
                        Else
                            ' Any other key goes to the bank unchanged. A key repeated in the file
                            ' makes Hashtable.Add throw.
                            tTransaccion.Add(aRenglon(0), aRenglon(1))
                        End If
                    End If
                End If
            End If
        Next

        ' These five keys are what inicializarDispositivo receives. They are always present,
        ' because the defaults fill any gaps.
        tConexion.Add("PORT", sPort)
        tConexion.Add("BAUD_RATE", sBaud_Rate)
        tConexion.Add("PARITY", sParity)
        tConexion.Add("STOP_BITS", sStop_Bits)
        tConexion.Add("DATA_BITS", sData_Bits)
        Return True
    End Function

    ''' <summary>
    ''' Only VX810 and VX820 are accepted, in any case. Any other type logs E0006 and fails.
    ''' </summary>
    Function RealizaTransaccion(ByVal sPPType As String, ByRef tConexion As Hashtable, ByRef tTransaccion As Hashtable, ByRef tRespuesta As Hashtable, ByRef sError As String) As Boolean
        ' Esta función es una instrucción if que toma como parámetro el tipo de pinpad y llama a esa función
        If sPPType.ToUpper().Equals("VX810") Then
            Return Me.RealizaTransaccionVx810(tConexion, tTransaccion, tRespuesta, sError)
        ElseIf sPPType.ToUpper().Equals("VX820") Then
            Return Me.RealizaTransaccionVx820(tConexion, tTransaccion, tRespuesta, sError)
        Else
            Me.RegistraError("E0006", "No se conoce el tipo de pinpad " & sPPType)
            Return False
        End If
    End Function

    ''' <summary>
    ''' Each step runs only if the one before it succeeded. A failure logs its own code (E0007 to
    ''' E0012) and sets sError for the caller. True means the exchange with the pinpad and the bank
    ''' finished, not that the payment was approved. A bank decline still returns True, and so does
    ''' a failure to end the transaction or release the pinpad, which comes after the bank's answer.
    ''' </summary>
    Function RealizaTransaccionVx810(ByRef tConexion As Hashtable, ByRef tTransaccion As Hashtable, ByRef tRespuesta As Hashtable, ByRef sError As String) As Boolean
        ' Esta función hace todo el flujo de una transacción, pasos:
        ' 1. Preparar pinpad
        ' 2. Obtener información
        ' 3. Iniciar_transaccion
        ' 4. Ejecuta transaccion
        ' 5. Terminar transacción
        ' 6. Libera

        Dim bError As Boolean = False   ' Identifica si ocurre algún error
        Dim sTerminalId As String = ""  ' Aquí se guardará el serial number del pinpad

        Dim pinpad As New Vx810Segura("EN")
        Try
            ' ----------------- Preparar pinpad -----------------------
            pinpad.inicializarDispositivo(tConexion)

            Dim tDeviceInfo As New Hashtable
            Try
                ' ----------------- Obtener informacion -----------------------
                ' Información del pinpad para guardar los datos de la transacción
                pinpad.obtenerInformacion(tDeviceInfo)
                ' The serial number read from the device becomes TERMINAL_ID. It is sent with the
                ' transaction and later written to the output file.
                sTerminalId = tDeviceInfo("SERIAL_NUMBER")
                ' Guardamos el TERMINAL_ID, ya que pudimos obtenerlo
                tTransaccion.Add("TERMINAL_ID", sTerminalId)

                Try
                    ' ----------------- Inicia transacción -----------------------
                    pinpad.iniciarTransaccion()

                    Try
                        ' ----------------- Procesar la transacción -----------------------
                        pinpad.procesarTransaccion(tTransaccion, tRespuesta)

                        Try
                            ' ----------------- Finaliza la transacción -----------------------
                            pinpad.terminarTransaccion()

                            ' The result is shown only after terminarTransaccion succeeds.
                            Call Me.MuestraMensajeResultadoVx810(pinpad, tRespuesta)

                            Try
                                ' ----------------- Libera el dispositivo -----------------------
                                pinpad.liberarDispositivo()
                            Catch exLibera As Exception
                                ' Nos llega aquí si no se pudo liberar el Pinpad
                                Me.RegistraError("E0007", "Error al liberar el dispositivo: " & exLibera.Message)
                                ' The bank already answered, so bError stays False and the answer is still saved.
                                sError = "Error al comunicarse con el pinpad al liberar el dispositivo."
                            End Try

                        Catch exFinaliza As Exception
                            ' Nos llega aquí si no se pudo finalizar la transacción
                            Me.RegistraError("E0008", "Falla al terminar la transacción: " & exFinaliza.Message)
                            ' The bank already answered, so bError stays False and the answer is still saved.
                            sError = "Error al comunicarse con el pinpad al terminar la transacción."
                        End Try


                    Catch exProcesa As Exception
                        ' Nos llega aquí si ocurre un error en la comunicación con el servidor
                        Me.RegistraError("E0009", "Error al procesar la transacción: " & exProcesa.Message)
                        bError = True
                        sError = "Error al comunicarse con Banorte."
                    End Try

                Catch exInicia As Exception
                    ' Nos llega aquí si no se pudo iniciar la transacción
                    Me.RegistraError("E0010", "Falla al iniciar la transacción: " & exInicia.Message)
                    bError = True
                    sError = "Error al comunicarse con el pinpad al iniciar la transacción."
                End Try

            Catch exObtenerInformacion As Exception
                ' Aquí nos llega si no se pudo obtener la información del pinpad
                Me.RegistraError("E0011", "Falla al obtener la información del pinpad: " & exObtenerInformacion.Message)
                bError = True
                sError = "Error al comunicarse con el pinpad al obtener información."
            End Try

        Catch exPinpad As Exception
            ' Nos llega aquí si no encontró el pinpad conectado
            Me.RegistraError("E0012", "Error al preparar el dispositivo: " & exPinpad.Message)
            bError = True
            sError = "Error al comunicarse con el pinpad."
        End Try

        Return Not bError
    End Function
    ''' <summary>
    ''' Same flow as RealizaTransaccionVx810 for the Vx820, with codes E0013 to E0018 and more
    ''' detailed operator messages.
    ''' </summary>
    Function RealizaTransaccionVx820(ByRef tConexion As Hashtable, ByRef tTransaccion As Hashtable, ByRef tRespuesta As Hashtable, ByRef sError As String) As Boolean
        ' Esta función hace todo el flujo de una transacción, pasos:
        ' 1. Preparar pinpad
        ' 2. Obtener información
        ' 3. Iniciar_transaccion
        ' 4. Ejecuta transaccion
        ' 5. Terminar transacción
        ' 6. Libera

        Dim bError As Boolean = False   ' Identifica si ocurre algún error
        Dim sTerminalId As String = ""  ' Aquí se guardará el serial number del pinpad

        Dim pinpad As New Vx820Segura("EN")
        Try
            ' ----------------- Preparar pinpad -----------------------
            pinpad.inicializarDispositivo(tConexion)

            Dim tDeviceInfo As New Hashtable
            Try
                ' ----------------- Obtener informacion -----------------------
                ' Información del pinpad para guardar los datos de la transacción
                pinpad.obtenerInformacion(tDeviceInfo)
                sTerminalId = tDeviceInfo("SERIAL_NUMBER")
                ' Guardamos el TERMINAL_ID, ya que pudimos obtenerlo
                tTransaccion.Add("TERMINAL_ID", sTerminalId)

                Try
                    ' ----------------- Inicia transacción -----------------------
                    pinpad.iniciarTransaccion()

                    Try
                        ' ----------------- Procesar la transacción -----------------------
                        pinpad.procesarTransaccion(tTransaccion, tRespuesta)

                        Try
                            ' ----------------- Finaliza la transacción -----------------------
                            pinpad.terminarTransaccion()

                            Call Me.MuestraMensajeResultadoVx820(pinpad, tRespuesta)

                            Try
                                ' ----------------- Libera el dispositivo -----------------------
                                pinpad.liberarDispositivo()
                            Catch exLibera As Exception
                                ' Nos llega aquí si no se pudo liberar el Pinpad
                                Me.RegistraError("E0013", "Error al liberar el dispositivo: " & exLibera.Message)
                                ' The bank already answered, so bError stays False and the answer is still saved.
                                sError = "Error al comunicarse con el pinpad al liberar el dispositivo."
                            End Try

                        Catch exFinaliza As Exception
                            ' Nos llega aquí si no se pudo finalizar la transacción
                            Me.RegistraError("E0014", "Falla al terminar la transacción: " & exFinaliza.Message)
                            ' The bank already answered, so bError stays False and the answer is still saved.
                            sError = "Error al comunicarse con el pinpad al terminar la transacción."
                        End Try


                    Catch exProcesa As Exception
                        ' Nos llega aquí si ocurre un error en la comunicación con el servidor
                        Me.RegistraError("E0015", "Error al procesar la transacción: " & exProcesa.Message)
                        bError = True
                        sError = "Error al comunicarse con Banorte. Verificar que se tenga acceso por Internet"
                    End Try

                Catch exInicia As Exception
                    ' Nos llega aquí si no se pudo iniciar la transacción
                    Me.RegistraError("E0016", "Falla al iniciar la transacción: " & exInicia.Message)
                    bError = True
                    sError = "Error al comunicarse con el pinpad al iniciar la transacción."
                End Try

            Catch exObtenerInformacion As Exception
                ' Aquí nos llega si no se pudo obtener la información del pinpad
                Me.RegistraError("E0017", "Falla al obtener la información del pinpad: " & exObtenerInformacion.Message)
                bError = True
                sError = "Error al comunicarse con el pinpad. Verificar los parámetros de conexión y que esté correctamente conectado a la computadora."
            End Try

        Catch exPinpad As Exception
            ' Nos llega aquí si no encontró el pinpad conectado
            Me.RegistraError("E0018", "Error al preparar el dispositivo: " & exPinpad.Message)
            bError = True
            sError = "Error al comunicarse con el pinpad.  Verificar que el driver esté instalado correctamente y operando."
        End Try

        Return Not bError
    End Function
    ''' <summary>
    ''' CHIP_DECLINED = "1" takes priority over PAYW_RESULT. Any PAYW_RESULT other than "A",
    ''' including a missing one, shows RECHAZADA. Key matching is case-sensitive.
    ''' </summary>
    Sub MuestraMensajeResultadoVx810(ByRef pinpad As Vx810Segura, ByVal tRespuesta As Hashtable)
        ' Esta función se llama depués de iniciar cualquier transacción, ya que lo
        ' primero que hacemos es "Validar la tarjeta" e inmediatamente la para admitir exclusivamente el tipo_medio enviado en la transacción posteriormente
        Dim sChipDeclined As String = "" ' guarda el estatus si se rechazó por el CHIP
        Dim sPayWResult As String = ""   ' Estatus final de la trnasacción (A = aprobada, D = rechazada)
        Dim sAuthCode As String = ""     ' Si la transacción fue aprobada, es el numer de la autorización.
        Dim DE As DictionaryEntry

        For Each DE In tRespuesta
            If DE.Key.Equals("CHIP_DECLINED") Then
                sChipDeclined = DE.Value.ToString()
            ElseIf DE.Key.Equals("PAYW_RESULT") Then
                sPayWResult = DE.Value.ToString()
            ElseIf DE.Key.Equals("AUTH_CODE") Then
                sAuthCode = DE.Value.ToString()
            End If
        Next

        If sChipDeclined.Equals("1") Then
            DespliegaMensajeVx810(pinpad, "DECLINADA OFFLINE")
        ElseIf sPayWResult.Equals("A") Then
            DespliegaMensajeVx810(pinpad, "APROBADA: " & sAuthCode)
        Else
            DespliegaMensajeVx810(pinpad, "RECHAZADA")
        End If

    End Sub
    ''' <summary>
    ''' The same text goes to the pinpad screen and to the form label.
    ''' </summary>
    Sub DespliegaMensajeVx810(ByRef pinpad As Vx810Segura, ByVal sMensaje As String)
        pinpad.displayText(sMensaje)
        Call Me.MensajeEstatus(sMensaje)
    End Sub
    Sub MuestraMensajeResultadoVx820(ByRef pinpad As Vx820Segura, ByVal tRespuesta As Hashtable)
        ' Esta función se llama depués de iniciar cualquier transacción, ya que lo
        ' primero que hacemos es "Validar la tarjeta" e inmediatamente la para admitir exclusivamente el tipo_medio enviado en la transacción posteriormente
        Dim sChipDeclined As String = "" ' guarda el estatus si se rechazó por el CHIP
        Dim sPayWResult As String = ""   ' Estatus final de la trnasacción (A = aprobada, D = rechazada)
        Dim sAuthCode As String = ""     ' Si la transacción fue aprobada, es el numer de la autorización.
        Dim DE As DictionaryEntry

        For Each DE In tRespuesta
            If DE.Key.Equals("CHIP_DECLINED") Then
                sChipDeclined = DE.Value.ToString()
            ElseIf DE.Key.Equals("PAYW_RESULT") Then
                sPayWResult = DE.Value.ToString()
            ElseIf DE.Key.Equals("AUTH_CODE") Then
                sAuthCode = DE.Value.ToString()
            End If
        Next

        If sChipDeclined.Equals("1") Then
            DespliegaMensajeVx820(pinpad, "DECLINADA OFFLINE")
        ElseIf sPayWResult.Equals("A") Then
            DespliegaMensajeVx820(pinpad, "APROBADA: " & sAuthCode)
        Else
            DespliegaMensajeVx820(pinpad, "RECHAZADA")
        End If

    End Sub
    Sub DespliegaMensajeVx820(ByRef pinpad As Vx820Segura, ByVal sMensaje As String)
        pinpad.displayText(sMensaje)
        Call Me.MensajeEstatus(sMensaje)
    End Sub

    ''' <summary>
    ''' Writes the output in this order: an optional CHIP_DECLINED|1, the response pairs,
    ''' TERMINAL_ID, an optional PIN_VERIF, then AID, APN, AL and one TAG_EMV line per EMV item. The
    ''' file is overwritten, not appended.
    ''' </summary>
    Function GuardaRespuesta(ByVal sRutaSalida As String, ByVal tRespuesta As Hashtable, ByVal tTransaccion As Hashtable, ByRef sError As String) As Boolean
        ' Esta función guarda la respuesta de la transacción en el archivo de salida, 
        ' en el formato que requiere la farmacia
        Dim bError As Boolean = False
        Dim sVersionEMV As String = ""
        Dim DE, DES As DictionaryEntry ' key = nombre del parámetro, value= valor del parámetro
        Dim sRenglonRespuesta As String = ""
        Dim sPinVerif As String = "" ' Si existe alguno de los siguientes valores en el tag 9F34 significa que se validó con PIN, sin PIN ó por firma Si
        Dim bPin As Boolean = False

        ' Variables extraidas del tag EMV 9F34
        Dim sAID As String = "" ' Aplication Identifier
        Dim sAPN As String = "" ' Aplication Preferred Name (ASCII)=
        Dim sAL As String = ""  ' Aplication Label (ASCII)

        ' bPruebaChipDeclined is set only by MODE|CHD in the input file.
        If Me.bPruebaChipDeclined Then
            sRenglonRespuesta &= "CHIP_DECLINED|1" & Environment.NewLine
        End If

        ' 1.   Inserta nuevos campos (AID=, APN=, AL=) y los valores de TAGS EMV: 9F06, 84, 50, 9F12, 9F26, 9F36, 95, 9A, 9F10, 5A,
        ' Filtro info EMV y almacena el valor del pin_verif (PIN = vale 1 si alguno de los siguientes valores está presente: '5E','45','43','1E','05','03')
        For Each DE In tRespuesta
            ' AID, APN and AL are held back here so that each is written exactly once below,
            ' possibly filled in from EMV tags. Hashtable enumeration order is not fixed, so the
            ' order of these lines may vary.
            If Not (DE.Key.ToString.Equals("AID") Or DE.Key.ToString.Equals("APN") Or DE.Key.ToString.Equals("AL")) Then
                sRenglonRespuesta &= DE.Key.ToString & "|" & DE.Value.ToString & Environment.NewLine
            End If

            ' Filtra los EMV TAGS
            If DE.Key.ToString.Equals("EMV_TAGS") Then
                sVersionEMV = DE.Value.ToString
            ElseIf DE.Key.ToString.Equals("PIN_ENTRY") And DE.Value.ToString.Equals("1") Then
                bPin = True
            ElseIf DE.Key.ToString.Equals("AID") Then
                sAID = DE.Value.ToString
            ElseIf DE.Key.ToString.Equals("APN") Then
                sAPN = DE.Value.ToString
            ElseIf DE.Key.ToString.Equals("AL") Then
                sAL = DE.Value.ToString
            End If
        Next

        ' Agrega el resto de los TAGS de la transacción
        For Each DES In tTransaccion
            If DES.Key.ToString.Equals("TERMINAL_ID") Then
                sRenglonRespuesta &= DES.Key.ToString & "|" & DES.Value.ToString & Environment.NewLine
                Exit For
            End If
        Next
        ' Extrae la información EMV para guardarla
        Dim aEMVTags() As String = Split(extraeEMV(sVersionEMV, sPinVerif, sAID, sAPN, sAL), Environment.NewLine)

        ' 2. Agrega renglon con el PIN, si fue validado con PIN
        If bPin AndAlso Not String.IsNullOrWhiteSpace(sPinVerif) Then
            sRenglonRespuesta &= "PIN_VERIF|" & sPinVerif & Environment.NewLine
        End If

        ' 3. Agrega renglón de la AID, APN, AL
        sRenglonRespuesta &= "AID|" & sAID & Environment.NewLine
        sRenglonRespuesta &= "APN|" & sAPN & Environment.NewLine
        sRenglonRespuesta &= "AL|" & sAL & Environment.NewLine

        ' 4. Agrega renglones con los EMV_TAGS
        Dim sEMVTagRenglon As String
        For Each sEMVTagRenglon In aEMVTags
            If Not String.IsNullOrWhiteSpace(sEMVTagRenglon) Then
                sRenglonRespuesta &= "TAG_EMV|" & sEMVTagRenglon & Environment.NewLine
            End If
        Next

        ' Escribe el archivo de con la respuesta de la transacción
        Try
            My.Computer.FileSystem.WriteAllText(sRutaSalida, sRenglonRespuesta, False)
        Catch exEscribe As Exception
            ' The full text that could not be written goes to the error log, and with sError to
            ' the E0005 line that replaces it there, so the transaction data is kept.
            Me.RegistraError("E0019", "No se pudo escribir el archivo de salida " & sRutaSalida & Environment.NewLine & sRenglonRespuesta)
            bError = True
            sError = "No se puede escribir el archivo de respuesta: " & sRutaSalida & " . Verifique que el nombre del archivo y ruta sean válidos y que el disco no esté lleno." & Environment.NewLine & sRenglonRespuesta
        End Try

        Return Not bError
    End Function
    ''' <summary>
    ''' The given log is overwritten, so it holds only the latest error with a timestamp such as
    ''' "05/03/2024 14:07 | E0004. ...". If that path cannot be written, the error is appended to
    ''' the default log beside the working directory.
    ''' </summary>
    Sub RegistraError(ByVal sNError As String, ByVal sError As String)
        Me.MensajeEstatus(sNError & ". " & sError)
        ' Escribe un archivo en el disco con el error 

        Try
            My.Computer.FileSystem.WriteAllText(sRutaLogError, Format(Now, "dd/MM/yyyy HH:mm | ") & sNError & ". " & sError & vbCrLf, False)
        Catch ex As Exception
            ' Si no se puede escribir en la ruta proporcionada, escribir en el mismo directorio donde está el programa
            Try
                My.Computer.FileSystem.WriteAllText(sRutaLogErrorDefault, Format(Now, "dd/MM/yyyy HH:mm | ") & sNError & ". " & sError & vbCrLf, True)
            Catch ex2 As Exception
                Console.WriteLine("ERROR FATAL. No se puede escribir en el archivo de registro de errores.")
                Call Me.MensajeEstatus("ERROR FATAL. No se puede escribir en el archivo de registro de errores.")
            End Try
        End Try
    End Sub
    ''' <summary>
    ''' Application.DoEvents repaints the label, because Load keeps the UI thread busy until the run
    ''' ends.
    ''' </summary>
    Sub MensajeEstatus(ByVal sMensaje As String)
        ' Muestra en la pantalla del servicio el mensaje que recibe
        lbl_estatus.Text = sMensaje
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Parses a hex string of EMV TLV items and returns one "tag length value" line per item.
    ''' Example: "9F34031E0300" gives the line "9F34 03 1E0300" and sets sPinVerif to "1". Tags are
    ''' compared as uppercase hex. An empty string returns "" and leaves the ByRef values untouched.
    ''' </summary>
    Function extraeEMV(ByVal emv As String, ByRef sPinVerif As String, ByRef sAID As String, ByRef sAPN As String, ByRef sAL As String) As String
        ' Esta función extrae los tag EMV y guarda uno por renglon en sEMV, el PIN vale 1 si alguno de los siguientes valores está presente: '5E','45','43','1E','05','03'
        Dim sEMV As String = ""
        Dim start As Integer = 0
        Dim finTAG As Integer = 0
        Dim inicioDatos As Integer = 0

        While start < emv.Length
            ' 1. Lee zona TAG, pasa de hexadecimal a numero entero
            Dim byteA As Byte = Val("&H" + emv.Substring(start, 2)) ' Un byte en decimal, 12 bytes siguientes son los ultimos

            Dim byteB As Byte
            Dim lenDatos As Integer
            Dim sTag, sLongitud, sValor As String

            ' 2. Terminar la zona TAG identificando cual es el último byte de la zona TAG
            If byteA < 31 Then ' revisar si el TAG fut extendido, mas que 31 = 1 TAG y 31 = último TAG
                sTag = emv.Substring(start, 2)
            Else
                finTAG = start ' Si el TAG no fue extendido, 31 es un ultimo TAG
                ' A first tag byte whose low five bits are all set (mask 31, as with 9F) means
                ' more tag bytes follow. Each following byte with its high bit (128) set means yet
                ' another follows, so for 9F34 the loop stops at 34.
                If (byteA And 31) = 31 Then
                    Do ' Revisa los siguientes 7 bits hasta que encuentra uno que sea 0, el último byte, entero sin signo, caben 127
                        finTAG += 2
                        byteB = Val("&H" + emv.Substring(finTAG, 2))
                    Loop While (byteB And 128) = 128

                    ' Parsea los bytes de la zona TAG en renglon
                    sTag = emv.Substring(start, (finTAG - start) + 2)
                Else ' TAG de 1 BYTE
                    sTag = emv.Substring(start, 2)
                    ' Siguiente byte
                End If
            End If

            ' 3. Lee zona longitud del TAG EMV
            start = finTAG + 2
            lenDatos = Val("&H" + emv.Substring(start, 2)) ' Indica la longitud normal
            sLongitud = emv.Substring(start, 2)

            If lenDatos >= 128 Then
                ' Condición para aplicar ALV
                'si la longitud es 0XXX XXXX o 1XXX XXXX significa que usamos 1 byte y los 7 restantes digitos nos indican
                ' el numero de bytes que siguen para determinar el tamano del campo
                finTAG = start + 2
                Dim bytesLongitud As Integer = lenDatos And 127 ' Número de bytes restantes
                lenDatos = Val("&H" + emv.Substring(finTAG, bytesLongitud * 2)) ' Redefine el numero de bytes que indica la longitud
                sLongitud = sLongitud + emv.Substring(finTAG, bytesLongitud * 2)
                start = finTAG + bytesLongitud * 2 - 2 ' Queda en el último byte de la longitud, como en la forma corta
            End If

            ' 4. Lee zona de datos de la EMV
            inicioDatos = start + 2
            ' The value takes two hex characters per byte, so a length byte of 03 reads six
            ' characters.
            sValor = emv.Substring(inicioDatos, lenDatos * 2)
            start = start + (2 + lenDatos * 2)

            ' Si el sTag equals 5A entonces ocultar los primeros 12 digitos
            If sTag.Equals("5A") AndAlso sValor.Length > 12 Then
                sValor = "XXXXXXXXXXXX" & sValor.Substring(12)
            End If

            sEMV &= sTag & " " & sLongitud & " " & sValor & Environment.NewLine

            ' Si TAG = 9F34, es un array de bytes; byte1 = XX, byte2 = XX, byte3 = 00 (último campo no se muestra); id verif = byte1
            ' si este equal a '5E','45','43','1E','05','03' entonces push "1" a PIN adenas si existe una previa
            If sTag.Equals("9F34") Then
                If (sValor.Substring(0, 2).Equals("03") Or sValor.Substring(0, 2).Equals("05") Or sValor.Substring(0, 2).Equals("1E") _
                    Or sValor.Substring(0, 2).Equals("43") Or sValor.Substring(0, 2).Equals("45") Or sValor.Substring(0, 2).Equals("5E")) Then
                    sPinVerif = "1"
                Else
                    sPinVerif = "0"
                End If
            ElseIf sTag.Equals("4F") And String.IsNullOrWhiteSpace(sAID) Then
                sAID = sValor
            ElseIf sTag.Equals("9F12") And String.IsNullOrWhiteSpace(sAPN) Then
                sAPN = AsciiToString(sValor)
            ElseIf sTag.Equals("50") And String.IsNullOrWhiteSpace(sAL) Then
                sAL = AsciiToString(sValor)
            End If
        End While

        Return sEMV
    End Function
    ''' <summary>
    ''' Each pair of hex digits becomes one character, so "414243" gives "ABC". The input must have
    ''' an even length.
    ''' </summary>
    Function AsciiToString(ByVal sAscii As String) As String
        ' Esta función convierte los pares de números hexadecimales que representan un caracter ascii en el caracter
        ' correspondiente
        Dim sCadena As String = ""
        For byteNum = 0 To sAscii.Length - 1 Step 2
            sCadena &= Convert.ToChar(Convert.ToUInt32(sAscii.Substring(byteNum, 2), 16)).ToString()
        Next
        Return sCadena
    End Function
End Class
