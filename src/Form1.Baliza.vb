' Handles the serial exchange with the device and the form actions built on it: reading
' configuration or log, erasing memory and deleting the log. A request frame is written to the
' port by EnviarTramaXserial. EnviarTrama_EsperarRespuesta then polls the shared buffer
' mvarDatosRecibidosCOM, accumulating bytes once a '#' (35) appears. It passes the result to
' FiltrarInicioTrama_VerificarTrama, which cuts out the length-declared subframe and checks it
' with Verificar_Trama. Button handlers disable the controls, run the exchange, then re-enable the
' controls and close the port. Log bytes are decoded as 8-byte records into text lines and saved
' to a file chosen by the user.
Imports System.IO
Imports System.Text

Partial Public Class Form1
    Inherits Form

    ' Envía la trama y espera a recibir una respuesta durante MAX_RETARDO_COMUNICACIONES ms. Si no
    ' hay respuesta en ese tiempo, vuelve a intentarlo (hasta en MAX_REINTENTOS ocasiones). Cuando recibe algo,
    ' debe esperar a que haya recibido todos los datos que le tengan que mandar. El indicador de inicio de trama es el
    ' símbolo almohadilla (#).
    Public Function EnviarTrama_EsperarRespuesta(ByVal TramaIn As Byte(), ByRef RespuestaValorada As String,
                                                 Optional ByVal MAX_RETARDO_COMUNICACIONES As Integer = 2000,
                                                 Optional ByVal MAX_REINTENTOS As Integer = 2) As Byte()

        ' Counts timeouts across all attempts and is never reset inside the For loop, so together
        ' with MAX_REINTENTOS it ends the whole retry sequence, not just one attempt.
        Dim Contador As Integer = 0

        ' Runtime errors jump to ERR_. Error number 5 sets the connection error flag and resumes
        ' at the next statement. Any other error falls through into the TimeOut label, so the
        ' caller sees "TimeOut".
        On Error GoTo ERR_

        Dim Inicio As Integer = 0
        ' Empties the shared receive buffer before sending, so bytes left from an earlier exchange
        ' are not taken as part of this response.
        mvarDatosRecibidosCOM = {}
        Dim Resultado_Rx As Byte() = Nothing
        Dim t0 As DateTime
        Dim i As Integer
        Dim TramaOk As Boolean = False

        ' An empty request returns Nothing at once and leaves RespuestaValorada untouched.
        If TramaIn.Length = 0 Then
            Return Nothing
        End If

        mvarProcesoConexionError = False
        For i = 1 To MAX_REINTENTOS
            Console.WriteLine("========>>>> Enviar trama, reintento " & i & " (" & Now.ToLongTimeString() & ")")
            ' The retry label is shown only when more than one attempt is allowed.
            If MAX_REINTENTOS >= 2 Then
                lblIntento.Visible = True
                lblIntento.Text = "Retry: " & i & "/" & MAX_REINTENTOS
            End If

            ' Resets per attempt so a partial frame gathered before a resend is discarded.
            Resultado_Rx = Nothing
            If EnviarTramaXserial(TramaIn) Then
                ' -------------- Esperando respuesta---------------
                ' ---------------------------------------------------------
                t0 = Now.AddMilliseconds(MAX_RETARDO_COMUNICACIONES)
                Do
                    ' Keeps the form processing its message queue while this loop busy-waits for
                    ' data.
                    My.Application.DoEvents()

                    ' On the deadline, Contador is incremented. Below MAX_REINTENTOS, Exit Do
                    ' returns to the For loop and the frame is resent. Once it is reached, control
                    ' jumps to TimeOut. Example: with MAX_REINTENTOS = 2, the first 2000 ms
                    ' timeout resends and the second one returns "TimeOut". With 1, as in
                    ' Enviar_Telemando_Modo_PC, the first timeout ends the call.
                    If Now > t0 Then
                        Contador += 1
                        t0 = Now.AddMilliseconds(MAX_RETARDO_COMUNICACIONES)
                        mvarProcesoConexionError = True
                        If Contador >= MAX_REINTENTOS Then
                            GoTo TimeOut
                        Else
                            Exit Do
                        End If
                    End If

                    ' Also leaves when the error flag was raised elsewhere, such as by the error 5
                    ' handler, and the timeout count is already exhausted.
                    If mvarProcesoConexionError = True And Contador >= MAX_REINTENTOS Then GoTo TimeOut

                    ' Buffer de recepción
                    ' ----------------------------------------------------------------------------------
                    If Not IsNothing(mvarDatosRecibidosCOM) AndAlso mvarDatosRecibidosCOM.Length > 0 Then

                        ' Takes the bytes received so far and replaces the shared buffer with an
                        ' empty one, so the next poll sees only bytes that arrive later.
                        Dim DatosRecibidosPorCom_bak As Byte() = mvarDatosRecibidosCOM
                        mvarDatosRecibidosCOM = {} ' Se vacía pq ya se ha almacenado parte de la trama

                        ' Se van añadiendo a la trama los bytes que van llegando
                        ' ----------------------------------------------------------------------------------
                        If Resultado_Rx Is Nothing Then
                            Resultado_Rx = DatosRecibidosPorCom_bak
                        Else
                            ' Appends the new chunk to the bytes already held for this attempt.
                            Resultado_Rx = Resultado_Rx.Concat(DatosRecibidosPorCom_bak).ToArray
                        End If

                        ' Hasta que no llegue el símbolo de inicio de trama (#) se sigue esperando.
                        If Resultado_Rx.Contains(35) = False Then
                            Resultado_Rx = Nothing
                        Else
                            Inicio = Array.IndexOf(Resultado_Rx, CByte(35))
                        End If
                    End If

                    ' Buffer de procesamiento
                    ' Verificación de trama
                    ' ----------------------------------------------------------------------------------------
                    If Not IsNothing(Resultado_Rx) AndAlso Resultado_Rx.Length > Inicio + 5 AndAlso
                           Resultado_Rx.Length >= (Inicio + Resultado_Rx(Inicio + 4)) Then

                        ' Runs only after more than Inicio + 5 bytes are held and the total
                        ' reaches Inicio plus the length byte found 4 places after '#'. Example:
                        ' '#' at index 2 with length byte 13 needs at least 15 bytes. A failed
                        ' check returns what follows the rejected frame, so a second call tries
                        ' the next candidate in the same buffer.
                        Resultado_Rx = FiltrarInicioTrama_VerificarTrama(Resultado_Rx, TramaIn, TramaOk)
                        If TramaOk = False Then
                            Resultado_Rx = FiltrarInicioTrama_VerificarTrama(Resultado_Rx, TramaIn, TramaOk)
                        End If
                        ' Re-reads the start index on the reduced buffer, so the length test in
                        ' the next pass measures from the right place.
                        Inicio = Array.IndexOf(Resultado_Rx, CByte(35))

                        ' On success, Exit For leads to the Return below, which hands back only
                        ' the verified subframe returned by the filter.
                        If TramaOk Then
                            RespuestaValorada = "Ok"
                            Console.WriteLine("!!!!===== Verificación OK de trama ====!!!!")
                            Exit For
                        End If
                    End If
                Loop
            Else
                ' A failed write skips waiting; Resultado_Rx is still Nothing here because it was
                ' reset for this attempt.
                GoTo COM_Ocupado
            End If
        Next

        Return Resultado_Rx

