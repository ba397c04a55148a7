' Moves beacon configuration between the form's controls and device frames, in both directions.
' MontarTramaEscrituraDispositivo packs the ship, extension and MMSI fields into a fixed byte
' layout, adds an MSM-only block, and wraps the result as a write frame. Replies go through
' Procesar_Trama_Respuesta, which checks the header and result byte. Read replies then go to
' Rellenar_Controles_Formulario, which unpacks the same layout by service number. Each decoded
' value passes through Verificar_Limites_Control before it reaches a control. Both builder and
' parser must keep the same field order, sizes and POS_RESULTADO gap.
Imports SolvoVia.ModConstantes
Imports System.Threading
Imports System.IO.Ports
Imports System.Text
Imports System.Collections.Generic


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Builds the payload in write order and hands it to MontarTrama_EscrituraGeneral. It returns a
    ''' list holding that single frame, or Nothing when any conversion fails.
    ''' </summary>
    Public Function MontarTramaEscrituraDispositivo() As List(Of Byte())
        Try
            ' Collects the finished frames; this method adds exactly one.
            Dim mLTramasEscritura As New List(Of Byte())
            ' The base frame holds 60 bytes: the fields up to and including the MMSI use 50 of
            ' them, then the POS_RESULTADO gap, so the MSM fields from byte 60 are left untouched.
            Dim mLTrama_EscrituraDispositivo() As Byte = New Byte(60 - 1) {}

            ' Running write offset; every field advances it by its own byte count.
            Dim mLPosicion As Integer = 0

            Dim mLValor As Integer


            'Tipo de embarcación

            mLValor = cmbTypeShip.SelectedIndex
            ' Combo indexes 0 and 1 are sent as they are, while higher indexes are shifted up by
            ' 18. Index 2 becomes 20 and index 3 becomes 21, which the reader undoes by
            ' subtracting 18 from values of 20 or more.
            If mLValor > 1 Then mLValor += 18
            mLTrama_EscrituraDispositivo(mLPosicion) = CByte(mLValor)
            mLPosicion += 1

            'Dimensiones ; Bow, Stern, Port y Starboard

            mLTrama_EscrituraDispositivo(mLPosicion) = CByte(nudDimBow.Value \ 256)
            mLPosicion += 1
            ' Bow and stern take two bytes each, high byte first. A bow of 300 writes 1 (300 \
            ' 256) above and 44 (300 Mod 256) here.
            mLTrama_EscrituraDispositivo(mLPosicion) = CByte(nudDimBow.Value Mod 256)
            mLPosicion += 1
            mLTrama_EscrituraDispositivo(mLPosicion) = CByte(nudDimStern.Value \ 256)
            mLPosicion += 1
            mLTrama_EscrituraDispositivo(mLPosicion) = CByte(nudDimStern.Value Mod 256)
            mLPosicion += 1
            ' Port and starboard get one byte each. A value above 255 makes CByte throw, so the
            ' Catch reports the error and the method returns Nothing.
            mLTrama_EscrituraDispositivo(mLPosicion) = CByte(nudDimPort.Value)
            mLPosicion += 1
            mLTrama_EscrituraDispositivo(mLPosicion) = CByte(nudDimStarboard.Value)
            mLPosicion += 1

            'Nombre y senhial 

            Dim mLValor1() As Byte

            'Nombre

            mLValor1 = System.Text.Encoding.ASCII.GetBytes(txtName.Text)


            ' Forces the name to exactly 20 bytes. Shorter names are padded with zero bytes and
            ' longer ones are truncated, and characters outside ASCII were already turned into '?'
            ' by the encoder.
            ReDim Preserve mLValor1(19)

            If Not IsNothing(mLValor1) Then
                For i = 0 To 20 - 1
                    mLTrama_EscrituraDispositivo(mLPosicion) = mLValor1(i)
                    mLPosicion += 1
                Next
            Else
                MontarTramaEscrituraDispositivo = Nothing
                Exit Function
            End If

            'Seañal

            mLValor1 = System.Text.Encoding.ASCII.GetBytes(txtCallSign.Text)

            ' Same fixed-width rule for the call sign, which gets 7 bytes.
            ReDim Preserve mLValor1(6)

            If Not IsNothing(mLValor1) Then
                For i = 0 To 7 - 1
                    mLTrama_EscrituraDispositivo(mLPosicion) = mLValor1(i)
                    mLPosicion += 1
                Next
            Else
                MontarTramaEscrituraDispositivo = Nothing
                Exit Function
            End If

            'Extensión 1

            'Funcionalidad 1

            mLTrama_EscrituraDispositivo(mLPosicion) = CByte(cmbExt_Func1.SelectedIndex)
            mLPosicion += 1

            'Estado 1

            mLTrama_EscrituraDispositivo(mLPosicion) = CByte(cmbExt_State1.SelectedIndex)
            mLPosicion += 1

            'Timing 1

            mLTrama_EscrituraDispositivo(mLPosicion) = CByte((nudExt_Temp1.Value * 10) \ 256)
            mLPosicion += 1
            ' Timings are sent in tenths as a two-byte value. A timing of 12.5 becomes 125 (0 then
            ' 125), and 30 becomes 300 (1 then 44).
            mLTrama_EscrituraDispositivo(mLPosicion) = CByte((nudExt_Temp1.Value * 10) Mod 256)
            mLPosicion += 1

            'Extensión 2

            'Funcionalidad 2

            mLTrama_EscrituraDispositivo(mLPosicion) = CByte(cmbExt_Func2.SelectedIndex)
            mLPosicion += 1

            'Estado 2

            mLTrama_EscrituraDispositivo(mLPosicion) = CByte(cmbExt_State2.SelectedIndex)
            mLPosicion += 1

            'Timing 2

            mLTrama_EscrituraDispositivo(mLPosicion) = CByte((nudExt_Temp2.Value * 10) \ 256)
            mLPosicion += 1
            mLTrama_EscrituraDispositivo(mLPosicion) = CByte((nudExt_Temp2.Value * 10) Mod 256)
            mLPosicion += 1

            'Extensión 3

            'Funcionalidad 3

            mLTrama_EscrituraDispositivo(mLPosicion) = CByte(cmbExt_Func3.SelectedIndex)
            mLPosicion += 1

            'Estado 3

            mLTrama_EscrituraDispositivo(mLPosicion) = CByte(cmbExt_State3.SelectedIndex)
            mLPosicion += 1

            'Timing 3

            mLTrama_EscrituraDispositivo(mLPosicion) = CByte((nudExt_Temp3.Value * 10) \ 256)
            mLPosicion += 1
            mLTrama_EscrituraDispositivo(mLPosicion) = CByte((nudExt_Temp3.Value * 10) Mod 256)
            mLPosicion += 1

            'MMSI

            Dim mLValor3() As Byte = Uint32ToBytes(CUInt(txtMMSI.Text))

            ' CUInt on the line above throws for empty, non-numeric, negative or too-large MMSI
            ' text, which ends in the Catch. The four bytes are copied in the order Uint32ToBytes
            ' returns them.
            If Not IsNothing(mLValor3) Then
                mLTrama_EscrituraDispositivo(mLPosicion) = mLValor3(0)
                mLPosicion += 1
                mLTrama_EscrituraDispositivo(mLPosicion) = mLValor3(1)
                mLPosicion += 1
                mLTrama_EscrituraDispositivo(mLPosicion) = mLValor3(2)
                mLPosicion += 1
                mLTrama_EscrituraDispositivo(mLPosicion) = mLValor3(3)
                mLPosicion += 1
            Else
                MontarTramaEscrituraDispositivo = Nothing
                Exit Function
            End If

            ' Skips the POS_RESULTADO gap so the offset lands on the MSM block.
            ' Rellenar_Controles_Formulario skips the same gap after reading the MMSI.
            mLPosicion += POS_RESULTADO

            ' These fields are only sent in MSM user mode. The frame then grows from 60 to 99
            ' bytes. In other modes the 60-byte frame keeps zeros after the MMSI.
            If mvarModoUsuario = MODO_USUARIO.MSM Then

                'Redimensionar la matriz 

                ReDim Preserve mLTrama_EscrituraDispositivo(98)

                ' Nueva solicitud de envió

                'Vendor ID
                mLValor1 = System.Text.Encoding.ASCII.GetBytes(txtVendorID.Text)

                ' The vendor ID is fixed at 3 bytes, padded with zeros or truncated like the name.
                ReDim Preserve mLValor1(2)

                If Not IsNothing(mLValor1) Then
                    For i = 0 To 3 - 1
                        mLTrama_EscrituraDispositivo(mLPosicion) = mLValor1(i)
                        mLPosicion += 1
                    Next
                Else
                    MontarTramaEscrituraDispositivo = Nothing
                    Exit Function
                End If

                'Unit model code number

                mLTrama_EscrituraDispositivo(mLPosicion) = CByte(Me.nudUnitModelCode.Value)
                mLPosicion += 1

                'Serial number 

                mLValor3 = Uint32ToBytes(Me.nudSerialNumber.Value)

                ' Only the first three of the four bytes from Uint32ToBytes are sent. This matches
                ' the three-byte serial read in Rellenar_Controles_Formulario.
                If Not IsNothing(mLValor3) Then
                    mLTrama_EscrituraDispositivo(mLPosicion) = mLValor3(0)
                    mLPosicion += 1
                    mLTrama_EscrituraDispositivo(mLPosicion) = mLValor3(1)
                    mLPosicion += 1
                    mLTrama_EscrituraDispositivo(mLPosicion) = mLValor3(2)
                    mLPosicion += 1
                Else
                    MontarTramaEscrituraDispositivo = Nothing
                    Exit Function
                End If

                'Alarma con la bateria desconnectada

                mLValor3 = FloatToBytes(Me.nudPowerBatOFF.Value)

                ' Each of the four voltage thresholds takes 4 bytes from FloatToBytes, in the
                ' order that helper produces.
                If Not IsNothing(mLValor3) Then
                    mLTrama_EscrituraDispositivo(mLPosicion) = mLValor3(0)
                    mLPosicion += 1
                    mLTrama_EscrituraDispositivo(mLPosicion) = mLValor3(1)
                    mLPosicion += 1
                    mLTrama_EscrituraDispositivo(mLPosicion) = mLValor3(2)
                    mLPosicion += 1
                    mLTrama_EscrituraDispositivo(mLPosicion) = mLValor3(3)
                    mLPosicion += 1
                Else
                    MontarTramaEscrituraDispositivo = Nothing
                    Exit Function
                End If

                'Alarma con la bateriaconnectada

                mLValor3 = FloatToBytes(Me.nudPowerBatON.Value)

                If Not IsNothing(mLValor3) Then
                    mLTrama_EscrituraDispositivo(mLPosicion) = mLValor3(0)
                    mLPosicion += 1
                    mLTrama_EscrituraDispositivo(mLPosicion) = mLValor3(1)
                    mLPosicion += 1
                    mLTrama_EscrituraDispositivo(mLPosicion) = mLValor3(2)
                    mLPosicion += 1
                    mLTrama_EscrituraDispositivo(mLPosicion) = mLValor3(3)
                    mLPosicion += 1
                Else
                    MontarTramaEscrituraDispositivo = Nothing
                    Exit Function
                End If

                'Panel solar limite minimo de tension en caso de corte iluminacion

                mLValor3 = FloatToBytes(Me.nudPowerPanelOFF.Value)

                If Not IsNothing(mLValor3) Then
                    mLTrama_EscrituraDispositivo(mLPosicion) = mLValor3(0)
                    mLPosicion += 1
                    mLTrama_EscrituraDispositivo(mLPosicion) = mLValor3(1)
                    mLPosicion += 1
                    mLTrama_EscrituraDispositivo(mLPosicion) = mLValor3(2)
                    mLPosicion += 1
                    mLTrama_EscrituraDispositivo(mLPosicion) = mLValor3(3)
                    mLPosicion += 1
                Else
                    MontarTramaEscrituraDispositivo = Nothing
                    Exit Function
                End If

                'Panel solar limite mnimo de tension para restaurar iluminacion

                mLValor3 = FloatToBytes(Me.nudPowerPanelON.Value)

                If Not IsNothing(mLValor3) Then
                    mLTrama_EscrituraDispositivo(mLPosicion) = mLValor3(0)
                    mLPosicion += 1
                    mLTrama_EscrituraDispositivo(mLPosicion) = mLValor3(1)
                    mLPosicion += 1
                    mLTrama_EscrituraDispositivo(mLPosicion) = mLValor3(2)
                    mLPosicion += 1
                    mLTrama_EscrituraDispositivo(mLPosicion) = mLValor3(3)
                    mLPosicion += 1
                Else
                    MontarTramaEscrituraDispositivo = Nothing
                    Exit Function
                End If

                'GPS Minimo numero de Satelites

                mLTrama_EscrituraDispositivo(mLPosicion) = CByte(Me.nudGPS_MinSat.Value)
                ' Satellites, quality and minutes take one byte each. Quality goes in tenths, so
                ' 2.5 is sent as 25, and anything above 25.5 overflows CByte and ends in the
                ' Catch.
                mLPosicion += 1

                'GPS Minima calidad

                mLTrama_EscrituraDispositivo(mLPosicion) = CByte(Me.nudGPS_MinCalidad.Value * 10)
                mLPosicion += 1

                'GPS Minutos sin validar hora

                mLTrama_EscrituraDispositivo(mLPosicion) = CByte(Me.nudGPS_MinUpdateDate.Value)
                mLPosicion += 1

                'ClassB Comunication state

                mLValor3 = Uint32ToBytes(Me.nudClsB_ComState.Value)

                ' The communication state takes four bytes, while each following Class B flag
                ' takes a single byte.
                If Not IsNothing(mLValor3) Then
                    mLTrama_EscrituraDispositivo(mLPosicion) = mLValor3(0)
                    mLPosicion += 1
                    mLTrama_EscrituraDispositivo(mLPosicion) = mLValor3(1)
                    mLPosicion += 1
                    mLTrama_EscrituraDispositivo(mLPosicion) = mLValor3(2)
                    mLPosicion += 1
                    mLTrama_EscrituraDispositivo(mLPosicion) = mLValor3(3)
                    mLPosicion += 1
                Else
                    MontarTramaEscrituraDispositivo = Nothing
                    Exit Function
                End If

                'ClassB CS unit

                mLTrama_EscrituraDispositivo(mLPosicion) = CByte(Me.nudClsB_CSUnit.Value)
                mLPosicion += 1

                'ClassB Display flag

                mLTrama_EscrituraDispositivo(mLPosicion) = CByte(Me.nudClsB_DisplayFlag.Value)
                mLPosicion += 1

                'ClassB DSC Flag
                mLTrama_EscrituraDispositivo(mLPosicion) = CByte(Me.nudClsB_DSCFlag.Value)
                mLPosicion += 1

                'ClassB Band Flag
                mLTrama_EscrituraDispositivo(mLPosicion) = CByte(Me.nudClsB_BandFlag.Value)
                mLPosicion += 1

                'ClassB Msg 22 Flag
                mLTrama_EscrituraDispositivo(mLPosicion) = CByte(Me.nudClsB_Msg22Flag.Value)
                mLPosicion += 1

                'ClassB Assigned mode flag
                mLTrama_EscrituraDispositivo(mLPosicion) = CByte(Me.nudClsB_AsignedModeFlag.Value)
                mLPosicion += 1

                'ClassB Raim Flag
                mLTrama_EscrituraDispositivo(mLPosicion) = CByte(Me.nudClsB_RaimFlag.Value)
                mLPosicion += 1

                'ClassB Comunication state selector Flag
                mLTrama_EscrituraDispositivo(mLPosicion) = CByte(Me.nudClsB_ComStateSelFlag.Value)
                mLPosicion += 1

            End If

            ' Wraps the raw payload as a write command. The two zero arguments are passed
            ' unchanged to MontarTrama_EscrituraGeneral.
            mLTrama_EscrituraDispositivo = MontarTrama_EscrituraGeneral(COMANDO.ESCRITURA, 0, mLTrama_EscrituraDispositivo, 0)
            ' The list receives the array returned by ArrayCopy, not the local variable itself.
            mLTramasEscritura.Add(ArrayCopy(mLTrama_EscrituraDispositivo))

            MontarTramaEscrituraDispositivo = mLTramasEscritura
        Catch ex As Exception
            ' Any failure while reading the controls lands here, including CByte overflow and bad
            ' MMSI text. The user sees one generic message and the caller gets Nothing instead of
            ' a list.
            MsgBox("Error collecting configuration data.", MsgBoxStyle.Critical)
            MontarTramaEscrituraDispositivo = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Scans a reply text for known status markers. It shows a message and returns False on the
    ''' first marker found, and returns True when none is present.
    ''' </summary>
    Function ProcesadoComun_RespuestaValorada(RespuestaIn As String) As Boolean

        ' With On Error Resume Next, an error in any check moves on to the next statement instead
        ' of leaving the function.
        On Error Resume Next


        'Validar la respuesta

        If InStr(RespuestaIn, "leep mode!") > 0 Then
            ' The search text omits the leading letter, so both "Sleep mode!" and "sleep mode!"
            ' match.
            MsgBox("Sleep mode!", MsgBoxStyle.Information)
            Return False
        End If

        If InStr(RespuestaIn, "TimeOut") > 0 Then
            MsgBox("TimeOut", MsgBoxStyle.Exclamation)
            Return False
        End If

        If InStr(RespuestaIn, "StopComunicacion") > 0 Then
            MsgBox("Communication cancelled by the user.", MsgBoxStyle.Exclamation)
            Return False
        End If

        If InStr(RespuestaIn, "RecepcionEnMicroCortado") > 0 Then
            MsgBox("The shipping frame is too long or has arrived cut off.", MsgBoxStyle.Exclamation)
            Return False
        End If

        If InStr(RespuestaIn, "COM_Ocupado") > 0 Then
            MsgBox("Check communication with COM port.", MsgBoxStyle.Exclamation)
            Return False
        End If

        ' Only reached when no marker was found, so any other reply text counts as valid.
        Return True
    End Function

    ''' <summary>
    ''' Checks a reply frame and, for successful reads, sends it on to fill the form. It returns
    ''' False for Nothing, repeated headers, a non-OK result byte or any exception.
    ''' </summary>
    Function Procesar_Trama_Respuesta(TramaIn() As Byte) As Boolean

        Try

            If IsNothing(TramaIn) Then Return False

            Dim mLTextoRecibido As String = System.Text.Encoding.ASCII.GetString(TramaIn)
            ' Null bytes are removed so that zero padding does not split the text before the
            ' header count.
            mLTextoRecibido = mLTextoRecibido.Replace(vbNullChar, "")

            ' Split yields more than two parts only when the header appears at least twice, which
            ' marks a frame that is joined or corrupt. A frame with no header or one header passes
            ' this check.
            If Split(mLTextoRecibido, mvarCabeceraTramaRespuesta).Length > 2 Then
                MsgBox("Wrong frame: " + mLTextoRecibido, MsgBoxStyle.Information)
                Return False
            End If

            ' The command sits at byte 5 and the subcommand at byte 6 of the raw frame.
            Dim mComando As Byte = TramaIn(5)
            Dim mSubComando As Byte = TramaIn(6)

            ' The result byte at POS_RESULTADO decides success; any value other than RESPUESTA_OK
            ' returns False.
            If TramaIn(POS_RESULTADO) = RESPUESTA_OK Then

                Select Case mComando

                    Case COMANDO.LECTURA
                        ' Only read subcommands up to LOG fill the form. Higher subcommands fall
                        ' through to the True below.
                        If mSubComando <= SUBCOMANDO_LECTURA.LOG Then
                            Return Rellenar_Controles_Formulario(TramaIn)
                        End If

                    Case COMANDO.ESCRITURA
                        Return True

                End Select

                ' Successful replies to any other command are accepted without further processing.
                Return True

            Else
                Return False

            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Decodes a read reply according to the 24-bit service number in bytes 7 to 9. Service 0
    ''' carries the configuration, 150 a label text, 254 the log index, and 256 to 4352 log blocks.
    ''' Any other service reaches End Function and returns False.
    ''' </summary>
    Private Function Rellenar_Controles_Formulario(TramaIn() As Byte) As Boolean

        Try

            Dim mLPosicion As Integer = 0

            ' Builds the service number from three bytes, high byte first. Bytes 0, 0, 150 give
            ' 150, and 0, 1, 0 give 256.
            Dim mLComService As Integer = TramaIn(7) * 65536 + TramaIn(8) * 256 + TramaIn(9)
            ' The payload drops the first 11 bytes and the last 2. A 113-byte frame gives a
            ' 100-byte payload copied from index 11 through 110.
            Dim mLTramaGeneral(TramaIn.Length - 13 - 1) As Byte
            Array.Copy(TramaIn, 11, mLTramaGeneral, 0, TramaIn.Length - 13)

            'Controlar datos en blanco

            Dim mLMedia As Double = 0

            ' Averages the payload bytes. The result is 255 only when every byte is 0xFF, which
            ' the code treats as configuration never recorded.
            For i = 0 To mLTramaGeneral.Length - 1
                mLMedia += mLTramaGeneral(i)
            Next
            mLMedia /= mLTramaGeneral.Length


            If mLComService = 0 Then

                If mLMedia = 255 Then
                    MsgBox("It is not possible to read the beacon configuration as it has not been recorded.", MsgBoxStyle.Information)
                    Return False
                End If

                mLPosicion = 0

                'Tipo de Nave

                Dim mLValor As Integer = mLTramaGeneral(mLPosicion)
                mLPosicion += 1

                ' Reverses the write mapping. Device value 20 selects index 2, while values below
                ' 20 are used as the index directly.
                If mLValor >= 20 Then
                    mLValor -= 18
                End If

                ' An index past the end of the list only shows a message, and the current
                ' selection stays as it was.
                If mLValor < cmbTypeShip.Items.Count Then
                    cmbTypeShip.SelectedIndex = mLValor
                Else
                    MsgBox("The index cannot be higher than the maximum allowed. will be replaced by: " + CStr(0) + " (Type ship)", MsgBoxStyle.Information)
                End If


                'Bow
                nudDimBow.Value = Verificar_Limites_Control((mLTramaGeneral(mLPosicion) * 256 + mLTramaGeneral(mLPosicion + 1)).ToString, nudDimBow, "Dimension to Bow")
                ' Rebuilds the two-byte bow from high and low bytes; 1 and 44 give 300. The result
                ' goes through Verificar_Limites_Control as text.
                mLPosicion += 2

                'Stern

                nudDimStern.Value = Verificar_Limites_Control((mLTramaGeneral(mLPosicion) * 256 + mLTramaGeneral(mLPosicion + 1)).ToString, nudDimStern, "Dimension to Stern")
                mLPosicion += 2

                'Port

                nudDimPort.Value = Verificar_Limites_Control(mLTramaGeneral(mLPosicion), nudDimPort, "Dimension to Port")
                ' Port and starboard are single bytes passed straight to the range check.
                mLPosicion += 1

                'Starboard

                nudDimStarboard.Value = Verificar_Limites_Control(mLTramaGeneral(mLPosicion), nudDimStarboard, "Dimension to Starboard")
                mLPosicion += 1

                'Ship name

                txtName.Text = BytesToString(mLTramaGeneral, mLPosicion, 20)
                ' Offsets here mirror the write layout: the name starts at 7 and the call sign at
                ' 27.
                mLPosicion += 20

                'Callsign

                txtCallSign.Text = BytesToString(mLTramaGeneral, mLPosicion, 7)
                mLPosicion += 7

                'Extensión 1

                'Funcionalidad 1

                cmbExt_Func1.SelectedIndex = Verificar_Limites_Control(mLTramaGeneral(mLPosicion), cmbExt_Func1, "Functionality 1")
                mLPosicion += 1

                'Estado 1

                cmbExt_State1.SelectedIndex = Verificar_Limites_Control(mLTramaGeneral(mLPosicion), cmbExt_State1, "State 1")
                mLPosicion += 1

                'Timing 1

                nudExt_Temp1.Value = Verificar_Limites_Control((mLTramaGeneral(mLPosicion) * 256 + mLTramaGeneral(mLPosicion + 1)) / 10, nudExt_Temp1, "Timing 1")
                ' Timings arrive in tenths, so 0 and 125 give 125 / 10 = 12.5 before the range
                ' check.
                mLPosicion += 2

                'Extensión 2

                'Funcionalidad 2

                cmbExt_Func2.SelectedIndex = Verificar_Limites_Control(mLTramaGeneral(mLPosicion), cmbExt_Func2, "Functionality 2")
                mLPosicion += 1

                'Estado 2

                cmbExt_State2.SelectedIndex = Verificar_Limites_Control(mLTramaGeneral(mLPosicion), cmbExt_State2, "State 2")
                mLPosicion += 1

                'Timing 2

                nudExt_Temp2.Value = Verificar_Limites_Control((mLTramaGeneral(mLPosicion) * 256 + mLTramaGeneral(mLPosicion + 1)) / 10, nudExt_Temp2, "Timing 2")
                mLPosicion += 2

                'Extensión 3

                'Funcionalidad 3

                cmbExt_Func3.SelectedIndex = Verificar_Limites_Control(mLTramaGeneral(mLPosicion), cmbExt_Func3, "Functionality 3")
                mLPosicion += 1

                'Estado 3

                cmbExt_State3.SelectedIndex = Verificar_Limites_Control(mLTramaGeneral(mLPosicion), cmbExt_State3, "State 3")
                mLPosicion += 1

                'Timing 3

                nudExt_Temp3.Value = Verificar_Limites_Control((mLTramaGeneral(mLPosicion) * 256 + mLTramaGeneral(mLPosicion + 1)) / 10, nudExt_Temp3, "Timing 3")
                mLPosicion += 2

                'MMSI

                txtMMSI.Text = BytesToUint32(mLTramaGeneral, mLPosicion, 4)
                mLPosicion += 4

                ' Jumps past the POS_RESULTADO gap to where the builder wrote the vendor ID.
                mLPosicion += POS_RESULTADO

                'Leer el ID del fabricante y el numero de serie

                'Vendor ID

                txtVendorID.Text = BytesToString(mLTramaGeneral, mLPosicion, 3)
                mLPosicion += 3

                'Unit model Code

                nudUnitModelCode.Value = Verificar_Limites_Control(mLTramaGeneral(mLPosicion), nudUnitModelCode, "Unit model code")
                mLPosicion += 1

                'serial number

                nudSerialNumber.Value = Verificar_Limites_Control(BytesToUint32(mLTramaGeneral, mLPosicion, 3), nudSerialNumber, "Serial number")

                ' The serial number uses 3 bytes here, the same as the builder sends.
                mLPosicion += 3

                ''''''''''''''''''''''''''''''''''''BATTERY AND LIGTH ALARMS

                'Alarma con la bateria desconnectada

                nudPowerBatOFF.Value = Verificar_Limites_Control(BytesToFloat(mLTramaGeneral, mLPosicion, 4), nudPowerBatOFF, "Battery Alarma OFF")
                mLPosicion += 4

                'Alarma con la bateriaconnectada

                nudPowerBatON.Value = Verificar_Limites_Control(BytesToFloat(mLTramaGeneral, mLPosicion, 4), nudPowerBatON, "Battery Alarm ON")
                mLPosicion += 4

                'Panel solar limite minimo de tension en caso de corte iluminacion

                nudPowerPanelOFF.Value = Verificar_Limites_Control(BytesToFloat(mLTramaGeneral, mLPosicion, 4), nudPowerPanelOFF, "Solar Panel security OFF")
                mLPosicion += 4


                'Panel solar limite mnimo de tension para restaurar iluminacion

                nudPowerPanelON.Value = Verificar_Limites_Control(BytesToFloat(mLTramaGeneral, mLPosicion, 4), nudPowerPanelON, "Solar Panel security ON")
                mLPosicion += 4

                'GPS Minimo numero de Satelites

                nudGPS_MinSat.Value = Verificar_Limites_Control(mLTramaGeneral(mLPosicion), nudGPS_MinSat, "Minimun GPS satellites")
                mLPosicion += 1

                'GPS Minima calidad

                nudGPS_MinCalidad.Value = Verificar_Limites_Control(mLTramaGeneral(mLPosicion) / 10, nudGPS_MinCalidad, "Minimun GPS Quality")
                ' Quality arrives in tenths, so a byte of 25 restores 2.5.
                mLPosicion += 1

                'GPS Minutos sin validar hora

                nudGPS_MinUpdateDate.Value = Verificar_Limites_Control(mLTramaGeneral(mLPosicion), nudGPS_MinUpdateDate, "Minutes to update date")
                mLPosicion += 1


                'ClassB Comunication state
                Try


                    ' Class B fields sit in their own Try. A short payload or an out-of-range
                    ' value stops the remaining Class B fields without failing the whole read.
                    nudClsB_ComState.Value = Verificar_Limites_Control(BytesToUint32(mLTramaGeneral, mLPosicion, 4), nudClsB_ComState, "Comunication State")
                    mLPosicion += 4

                    'ClassB CS unit
                    nudClsB_CSUnit.Value = mLTramaGeneral(mLPosicion)
                    ' Unlike the fields above, these flags skip Verificar_Limites_Control. A byte
                    ' outside the control's range throws and is caught by the inner Try.
                    mLPosicion += 1

                    'ClassB Display flag
                    nudClsB_DisplayFlag.Value = mLTramaGeneral(mLPosicion)
                    mLPosicion += 1

                    'ClassB DSC Flag
                    nudClsB_DSCFlag.Value = mLTramaGeneral(mLPosicion)
                    mLPosicion += 1

                    'ClassB Band Flag
                    nudClsB_BandFlag.Value = mLTramaGeneral(mLPosicion)
                    mLPosicion += 1

                    'ClassB Msg 22 Flag
                    nudClsB_Msg22Flag.Value = mLTramaGeneral(mLPosicion)
                    mLPosicion += 1

                    'ClassB Assigned mode flag
                    nudClsB_AsignedModeFlag.Value = mLTramaGeneral(mLPosicion)
                    mLPosicion += 1

                    'ClassB Raim Flag
                    nudClsB_RaimFlag.Value = mLTramaGeneral(mLPosicion)
                    mLPosicion += 1

                    'ClassB Comunication state selector Flag
                    nudClsB_ComStateSelFlag.Value = mLTramaGeneral(mLPosicion)
                    mLPosicion += 1

                Catch ex As Exception

                End Try

                ' Returns True even when the Class B block stopped early.
                Return True

            ElseIf mLComService = 150 Then

                ' Shows a three-byte number, then two single bytes. The bytes 0, 1, 44, 5, 3
                ' produce "300 - 5/3".
                lblNsDestellador.Text = (mLTramaGeneral(mLPosicion) * 65536 + mLTramaGeneral(mLPosicion + 1) * 256 + mLTramaGeneral(mLPosicion + 2)).ToString & " - "

                mLPosicion += 3

                lblNsDestellador.Text += mLTramaGeneral(mLPosicion).ToString & "/"

                mLPosicion += 1

                lblNsDestellador.Text += mLTramaGeneral(mLPosicion).ToString
                Return True

            ElseIf mLComService = 254 Then
                ' The log index is a two-byte value, high byte first, taken from the start of the
                ' payload.
                mvarIndiceLog = mLTramaGeneral(0) * 256 + mLTramaGeneral(1)
                Return True

            ElseIf (mLComService >= 256) And (mLComService <= 4352) Then

                ' Each log reply is appended to mvarLecturaLog. Nothing here clears it, so blocks
                ' pile up across calls.
                mvarLecturaLog = mvarLecturaLog.Concat(mLTramaGeneral).ToArray()
                Return True

            End If

        Catch ex As Exception
            ' Any decoding error, such as a frame too short for the offsets used, returns False
            ' without a message.
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Clamps a decoded value to the limits of the control it will fill. It returns the value as
    ''' text, shows a message whenever it replaces one, and returns 0 for other control types or on
    ''' error.
    ''' </summary>
    Function Verificar_Limites_Control(Valor As String, Ctrl As Control, Nombre As String) As String

        Try

            If TypeOf Ctrl Is NumericUpDown Then

                ' Looks the control up again by name, searching nested containers, and uses the
                ' first match.
                Dim ctl As NumericUpDown = CType(Me.Controls.Find(Ctrl.Name, True)(0), NumericUpDown)

                ' Non-numeric text is replaced by the larger of 0 and the control's minimum. With
                ' a minimum of -5 the result is "0"; with a minimum of 3 it is "3".
                If Not IsNumeric(Valor) Then
                    MsgBox(Nombre + ": Value out of range: " + Valor + "  [" + CStr(ctl.Minimum) + "," + CStr(ctl.Maximum) + "]. " + vbCrLf + "Will be replaced by " + CStr(Math.Max(0D, ctl.Minimum)), MsgBoxStyle.Exclamation)
                    Return CStr(Math.Max(0D, ctl.Minimum))

                ElseIf Valor < Convert.ToDouble(ctl.Minimum) Then
                    ' Below the minimum, the minimum itself is returned.
                    MsgBox(Nombre + ": Value out of range: " + Valor + "  [" + CStr(ctl.Minimum) + "," + CStr(ctl.Maximum) + "]. " + vbCrLf + "Will be replaced by " + CStr(ctl.Minimum), MsgBoxStyle.Exclamation)
                    Valor = ctl.Minimum

                ElseIf Valor > Convert.ToDouble(ctl.Maximum) Or Double.IsNaN(Valor) Or Single.IsNaN(Valor) Then
                    ' Above the maximum, or not a number, the maximum is returned instead.
                    MsgBox(Nombre + ": Value out of range: " + Valor + "  [" + CStr(ctl.Minimum) + "," + CStr(ctl.Maximum) + "]. " + vbCrLf + "Will be replaced by " + CStr(ctl.Maximum), MsgBoxStyle.Exclamation)
                    Valor = ctl.Maximum

                End If

                ' In-range values come back unchanged as the text that was passed in.
                Return Valor

            ElseIf TypeOf Ctrl Is ComboBox Then

                Dim ctl As ComboBox = CType(Me.Controls.Find(Ctrl.Name, True)(0), ComboBox)

                ' An index at or above the item count is replaced by 0.
                If Not (Valor < ctl.Items.Count Or Valor < 0) Then

                    MsgBox("The index cannot be higher than the maximum allowed. will be replaced by: " + CStr(0) + " (Type ship)", MsgBoxStyle.Information)
                    Valor = 0

                End If

                Return Valor

            Else

                ' Controls that are neither NumericUpDown nor ComboBox always get 0.
                Return 0

            End If


        Catch ex As Exception

            ' Reports the field name without line breaks, together with the offending value and
            ' the error text, then falls back to 0.
            MsgBox("Error receiving information." + vbCrLf + vbCrLf + Nombre.Replace(vbCrLf, "") + " = " + Valor + vbCrLf + vbCrLf + "  Error: " + ex.Message, MsgBoxStyle.Exclamation)
            Return 0

        End Try

    End Function

End Class
