' Loads and saves the form's configuration fields to a text file, fills and opens the serial port,
' and drives sending the configuration to the device over it. A file holds one "key@#@value" line
' per control, where the key is the control's Name property; btnEscribirFichero_Click writes these
' lines and btnLeerFichero_Click parses them back. Device exchanges go through
' Montar_y_EnviarTrama, which builds a list of frames for a command and sends them one at a time,
' while the DataReceived handler appends incoming bytes to mvarDatosRecibidosCOM. comActivo takes
' its port name from cmbListaPuertos, and mvarModoUsuario decides which fields only MSM mode may
' load or must fill. BtnEscribirDispositivo_Click validates the form, disables the UI through
' HabilitarControles, sends the frames, then re-enables the UI and disconnects.
Imports System.IO

Imports System.IO.Ports
Imports System.ComponentModel

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Reads the chosen file in one go and applies each recognised key to the control of the same
    ''' name.
    ''' </summary>
    Private Sub btnLeerFichero_Click(sender As Object, e As EventArgs) Handles btnLeerFichero.Click

        Try


            Dim Cadena As String = ""
            Dim Lineas As String() = New String() {}
            Dim Palabras As String() = New String() {}
            Dim mLValor As String = ""

            Dim opfFicheroLectura As New OpenFileDialog
            With opfFicheroLectura
                .Filter = "Conf file (*.svmcnf)|*.svmcnf|All files (*.*)|*.*"
                .RestoreDirectory = True
            End With


            ' Cancelling the dialog skips loading, and mLValor stays "", so no confirmation
            ' appears.
            If opfFicheroLectura.ShowDialog() = DialogResult.OK Then
                Dim objReader As New System.IO.StreamReader(opfFicheroLectura.FileName)
                Cadena = objReader.ReadToEnd
                objReader.Close()

                ' Splitting on vbCrLf matches the Join used when saving, so a saved file
                ' round-trips. A file with bare LF line breaks becomes a single line with many
                ' separators and loads nothing.
                Lineas = Split(Cadena, vbCrLf)
                For Cont As Integer = 0 To Lineas.Count - 1 Step 1
                    ' A blank line, a line without the separator, or a value that itself contains
                    ' "@#@" gives a length other than 2 and is skipped.
                    Palabras = Split(Lineas(Cont), "@#@")
                    'tratar las llaves conocidas:
                    If Palabras.Length = 2 Then
                        ' mLValor keeps the value of the last line that split into two parts,
                        ' and that alone decides the confirmation message. An unknown key or one
                        ' blocked by the mode still shows it, while a last value of "" hides it
                        ' even if fields were loaded.
                        mLValor = Palabras(1)
                        ' Values stay strings and are converted implicitly when assigned. A
                        ' non-numeric value, or an index or number outside a control's range,
                        ' throws. The Catch then shows the message, and controls already set from
                        ' earlier lines keep their new values.
                        Select Case Palabras(0)

                            Case txtName.Name
                                txtName.Text = mLValor
                            Case cmbTypeShip.Name
                                cmbTypeShip.SelectedIndex = mLValor
                            Case nudDimBow.Name
                                nudDimBow.Value = mLValor
                            Case nudDimStern.Name
                                nudDimStern.Value = mLValor
                            Case nudDimPort.Name
                                nudDimPort.Value = mLValor
                            Case nudDimStarboard.Name
                                nudDimStarboard.Value = mLValor
                            Case txtCallSign.Name
                                txtCallSign.Text = mLValor
                            Case cmbExt_Func1.Name
                                cmbExt_Func1.SelectedIndex = mLValor
                            Case cmbExt_State1.Name
                                cmbExt_State1.SelectedIndex = mLValor
                            Case nudExt_Temp1.Name
                                nudExt_Temp1.Value = mLValor
                            Case cmbExt_Func2.Name
                                cmbExt_Func2.SelectedIndex = mLValor
                            Case cmbExt_State2.Name
                                cmbExt_State2.SelectedIndex = mLValor
                            Case nudExt_Temp2.Name
                                nudExt_Temp2.Value = mLValor
                            Case cmbExt_Func3.Name
                                cmbExt_Func3.SelectedIndex = mLValor
                            Case cmbExt_State3.Name
                                cmbExt_State3.SelectedIndex = mLValor
                            Case nudExt_Temp3.Name
                                nudExt_Temp3.Value = mLValor
                            Case txtMMSI.Name
                                txtMMSI.Text = mLValor
                            Case txtVendorID.Name
                                ' From here down, fields are applied only in MSM mode; in any
                                ' other mode the matching lines are read but ignored.
                                If mvarModoUsuario = MODO_USUARIO.MSM Then
                                    txtVendorID.Text = mLValor
                                End If
                            Case nudUnitModelCode.Name
                                If mvarModoUsuario = MODO_USUARIO.MSM Then
                                    nudUnitModelCode.Value = mLValor
                                End If
                            Case nudSerialNumber.Name
                                If mvarModoUsuario = MODO_USUARIO.MSM Then
                                    nudSerialNumber.Value = mLValor
                                End If
                            Case nudPowerBatOFF.Name
                                If mvarModoUsuario = MODO_USUARIO.MSM Then
                                    nudPowerBatOFF.Value = mLValor
                                End If
                            Case nudPowerBatON.Name
                                If mvarModoUsuario = MODO_USUARIO.MSM Then
                                    nudPowerBatON.Value = mLValor
                                End If
                            Case nudPowerPanelOFF.Name
                                If mvarModoUsuario = MODO_USUARIO.MSM Then
                                    nudPowerPanelOFF.Value = mLValor
                                End If
                            Case nudPowerPanelON.Name
                                If mvarModoUsuario = MODO_USUARIO.MSM Then
                                    nudPowerPanelON.Value = mLValor
                                End If
                            Case nudGPS_MinSat.Name
                                If mvarModoUsuario = MODO_USUARIO.MSM Then
                                    nudGPS_MinSat.Value = mLValor
                                End If
                            Case nudGPS_MinCalidad.Name
                                If mvarModoUsuario = MODO_USUARIO.MSM Then
                                    nudGPS_MinCalidad.Value = mLValor
                                End If
                            Case nudGPS_MinUpdateDate.Name
                                If mvarModoUsuario = MODO_USUARIO.MSM Then
                                    nudGPS_MinUpdateDate.Value = mLValor
                                End If
                            Case nudClsB_ComState.Name
                                If mvarModoUsuario = MODO_USUARIO.MSM Then
                                    nudClsB_ComState.Value = mLValor
                                End If
                            Case nudClsB_CSUnit.Name
                                If mvarModoUsuario = MODO_USUARIO.MSM Then
                                    nudClsB_CSUnit.Value = mLValor
                                End If
                            Case nudClsB_DisplayFlag.Name
                                If mvarModoUsuario = MODO_USUARIO.MSM Then
                                    nudClsB_DisplayFlag.Value = mLValor
                                End If
                            Case nudClsB_DSCFlag.Name
                                If mvarModoUsuario = MODO_USUARIO.MSM Then
                                    nudClsB_DSCFlag.Value = mLValor
                                End If
                            Case nudClsB_BandFlag.Name
                                If mvarModoUsuario = MODO_USUARIO.MSM Then
                                    nudClsB_BandFlag.Value = mLValor
                                End If
                            Case nudClsB_Msg22Flag.Name
                                If mvarModoUsuario = MODO_USUARIO.MSM Then
                                    nudClsB_Msg22Flag.Value = mLValor
                                End If
                            Case nudClsB_RaimFlag.Name
                                If mvarModoUsuario = MODO_USUARIO.MSM Then
                                    nudClsB_RaimFlag.Value = mLValor
                                End If
                            Case nudClsB_AsignedModeFlag.Name
                                If mvarModoUsuario = MODO_USUARIO.MSM Then
                                    nudClsB_AsignedModeFlag.Value = mLValor
                                End If
                            Case nudClsB_ComStateSelFlag.Name
                                If mvarModoUsuario = MODO_USUARIO.MSM Then
                                    nudClsB_ComStateSelFlag.Value = mLValor
                                End If
                        End Select
                    End If
                Next
            End If

            'mensaje de confirmacion:
            If mLValor <> "" Then
                MsgBox("Process done correctly.", MsgBoxStyle.Information)
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Saves every listed control whatever the mode, so a file saved outside MSM mode still holds
    ''' the MSM-only fields, which the reader applies only in MSM mode.
    ''' </summary>
    Private Sub btnEscribirFichero_Click(sender As Object, e As EventArgs) Handles btnEscribirFichero.Click

        Try
            Dim sfdFicheroEscritura As New SaveFileDialog
            With sfdFicheroEscritura
                .Filter = "Conf file (*.svmcnf)|*.svmcnf|All files (*.*)|*.*"
                .RestoreDirectory = True
            End With

            'cancelar no escribe nada ni muestra mensaje
            If sfdFicheroEscritura.ShowDialog() = DialogResult.OK Then
                'una linea Llave@#@Valor por cada llave que lee btnLeerFichero_Click, en el mismo orden
                Dim Lineas As New List(Of String)
                ' A field added to this array also needs a Case in btnLeerFichero_Click; otherwise
                ' it is saved but never restored.
                For Each Ctrl As Control In {txtName, cmbTypeShip, nudDimBow, nudDimStern, nudDimPort, nudDimStarboard, txtCallSign,
                                             cmbExt_Func1, cmbExt_State1, nudExt_Temp1, cmbExt_Func2, cmbExt_State2, nudExt_Temp2,
                                             cmbExt_Func3, cmbExt_State3, nudExt_Temp3, txtMMSI, txtVendorID, nudUnitModelCode,
                                             nudSerialNumber, nudPowerBatOFF, nudPowerBatON, nudPowerPanelOFF, nudPowerPanelON,
                                             nudGPS_MinSat, nudGPS_MinCalidad, nudGPS_MinUpdateDate, nudClsB_ComState, nudClsB_CSUnit,
                                             nudClsB_DisplayFlag, nudClsB_DSCFlag, nudClsB_BandFlag, nudClsB_Msg22Flag, nudClsB_RaimFlag,
                                             nudClsB_AsignedModeFlag, nudClsB_ComStateSelFlag}
                    If TypeOf Ctrl Is ComboBox Then
                        ' ComboBoxes store SelectedIndex, not text, so a combo with no selection
                        ' writes -1, and loading that clears the selection again.
                        Lineas.Add(Ctrl.Name & "@#@" & CType(Ctrl, ComboBox).SelectedIndex)
                    ElseIf TypeOf Ctrl Is NumericUpDown Then
                        ' The Decimal is turned into text by concatenation and converted back
                        ' implicitly on load.
                        Lineas.Add(Ctrl.Name & "@#@" & CType(Ctrl, NumericUpDown).Value)
                    Else
                        ' Text boxes store raw Text; a line break inside the text would split the
                        ' entry, and it would not load back whole.
                        Lineas.Add(Ctrl.Name & "@#@" & Ctrl.Text)
                    End If
                Next

                ' WriteAllText replaces any existing file; the lines are joined with CRLF and have
                ' no trailing line break.
                System.IO.File.WriteAllText(sfdFicheroEscritura.FileName, Join(Lineas.ToArray, vbCrLf))
                MsgBox("Process done correctly.", MsgBoxStyle.Information)
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Refills cmbListaPuertos with the port names the system reports and keeps the previous choice
    ''' when that port still exists.
    ''' </summary>
    Public Sub RellenarComboComs()

        Try

            Dim listaPuertos As New List(Of String)
            ' Saved before Clear, because clearing the items drops the current selection and text.
            Dim mLComText As String = cmbListaPuertos.Text

            cmbListaPuertos.Items.Clear()

            'recorremos la colección de puertos COM de este Pc
            For Each s As String In My.Computer.Ports.SerialPortNames
                'las añadimos a la lista
                cmbListaPuertos.Items.Add(s)
            Next

            'reseleccionamos el que había seleccionado
            If cmbListaPuertos.FindStringExact(mLComText) > -1 Then
                ' FindStringExact returns -1 when the old port has gone; for example, if "COM3"
                ' was chosen and is no longer listed, nothing is selected.
                cmbListaPuertos.SelectedIndex = cmbListaPuertos.FindStringExact(mLComText)
            End If

        Catch ex As Exception
            MsgBox(Err.Description, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when comActivo is already open or opens now. Otherwise it shows a message and
    ''' returns False.
    ''' </summary>
    Public Function ConectarCom() As Boolean

        Try


            ' An open port is left as it is, so the settings below apply only when the port is
            ' opened here.
            If comActivo.IsOpen Then
                ConectarCom = True
                Exit Function
            End If


            ' InStr returns 0 when "COM" is absent, so an empty combo or other typed text is
            ' refused before the port is touched.
            If InStr(cmbListaPuertos.Text, "COM") = 0 Then
                MsgBox("You must select a valid serial port", MsgBoxStyle.Exclamation)
                ConectarCom = False
                Exit Function
            End If

            'configurar puerto
            comActivo.WriteTimeout = 7000
            ' The name comes from SelectedItem, not Text. Settings are 38400 baud, 8 data bits, no
            ' handshake and a 7000 ms write timeout.
            comActivo.PortName = cmbListaPuertos.SelectedItem
            comActivo.BaudRate = 38400
            comActivo.DataBits = 8
            comActivo.Handshake = Handshake.None

            'abrir puerto
            Try
                ' If the first Open fails, it is retried once after Mi_Sleep(1000).
                comActivo.Open()
            Catch ex As Exception
                Call Mi_Sleep(1000)
                ' If the retry also fails, the exception reaches the outer Catch, which shows
                ' Err.Description and returns False.
                comActivo.Open()

            End Try

            ConectarCom = True
        Catch ex As Exception
            MsgBox(Err.Description, MsgBoxStyle.Critical)
            ConectarCom = False
        End Try
    End Function

    ''' <summary>
    ''' Closes comActivo and drops pending data. It also returns True when the port was already
    ''' closed, so callers may call it repeatedly.
    ''' </summary>
    Public Function DesconectarCom() As Boolean
        Try

            ' lblIntento is hidden on every call, even when the port is already closed.
            lblIntento.Visible = False

            'si no esta abierto, nada que hacer.
            If Not comActivo.IsOpen Then
                DesconectarCom = True
                Exit Function
            End If

            'descartamos datos
            comActivo.DiscardInBuffer()
            ' Discarding both buffers before Close drops unread reply bytes and unsent output, so
            ' none of it carries into the next connection.
            comActivo.DiscardOutBuffer()
            comActivo.Close()

            DesconectarCom = True
        Catch ex As Exception
            MsgBox(Err.Description, MsgBoxStyle.Critical)
            DesconectarCom = False
        End Try
    End Function

    'Eventos
    'edicion --------------------
    Private Sub LnkRefrescarCOM_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkRefrescarCOM.LinkClicked
        ' Lets the user rescan the ports after plugging in a device.
        RellenarComboComs()
    End Sub

    ''' <summary>
    ''' Enables or disables, as one group, the panels and buttons that start file, port or device
    ''' actions, so a second action can't begin during a transfer.
    ''' </summary>
    Private Sub HabilitarControles(Valor As Boolean)
        Try

            pnlControles.Enabled = Valor
            pnlCOM.Enabled = Valor
            btnLeerDispositivo.Enabled = Valor
            btnEscribirDispositivo.Enabled = Valor
            btnLeerFichero.Enabled = Valor
            btnEscribirFichero.Enabled = Valor
            btnBorrarMemo.Enabled = Valor
            btnReadLog.Enabled = Valor
            btnBorrarLog.Enabled = Valor
        Catch ex As Exception
            ' If any assignment fails, every control is re-enabled so the form isn't left locked.
            MsgBox(ex.Message)
            pnlControles.Enabled = True
            pnlCOM.Enabled = True
            btnLeerDispositivo.Enabled = True
            btnEscribirDispositivo.Enabled = True
            btnLeerFichero.Enabled = True
            btnEscribirFichero.Enabled = True
            btnBorrarMemo.Enabled = True
            btnReadLog.Enabled = True
            btnBorrarLog.Enabled = True
        End Try
    End Sub
    ''' <summary>
    ''' Validates the form, asks for confirmation, and writes the whole configuration to the device.
    ''' </summary>
    Private Sub BtnEscribirDispositivo_Click(sender As Object, e As EventArgs) Handles btnEscribirDispositivo.Click
        Try
            'poner a 0000 00 000 CSUnit
            nudClsB_CSUnit.Value = 1
            'poner a 0000 0 0 00xx Display X,DSC 0,Band X, M22 0, Mode Assigned
            nudClsB_DisplayFlag.Value = 0
            ' These values are set before any check, so they stay in the controls even when the
            ' method exits early. They are part of what gets written.
            nudClsB_DSCFlag.Value = 0
            nudClsB_BandFlag.Value = 0
            nudClsB_Msg22Flag.Value = 0
            nudClsB_AsignedModeFlag.Value = 0
            nudClsB_RaimFlag.Value = 1
            nudClsB_ComStateSelFlag.Value = 1
            ' 6 * 2^16 + 6 = 6 * 65536 + 6 = 393222. The power is computed as a Double and then
            ' converted to the Decimal Value; a result above the control's Maximum throws and ends
            ' in the Catch below.
            nudClsB_ComState.Value = 6 * 2 ^ 16 + 6

            'comprobar que selecciona un puerto
            If InStr(cmbListaPuertos.Text, "COM") = 0 Then
                MsgBox("You must select a valid serial port", MsgBoxStyle.Exclamation)
                Exit Sub
            End If

            'comprobar que el modo es MSM o que se ha leido previamente la baliza.
            If mvarBalizaLeida = False AndAlso mvarModoUsuario = MODO_USUARIO.USUARIO Then
                MsgBox("You must read the beacon before editing.", MsgBoxStyle.Exclamation)
                Exit Sub
            End If


            'revisar algunos datos si se está solo editando
            If Not RevisionPreviaDeDatos() Then
                ' Controls are still enabled at this point, so these two calls only restore the
                ' normal state.
                HabilitarControles(True)
                Me.Cursor = Cursors.Default
                Exit Sub
            End If

            'mensaje final de confirmacion:
            If MsgBox("All the configuration will be written to the device. Continue?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.No Then
                HabilitarControles(True)
                Me.Cursor = Cursors.Default
                Exit Sub
            End If
            Me.Cursor = Cursors.WaitCursor

            'deshabilitar controles
            HabilitarControles(False)

            'Lanzamos la trama
            If Montar_y_EnviarTrama(ModConstantes.COMANDO.ESCRITURA, 0) = True Then
                ' A False result shows no message here; for log reads, Montar_y_EnviarTrama shows
                ' its own error state in lblPorcentaje.
                MsgBox("Configuration updated and saved correctly.", MsgBoxStyle.Information)
            End If

            'habiltar controles
            HabilitarControles(True)

            ' Montar_y_EnviarTrama already disconnects on most paths; this call then returns True
            ' at once because the port is closed.
            Call DesconectarCom()


            'restaurar curos
            Me.Cursor = Cursors.Default

        Catch ex As Exception
            ' Any exception restores the cursor, the controls and the port before the generic
            ' message is shown.
            Me.Cursor = Cursors.Default
            HabilitarControles(True)
            MsgBox("Error editing configuration.", MsgBoxStyle.Critical)
            Call DesconectarCom()
        End Try
    End Sub

    ''' <summary>
    ''' Checks the required fields in a fixed order and stops at the first one missing, naming it in
    ''' the message. With no declared return type the result is an Object, which the caller tests
    ''' with Not.
    ''' </summary>
    Private Function RevisionPreviaDeDatos()
        Try
            Dim mLMSGTotal As String = "The parameter is missing: "

            If Trim(txtName.Text) = "" Then
                mLMSGTotal += "Name"
                MsgBox(mLMSGTotal, MsgBoxStyle.Exclamation)
                Return False
            End If

            If cmbTypeShip.Text = "" Then
                mLMSGTotal += "Type ship"
                MsgBox(mLMSGTotal, MsgBoxStyle.Exclamation)
                Return False
            End If

            If Trim(txtCallSign.Text) = "" Then
                mLMSGTotal += "Call sign"
                MsgBox(mLMSGTotal, MsgBoxStyle.Exclamation)
                Return False
            End If

            ' A zero in any of the four dimensions fails the check.
            If nudDimBow.Value = 0 Or nudDimPort.Value = 0 Or nudDimStarboard.Value = 0 Or nudDimStern.Value = 0 Then
                mLMSGTotal += "Dimension"
                MsgBox(mLMSGTotal, MsgBoxStyle.Exclamation)
                Return False
            End If

            ' The MMSI must be non-blank, at least nine characters long and numeric. For example,
            ' "12345678" fails on length and "123456789" passes. The length check counts the
            ' untrimmed text.
            If Trim(txtMMSI.Text) = "" Or txtMMSI.Text.Length < 9 Or Not IsNumeric(txtMMSI.Text) Then
                mLMSGTotal += "MMSI"
                MsgBox(mLMSGTotal, MsgBoxStyle.Exclamation)
                Return False
            End If

            ' Vendor ID, model code and serial number are required only in MSM mode, the same mode
            ' that loads them from a file.
            If mvarModoUsuario = MODO_USUARIO.MSM Then
                If Trim(txtVendorID.Text) = "" Then
                    mLMSGTotal += "Vendor ID"
                    MsgBox(mLMSGTotal, MsgBoxStyle.Exclamation)
                    Return False
                End If

                If nudUnitModelCode.Value = 0 Then
                    mLMSGTotal += "Unit model code"
                    MsgBox(mLMSGTotal, MsgBoxStyle.Exclamation)
                    Return False
                End If

                If nudSerialNumber.Value = 0 Then
                    mLMSGTotal += "Serial number"
                    MsgBox(mLMSGTotal, MsgBoxStyle.Exclamation)
                    Return False
                End If
            End If

            Return True

        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Appends each block of received bytes to mvarDatosRecibidosCOM. SerialPort raises this event
    ''' on a secondary thread, not the UI thread.
    ''' </summary>
    Private Sub comActivo_DataReceived(sender As Object, e As SerialDataReceivedEventArgs) Handles comActivo.DataReceived
        Try
            Dim Cantidad As Integer = comActivo.BytesToRead
            ' When Cantidad is 0, the bound of -1 gives an empty array and nothing is added.
            Dim DatosBloque(Cantidad - 1) As Byte
            comActivo.Read(DatosBloque, 0, Cantidad)

            'levanto el buffer
            If mvarDatosRecibidosCOM Is Nothing Then
                ' Gives Concat an empty source the first time, when the buffer is still Nothing.
                ReDim mvarDatosRecibidosCOM(-1)
            End If
            ' Each block creates a new, longer array; nothing in this handler trims or clears the
            ' buffer.
            mvarDatosRecibidosCOM = mvarDatosRecibidosCOM.Concat(DatosBloque).ToArray


        Catch ex As Exception
        End Try
    End Sub

    'lanzador de tramas Envio
    Public Function Montar_y_EnviarTrama(Comando As Integer, Optional SubComando As Integer = 0) As Boolean

        ' Builds every frame for the command first, then sends them in order and accepts each
        ' reply. It returns True only when all frames succeed, and any failure stops the sequence
        ' at once.
        Try

            'definición de tramas a enviar (si el objeto no está instanciado ... error crítico)
            Dim ArrayTramas As New List(Of Byte())
            Dim TramaAEnviar As Byte() = Nothing

            'PreProceso (definición de tramas)


            If Comando = ModConstantes.COMANDO.LECTURA Then '-----------------------------------------------------------------
                If SubComando = SUBCOMANDO_LECTURA.CONFIGURACION Then 'lectura inicial ------------------------------------------------
                    'Primera trama LECTURA desde dir 0 longitud 98. (consulta general)
                    TramaAEnviar = MontarTrama_SolicitudGeneral(ModConstantes.COMANDO.LECTURA, SUBCOMANDO_LECTURA.CONFIGURACION, 0, 98)
                    ArrayTramas.Add(ArrayCopy(TramaAEnviar))

                    'Segunda trama LECTURA desde dir 0x96 a la 0x9A. (consulta de MATRICULA)
                    TramaAEnviar = MontarTrama_SolicitudGeneral(ModConstantes.COMANDO.LECTURA, SUBCOMANDO_LECTURA.CONFIGURACION, 150, 5)
                    ArrayTramas.Add(ArrayCopy(TramaAEnviar))

                ElseIf SubComando = SUBCOMANDO_LECTURA.LOG Then 'Lectura log -------------------------------------------------
                    ' A log read first sends a 2-byte request at &HFE, then the block requests
                    ' from the loop.
                    Dim ContDir As Integer = 0
                    'se hace una primera consulta antes de empezar con el bucle de recogida
                    TramaAEnviar = MontarTrama_SolicitudGeneral(ModConstantes.COMANDO.LECTURA, SUBCOMANDO_LECTURA.LOG, &HFE, 2)
                    ArrayTramas.Add(ArrayCopy(TramaAEnviar))

                    'comienzo de log bucle
                    For ContDir = &H100 To &H10FF Step &H80
                        ' ContDir runs &H100, &H180 … &H1080, giving 32 requests of &H80 bytes
                        ' that cover &H100 through &H10FF; with the first request that makes 33
                        ' frames.
                        TramaAEnviar = MontarTrama_SolicitudGeneral(ModConstantes.COMANDO.LECTURA, SUBCOMANDO_LECTURA.LOG, ContDir, &H80)
                        ArrayTramas.Add(ArrayCopy(TramaAEnviar))
                    Next

                End If
            ElseIf Comando = ModConstantes.COMANDO.ESCRITURA Then 'escritura -------------------------------------------------------
                ' Only SubComando 0 is handled here. The builder's list replaces the empty one, so
                ' a Nothing result is caught by the IsNothing check below.
                If SubComando = 0 Then 'Escritura dispositivo

                    'se montan los paquetes

                    ArrayTramas = MontarTramaEscrituraDispositivo()

                End If
            ElseIf Comando = ModConstantes.COMANDO.REINICIO Then 'restart -----------------------------------------------------------
                ' A restart sends two frames in order: a write with subcommand 1, four zero bytes
                ' and 252, then the restart command with no data.
                If SubComando = 2 Then 'Reinicio
                    TramaAEnviar = ModGeneral.MontarTrama_EscrituraGeneral(ModConstantes.COMANDO.ESCRITURA, 1, {0, 0, 0, 0}, 252)
                    ArrayTramas.Add(ArrayCopy(TramaAEnviar))

                    TramaAEnviar = ModGeneral.MontarTrama_EscrituraGeneral(ModConstantes.COMANDO.REINICIO, 2, Nothing, 0)
                    ArrayTramas.Add(ArrayCopy(TramaAEnviar))

                End If
            Else
                ' Any command other than read, write or restart ends here, before the port is
                ' used.
                MsgBox("An error has occurred during the phase prior to requesting information.", MsgBoxStyle.Exclamation)
                Return False
            End If

            'revisar que se ha llenado la tabla de tramas



            If IsNothing(ArrayTramas) Then
                MsgBox("An error has occurred during the phase prior to requesting information.", MsgBoxStyle.Exclamation)
                Return False
            End If

            ' This check runs after IsNothing because Count on Nothing would throw. An empty list
            ' comes from a subcommand the branches above don't handle.
            If ArrayTramas.Count = 0 Then
                MsgBox("An error has occurred during the phase prior to requesting information.", MsgBoxStyle.Exclamation)
                Return False
            End If


            'variables intermedias
            Dim Cont As Integer = 0
            ' Counts the frames whose reply was accepted and parsed.
            Dim ContTramasEnviadasCorrectamente As Integer = 0

            'vaciamos el porcentaje
            lblPorcentaje.Text = ""

            'activamos el modo PC
            Dim mLEstabaActivado As Boolean = Test_Activar_Modo_PC()

            'Envío de cada trama y espera de respuesta --------------------------------------------------------------------------------------
            For Cont = 0 To ArrayTramas.Count - 1

                'enviar trama y esperar respuesta
                Call Mi_Sleep(50)

                Dim RespuestaOK As String = ""
                ' RespuestaOK is filled by this call and judged by
                ' ProcesadoComun_RespuestaValorada before Procesar_Trama_Respuesta parses the
                ' returned bytes; 1500 and 3 are passed unchanged for every frame.
                Dim DatosRecibidos As Byte() = EnviarTrama_EsperarRespuesta(ArrayTramas(Cont), RespuestaOK, 1500, 3)

                'comprobar respuestas
                If ProcesadoComun_RespuestaValorada(RespuestaOK) Then
                    'Respuesta válida -----------------------------------------------------------------------------------------------
                    If Procesar_Trama_Respuesta(DatosRecibidos) = True Then
                        'contar la cantidad de ejecuciones realizadas correctamente y notificar el porcentaje
                        ContTramasEnviadasCorrectamente += 1
                        ' Progress is shown only for log reads.
                        If SubComando = SUBCOMANDO_LECTURA.LOG Then
                            If Cont = ArrayTramas.Count - 1 Then
                                lblPorcentaje.Text = "100%OK"
                            Else
                                ' Dividing by Count + 1 keeps intermediate steps below 100. For
                                ' the 33-frame log read, Cont = 0 shows CInt(100 / 34) = 3%, Cont
                                ' = 31 shows CInt(3200 / 34) = 94%, and the last frame shows
                                ' "100%OK".
                                lblPorcentaje.Text = CInt(((Cont + 1) * 100) / (ArrayTramas.Count + 1)) & "%"
                            End If
                        End If
                    Else
                        ' A reply that fails parsing closes the port and returns False without
                        ' sending the remaining frames. The label shows the 1-based number of the
                        ' failed frame.
                        Call DesconectarCom()
                        If SubComando = SUBCOMANDO_LECTURA.LOG Then
                            lblPorcentaje.Text = "ERROR(" & Cont + 1 & ")"
                        End If
                        Return False
                    End If
                Else
                    ' A reply that isn't accepted stops the sequence in the same way, with the
                    ' failed frame's 1-based number in the label.
                    Call DesconectarCom()
                    If SubComando = SUBCOMANDO_LECTURA.LOG Then
                        lblPorcentaje.Text = "ERROR (" & Cont + 1 & ")"
                    End If
                    Return False
                End If
            Next Cont

            'desactivamos modo PC:
            Call Desactivar_Modo_PC(mLEstabaActivado)

            'desconexion serie
            Call DesconectarCom()

            'Procesado acciones comunes post tx -----------------------------------------------------------------------------------------------
            If ContTramasEnviadasCorrectamente = ArrayTramas.Count Then
                ' True only when every frame in the list was counted as accepted.
                Return True
            End If

            Return False

        Catch ex As Exception
            ' The saved result of Test_Activar_Modo_PC is out of scope in this Catch, so True is
            ' passed instead.
            Call Desactivar_Modo_PC(True)
            If SubComando = SUBCOMANDO_LECTURA.LOG Then
                lblPorcentaje.Text = "ERROR!"
            End If
            Call DesconectarCom()
            Return False
        End Try
    End Function

End Class