' Reports the error and, for error 5, marks the connection as failed and continues with the
' statement after the one that failed.
ERR_:
        Console.WriteLine("Error: " & Err.Number & " ==> " & Err.Description)
        If Err.Number = 5 Then
            mvarProcesoConexionError = True
            Resume Next
        End If

' Returns whatever bytes were gathered, even though they were never verified. Callers must judge
' the outcome by RespuestaValorada, not by whether the result is Nothing.
TimeOut:
        RespuestaValorada = "TimeOut"
        Return Resultado_Rx
StopComunicacion:
        RespuestaValorada = "StopComunicacion"
        Return Resultado_Rx
' Reached when EnviarTramaXserial could not connect or write.
COM_Ocupado:
        RespuestaValorada = "COM_Ocupado"
        Return Resultado_Rx

    End Function

    ''' <summary>
    ''' Accepts a response only if byte 0 is '#' and bytes 1 to 3 equal characters 1 to 3
    ''' (zero-based) of mvarCabeceraTramaRespuesta. Its length byte must be at least
    ''' respuesta.Length - 1. Bytes 5 to 9 must match the request, which under
    ''' MontarTrama_SolicitudGeneral's layout are command, subcommand and the three position bytes.
    ''' Finally it must pass VerificarCRC16. The inner checks use And, so every comparison runs; a
    ''' request shorter than 10 bytes throws, which is reported and yields False.
    ''' </summary>
    Private Function Verificar_Trama(ByVal trama As Byte(), ByVal respuesta As Byte()) As Boolean

        Try

            ' Verifica cabecera
            If respuesta.Length > 3 AndAlso (respuesta(0) = 35 And
                                            respuesta(1) = Asc(mvarCabeceraTramaRespuesta(1)) And
                                            respuesta(2) = Asc(mvarCabeceraTramaRespuesta(2)) And
                                            respuesta(3) = Asc(mvarCabeceraTramaRespuesta(3))) Then

                ' Verifica id.
                If respuesta.Length > 9 AndAlso (respuesta(4) >= respuesta.Length - 1 And
                                                trama(5) = respuesta(5) And
                                                trama(6) = respuesta(6) And
                                                trama(7) = respuesta(7) And
                                                trama(8) = respuesta(8) And
                                                trama(9) = respuesta(9)) Then

                    ' Verifica CRC
                    If VerificarCRC16(respuesta) Then
                        Return True
                    End If
                End If
            End If

            Return False
        Catch ex As Exception
            MsgBox(Err.Description, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Decodes the bytes as ASCII, one character per byte, so the 1-based InStr position of the
    ''' header maps to array index Inicio - 1. The length byte then sits at index Inicio + 3. If the
    ''' header is not found, the input is returned unchanged with VerficacionOk False.
    ''' </summary>
    Public Function FiltrarInicioTrama_VerificarTrama(ByVal tramaRespuesta As Byte(),
                                                      ByVal TramaOriginal As Byte(),
                                                      ByRef VerficacionOk As Boolean) As Byte()
        Try
            ' Valdrá TRUE sólo si se ha filtrado inicio de trama y se ha conseguido validar la trama
            ' -------------------------------------------------------------------------------------
            VerficacionOk = False

            Dim Inicio As Integer = InStr(ASCIIEncoding.ASCII.GetString(tramaRespuesta),
                                          mvarCabeceraTramaRespuesta) ' cabecera respuesta

            ' Si NO existe inicio de trama
            ' -----------------------------------
            If Inicio <= 0 Then
                Return tramaRespuesta
            End If

            Dim fin As Integer
            Dim trama_aux As Byte()

            ' Si la longitud es estructuralmente correcta
            If Inicio >= 1 AndAlso tramaRespuesta.Length >= Inicio + tramaRespuesta(Inicio + 4 - 1) - 1 Then

                ' Es estructuralmente correcta (la longitud de trama al menos debe ser desde HEADER + LNG hasta CRC TRAMA
                ' -------------------------------------------------------------------------------------------------------
                fin = Inicio + tramaRespuesta(Inicio + 4 - 1) - 2

                ' Si el Fin calculado es correcto
                If fin <= tramaRespuesta.Length Then

                    ' Builds a buffer of exactly the declared length, which is what
                    ' Verificar_Trama checks against.
                    ReDim trama_aux(0 To tramaRespuesta(Inicio + 4 - 1) - 1)

                    Array.Copy(tramaRespuesta, Inicio - 1, trama_aux, 0, tramaRespuesta(Inicio + 4 - 1))

                    ' Extrae la subtrama y valida.
                    ' ----------------------------------------------------------------------------------
                    If Verificar_Trama(TramaOriginal, trama_aux) Then
                        VerficacionOk = True
                        Return trama_aux
                    Else
                        ' On failure, returns only the bytes after fin, so the rejected frame and
                        ' anything before it are dropped. Example: Length 20 with fin 14 leaves
                        ' the 5 bytes at indices 15 to 19. If fin is the last index, the result is
                        ' an empty array.
                        ReDim trama_aux(0 To tramaRespuesta.Length - fin - 2)
                        Array.Copy(tramaRespuesta, fin + 1, trama_aux, 0, tramaRespuesta.Length - fin - 1)
                        Return trama_aux
                    End If
                Else
                    Return tramaRespuesta
                End If

                ' Si NO es estructuralmente correcta (la longitud de trama al menos debe ser desde HEADER
                ' + LNG hasta CRC TRAMA
                ' ---------------------------------------------------------------------------------
            Else
                ' Extrae toda la subtrama desde el inicio de trama.
                ' -------------------------------------------------------------------------------
                Dim trama_aux2(0 To tramaRespuesta.Length - Inicio) As Byte
                ' With too few bytes for the declared length, keeps everything from the header
                ' onward and drops only the leading bytes, so waiting can continue on a trimmed
                ' buffer.
                Array.Copy(tramaRespuesta, Inicio - 1, trama_aux2, 0, tramaRespuesta.Length - Inicio + 1)
                Return trama_aux2
            End If


        Catch ex As Exception

            ' Any exception, such as a length byte index past the end, leaves the buffer as it was
            ' and VerficacionOk False.
            Return tramaRespuesta

        End Try
    End Function

    ''' <summary>
    ''' Connects through ConectarCom and writes only if the port is open. An empty frame counts as
    ''' success without writing anything.
    ''' </summary>
    Public Function EnviarTramaXserial(ByVal Trama As Byte()) As Boolean

        Try

            If ConectarCom() Then
                If comActivo.IsOpen Then
                    If Trama.Length = 0 Then Return True

                    ' Drops pending input and output first, so stale bytes cannot mix with the
                    ' reply to this frame.
                    comActivo.DiscardInBuffer()
                    comActivo.DiscardOutBuffer()

                    comActivo.Write(Trama, 0, Trama.Length)

                    Return True
                Else
                    MsgBox("There is no connection to the recipient.", MsgBoxStyle.Information, "Without connection")
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            MsgBox(Err.Description, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    Private Sub BtnLeerDispositivo_Click(sender As Object, e As EventArgs) Handles btnLeerDispositivo.Click

        Lectura_Baliza(SUBCOMANDO_LECTURA.CONFIGURACION)

    End Sub

    ''' <summary>
    ''' Returns silently if the port does not open, before the cursor or controls are touched. The
    ''' inner handler restores the UI and closes the port on failure; the outer one catches errors
    ''' raised during that restoration.
    ''' </summary>
    Private Sub Lectura_Baliza(ByVal SubcomandoIn As SUBCOMANDO_LECTURA)

        Try

            Try
                ConectarCom()

                ' Chequear estar conectado al puerto.
                If comActivo.IsOpen = False Then Exit Sub
                Me.Cursor = Cursors.WaitCursor
                HabilitarControles(False)

                ' Inicializar controles sólo si se está leyendo la configuración
                If SubcomandoIn = SUBCOMANDO_LECTURA.CONFIGURACION Then
                    Inicializar_Controles()
                End If
                If Montar_y_EnviarTrama(COMANDO.LECTURA, SubcomandoIn) Then
                    ' Waits 1000 ms after a successful exchange before restoring the UI.
                    Mi_Sleep(1000)
                    Me.Cursor = Cursors.WaitCursor
                    Me.Refresh()
                Else

                    MsgBox("Process finished with errors.", MsgBoxStyle.Information)
                End If

                mvarBalizaLeida = True
                Me.Cursor = Cursors.Default
                HabilitarControles(True)
                DesconectarCom()

            Catch ex As Exception
                Me.Cursor = Cursors.Default
                HabilitarControles(True)
                DesconectarCom()
                MsgBox(ex.Message, MsgBoxStyle.Critical)
            End Try


        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Resets every field to its default. Each NumericUpDown value must lie within that control's
    ''' Minimum and Maximum. Otherwise an exception skips the remaining resets and is shown in a
    ''' message box.
    ''' </summary>
    Private Sub Inicializar_Controles()

        Try
            txtName.Text = ""
            cmbTypeShip.SelectedIndex = 0
            nudDimBow.Value = 1
            nudDimStern.Value = 1
            nudDimPort.Value = 1
            nudDimStarboard.Value = 1
            txtCallSign.Text = ""
            cmbExt_Func1.SelectedIndex = 0
            cmbExt_State1.SelectedIndex = 0
            nudExt_Temp1.Value = 0
            cmbExt_Func2.SelectedIndex = 0
            cmbExt_State2.SelectedIndex = 0
            nudExt_Temp2.Value = 0
            cmbExt_Func3.SelectedIndex = 0
            cmbExt_State3.SelectedIndex = 0
            nudExt_Temp3.Value = 0
            txtMMSI.Text = ""
            txtVendorID.Text = ""
            nudUnitModelCode.Value = 0
            nudSerialNumber.Value = 0
            nudPowerBatOFF.Value = 0
            nudPowerBatON.Value = 0
            nudPowerPanelOFF.Value = 0
            nudPowerPanelON.Value = 0
            nudGPS_MinSat.Value = 1
            nudGPS_MinCalidad.Value = 1
            nudGPS_MinUpdateDate.Value = 0
            nudClsB_ComState.Value = 0
            nudClsB_CSUnit.Value = 0
            nudClsB_DisplayFlag.Value = 0
            nudClsB_DSCFlag.Value = 0
            nudClsB_BandFlag.Value = 0
            nudClsB_Msg22Flag.Value = 0
            nudClsB_RaimFlag.Value = 0
            nudClsB_AsignedModeFlag.Value = 0
            nudClsB_ComStateSelFlag.Value = 0


        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub CmbListaPuertos_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbListaPuertos.SelectedIndexChanged
        Try
            ' Saves the chosen port name to the application settings; any error is silently
            ' ignored.
            My.Settings.PuertoConexion = sender.text
            My.Settings.Save()
        Catch ex As Exception
        End Try

    End Sub

    Private Sub TxtName_TextChanged(sender As Object, e As EventArgs) Handles txtName.TextChanged
        Try
            ImpedirCaracteresRaros(sender)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try

    End Sub

    Private Sub BtnHelp_Click(sender As Object, e As EventArgs)

        Try
            ' Opens the PDF in the HELP folder next to the executable; any failure is shown in a
            ' message box.
            Dim sPath As String = Application.StartupPath & "\HELP\dAIS-MAN-ING.pdf"

            Dim procHelp = New System.Diagnostics.Process()
            procHelp.StartInfo.FileName = sPath
            procHelp.Start()

        Catch ex As Exception
            MsgBox("Error opening help file: " & ex.Message)
        End Try

    End Sub

    Private Sub LblVersion_Click(sender As Object, e As EventArgs) Handles lblVersion.Click
        frmInformacion.ShowDialog()
    End Sub

    Public Function Test_Activar_Modo_PC() As Boolean

        Try
            Return False

        Catch ex As Exception
            lblInfoModoTest.Text = "PC ON (ERROR)"
            lblInfoModoTest.Refresh()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends PC mode subcommand 0 and succeeds only if the byte at POS_RESULTADO equals
    ''' RESPUESTA_OK. A Nothing result, a different byte or an exception, such as a reply too short
    ''' to index, shows the error label and returns False.
    ''' </summary>
    Public Function Test_DESActivar_Modo_PC() As Boolean
        Try

            Dim resultado As Byte() = Enviar_Telemando_Modo_PC(0)
            If resultado Is Nothing Then
                lblInfoModoTest.Text = "PC OFF (ERROR)"
                lblInfoModoTest.Refresh()
                Return False
            ElseIf resultado(POS_RESULTADO) = RESPUESTA_OK Then
                lblInfoModoTest.Text = "PC OFF (OK)"
                lblInfoModoTest.Refresh()
                Return True
            Else
                lblInfoModoTest.Text = "PC OFF (ERROR)"
                lblInfoModoTest.Refresh()
                Return False
            End If

        Catch ex As Exception
            lblInfoModoTest.Text = "PC OFF (ERROR)"
            lblInfoModoTest.Refresh()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends the PC-mode-off command only when the caller reports the mode as active; all
    ''' exceptions are swallowed.
    ''' </summary>
    Public Sub Desactivar_Modo_PC(ByVal activado As Boolean)
        Try
            If activado Then
                Test_DESActivar_Modo_PC()
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Function Enviar_Telemando_Modo_PC(ByVal Subcomando As Byte) As Byte()

        Try
            ' Uses one attempt with a 1000 ms wait, so a missing reply ends after about one
            ' second.
            Dim Trama() As Byte = MontarTrama_SolicitudGeneral(COMANDO.MODO_PC, Subcomando, 0, 0)
            Dim RespuestaValorada As String = ""
            Return EnviarTrama_EsperarRespuesta(Trama, RespuestaValorada, 1000, 1)
        Catch ex As Exception
            MsgBox("Error sending frame: " & ex.Message, MsgBoxStyle.Exclamation)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a 13-byte request. Byte 0 is 64 where responses use 35, bytes 1 to 3 share the
    ''' response header characters, and byte 4 holds 13, the frame's own length. Then come command,
    ''' subcommand, three bytes of PosIni taken from Uint32ToBytes indices 2, 1, 0, and Longitud. A
    ''' subcommand or length outside 0 to 255 overflows the Byte assignment, and the caught
    ''' exception returns Nothing.
    ''' </summary>
    Public Function MontarTrama_SolicitudGeneral(ByVal Comando As COMANDO, ByVal Subcomando As Integer, ByVal PosIni As Integer, ByVal Longitud As Integer) As Byte()
        Try
            Dim Trama(0 To 12) As Byte
            Trama(0) = 64
            Trama(1) = Asc(mvarCabeceraTramaRespuesta(1))
            Trama(2) = Asc(mvarCabeceraTramaRespuesta(2))
            Trama(3) = Asc(mvarCabeceraTramaRespuesta(3))
            Trama(4) = 13
            Trama(5) = Comando
            Trama(6) = Subcomando
            Dim PosIniArray() As Byte = Uint32ToBytes(PosIni)
            Trama(7) = PosIniArray(2)
            Trama(8) = PosIniArray(1)
            Trama(9) = PosIniArray(0)
            Trama(POS_RESULTADO) = Longitud

            ' CalcularCRC16 is called on the filled frame with a count of Trama.Length - 3 (10)
            ' before the frame is returned.
            CalcularCRC16(Trama, Trama.Length - 3, True)

            Return Trama

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Sub BtnBorrarMemo_Click(sender As Object, e As EventArgs) Handles btnBorrarMemo.Click

        Try
            ' Answering No restores the UI and exits before any frame is sent.
            If MsgBox("Are you sure?", vbQuestion Or vbYesNo, Nothing) = MsgBoxResult.No Then
                HabilitarControles(True)
                Me.Cursor = Cursors.Default
                Exit Sub
            End If

            Me.Cursor = Cursors.WaitCursor
            HabilitarControles(False)
            ' The port is opened by the send path and closed afterwards whether or not the erase
            ' succeeded.
            If Montar_y_EnviarTrama_BorradoMemoria(COMANDO.ESCRITURA) Then

                MsgBox("Memory cleared successfully.", MsgBoxStyle.Information, Nothing)
            End If
            HabilitarControles(True)
            DesconectarCom()
            Me.Cursor = Cursors.Default
        Catch ex As Exception
            Me.Cursor = Cursors.Default
            HabilitarControles(True)
            MsgBox("Initialize memo error: " & ex.Message, MsgBoxStyle.Exclamation, Nothing)
            DesconectarCom()
        End Try
    End Sub

    ''' <summary>
    ''' Each frame gets a 50 ms pause, then up to 3 attempts of 1500 ms. The status string is judged
    ''' by ProcesadoComun_RespuestaValorada and the frame by Procesar_Trama_Respuesta. The first
    ''' failure closes the port and returns False. True requires every frame in the list to be
    ''' counted.
    ''' </summary>
    Public Function Montar_y_EnviarTrama_BorradoMemoria(ByVal Comando As Integer) As Boolean

        Try
            Dim LstTramas As List(Of Byte()) = MontarTrama_BorradoMemoria()
            If IsNothing(LstTramas) OrElse LstTramas.Count = 0 Then
                MsgBox("An error has occurred during the phase prior to requesting information.", MsgBoxStyle.Exclamation)
                Return False
            End If

            Dim cantRecibida As Integer = 0

            Dim wasAct As Boolean = Test_Activar_Modo_PC()


            For i As Integer = 0 To LstTramas.Count - 1

                Mi_Sleep(50)

                Dim RespuestaValorada As String = ""
                Dim Resultado() As Byte = EnviarTrama_EsperarRespuesta(LstTramas(i), RespuestaValorada, 1500, 3)


                If ProcesadoComun_RespuestaValorada(RespuestaValorada) Then

                    If Procesar_Trama_Respuesta(Resultado) Then
                        cantRecibida += 1
                        Continue For
                    Else
                        DesconectarCom()
                        Return False
                    End If

                Else
                    DesconectarCom()
                    Return False
                End If
            Next


            ' The PC-mode-off command runs here only when wasAct is True; the Catch path below
            ' always attempts it.
            Desactivar_Modo_PC(wasAct)

            DesconectarCom()

            If cantRecibida = LstTramas.Count Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Desactivar_Modo_PC(True)
            DesconectarCom()
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Fills 98 bytes with &amp;HFF and wraps them in one write frame at position 0. The list
    ''' therefore holds exactly one frame, added as a copy.
    ''' </summary>
    Public Function MontarTrama_BorradoMemoria() As List(Of Byte())

        Try
            Dim lst As New List(Of Byte())
            Dim bytesMemset As Integer = 98 ' Por ejemplo
            Dim memset_array(0 To bytesMemset - 1) As Byte

            For i As Integer = 0 To bytesMemset - 1
                memset_array(i) = &HFF
            Next


            memset_array = MontarTrama_EscrituraGeneral(COMANDO.ESCRITURA, 0, memset_array, 0)
            lst.Add(ArrayCopy(memset_array))

            Return lst

        Catch ex As Exception
            MsgBox("Error collecting configuration data.", MsgBoxStyle.Critical)
            Return Nothing
        End Try
    End Function

    Private Sub Controles_KeyPress(sender As Object, e As KeyPressEventArgs) Handles nudExt_Temp3.KeyPress,
                                                                                     nudExt_Temp2.KeyPress,
                                                                                     nudExt_Temp1.KeyPress,
                                                                                     nudPowerPanelOFF.KeyPress,
                                                                                     nudPowerPanelON.KeyPress,
                                                                                     nudPowerBatOFF.KeyPress,
                                                                                     nudPowerBatON.KeyPress,
                                                                                     nudGPS_MinCalidad.KeyPress


        Try
            ' Replaces a typed decimal separator that the fields do not accept with the accepted
            ' one.
            If e.KeyChar = mvarSimboloDecimalMalo Then
                e.KeyChar = mvarSimboloDecimalBueno
            End If

        Catch ex As Exception

        End Try

    End Sub

    Private Sub BtnReadLog_Click(sender As Object, e As EventArgs) Handles btnReadLog.Click

        Try

            ' Resets the log index and makes the log buffer empty. If the read fills nothing,
            ' ProcesarLog reports that there is no log to show.
            mvarIndiceLog = 0
            ReDim mvarLecturaLog(-1)
            Me.Cursor = Cursors.WaitCursor

            Lectura_Baliza(SUBCOMANDO_LECTURA.LOG)

            ' Decodes whatever mvarLecturaLog and mvarIndiceLog hold after the read.
            ProcesarLog()
            lblPorcentaje.Text = ""
            Me.Cursor = Cursors.Default


        Catch ex As Exception
            lblPorcentaje.Text = ""
            Me.Cursor = Cursors.Default
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Treats the log as a ring of 8-byte records. Output starts at record mvarIndiceLog, runs to
    ''' the end, then wraps to records 0 to mvarIndiceLog - 1. Example: 80 bytes with index 3 gives
    ''' records 3 to 9, then 0 to 2. With index 0, the second loop does not run. A trailing partial
    ''' record is skipped by the Length - 8 bound.
    ''' </summary>
    Private Sub ProcesarLog()
        Try
            Dim cadena As String = ""
            If mvarLecturaLog.Length > 0 Then
                Dim start As Integer = mvarIndiceLog * 8

                For i = start To mvarLecturaLog.Length - 8 Step 8

                    cadena = cadena & Procesar_SubTramoLog(i)
                Next

                For i = 0 To mvarIndiceLog * 8 - 8 Step 8
                    cadena = cadena & Procesar_SubTramoLog(i)
                Next

                If cadena.Length > 0 Then
                    Me.Cursor = Cursors.Default
                    Dim dlg As New SaveFileDialog()
                    dlg.Filter = "log file (*.txt)|*.txt|All files (*.*)|*.*"
                    dlg.RestoreDirectory = True

                    If dlg.ShowDialog() = DialogResult.OK Then

                        ' The whole text is written in one call. The file's existence afterwards
                        ' decides which message is shown.
                        Dim objWriter As New System.IO.StreamWriter(dlg.FileName)
                        objWriter.WriteLine(cadena)
                        objWriter.Close()
                        If System.IO.File.Exists(dlg.FileName) = True Then
                            MsgBox("Process done correctly.", MsgBoxStyle.Information)

                        Else
                            MsgBox("An error has occurred.", MsgBoxStyle.Exclamation)
                        End If

                    End If
                Else
                    Me.Cursor = Cursors.Default
                    MsgBox("No log to show [1].")
                End If
            Else
                Me.Cursor = Cursors.Default
                MsgBox("No log to show [2].")
            End If

        Catch ex As Exception
            Me.Cursor = Cursors.Default
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' The record layout is: bytes 0 to 3, a big-endian date number; byte 4, seconds; byte 5, alarm
    ''' code; bytes 6 and 7, a big-endian value. A record whose first four bytes are all 255 or all
    ''' 0 is an empty slot and yields "". A first byte of 128 or more overflows Integer, so the
    ''' Catch drops the record.
    ''' </summary>
    Private Function Procesar_SubTramoLog(ByVal posIni As Integer) As String
        Try
            If (mvarLecturaLog(posIni + 0) = 255 And mvarLecturaLog(posIni + 1) = 255 And
                                       mvarLecturaLog(posIni + 2) = 255 And mvarLecturaLog(posIni + 3) = 255) Or
               (mvarLecturaLog(posIni + 0) = 0 And mvarLecturaLog(posIni + 1) = 0 And
                                       mvarLecturaLog(posIni + 2) = 0 And mvarLecturaLog(posIni + 3) = 0) Then
                Return ""
            End If
            Dim fecha As String = ""
            Dim valorFecha As Integer = mvarLecturaLog(posIni + 0) * 65536 * 256 + mvarLecturaLog(posIni + 1) * 65536 + mvarLecturaLog(posIni + 2) * 256 + mvarLecturaLog(posIni + 3)
            Dim segundos As Integer = mvarLecturaLog(posIni + 4)
            Dim alarma As Byte = mvarLecturaLog(posIni + 5)
            Dim valorAlarma As Integer = mvarLecturaLog(posIni + 6) * 256 + mvarLecturaLog(posIni + 7)

            ' The date number is read as decimal digits MMDDYYhhmm. Example: 1231241530 gives
            ' month 12, day 31, year 24, hour 15 and minute 30, printed as 31/12/2024 15:30
            ' followed by the seconds.
            Dim mes As Integer = Math.Floor(valorFecha / 100000000)
            Dim valorFecha1 As Integer = valorFecha - mes * 100000000
            Dim day As Integer = Math.Floor(valorFecha1 / 1000000)
            Dim valorFecha2 As Integer = valorFecha1 - day * 1000000
            Dim year As Integer = Math.Floor(valorFecha2 / 10000)
            Dim valorFecha3 As Integer = valorFecha2 - year * 10000
            Dim hour As Integer = Math.Floor(valorFecha3 / 100)
            Dim minute As Integer = valorFecha3 - hour * 100

            ' Rejects impossible fields rather than printing them, so garbage records disappear
            ' from the output.
            If mes = 0 Or mes > 12 Or day = 0 Or day > 31 Or hour > 23 Or minute > 59 Or segundos > 59 Then
                Return ""
            End If

            fecha = day.ToString().PadLeft(2, "0") & "/" & mes.ToString().PadLeft(2, "0") & "/" & (year + 2000) & " " & hour.ToString().PadLeft(2, "0") & ":" & minute.ToString().PadLeft(2, "0") & ":" & segundos.ToString().PadLeft(2, "0")
            Dim valorVoltios As String = ""
            ' Alarm codes 0 to 4 show the value divided by 100 with two decimals, so 1234 becomes
            ' 12.34. Other codes show the raw integer.
            If alarma <= 4 Then
                valorVoltios = FormatNumber(CType((valorAlarma / 100), Single), 2, True, False, False)
            Else
                valorVoltios = valorAlarma
            End If

            ' Builds a tab-separated line of date, alarm name and value. An alarm code with no
            ' entry in mvarListaAlarmas raises an exception, and the record becomes "".
            Return fecha & vbTab & mvarListaAlarmas(alarma) & vbTab & valorVoltios & vbNewLine
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Sub BtnDelLog_Click(sender As Object, e As EventArgs) Handles btnBorrarLog.Click
        Borrar_ZonaLog_Baliza()
    End Sub

    'Pone a cero el indice del log y reinicia la baliza
    Private Sub Borrar_ZonaLog_Baliza()

        ' After confirmation, sends the REINICIO command with subcommand 2. The success message
        ' appears only when the send returns True; controls are re-enabled and the port is closed
        ' either way.
        Try
            If MsgBox("Are you sure?", vbQuestion Or vbYesNo, Nothing) = MsgBoxResult.No Then
                HabilitarControles(True)
                Me.Cursor = Cursors.Default
                Exit Sub
            End If

            Me.Cursor = Cursors.WaitCursor
            HabilitarControles(False)
            If Montar_y_EnviarTrama(COMANDO.REINICIO, 2) Then

                MsgBox("Log deleted successfully.", MsgBoxStyle.Information, Nothing)
            End If
            HabilitarControles(True)
            DesconectarCom()
            Me.Cursor = Cursors.Default
        Catch ex As Exception
            Me.Cursor = Cursors.Default
            HabilitarControles(True)
            MsgBox("Delete log error: " & ex.Message, MsgBoxStyle.Exclamation, Nothing)
            DesconectarCom()
        End Try
    End Sub

End Class
