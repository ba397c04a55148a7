Imports System.Text

Module ModGeneral

    'Cabecera de las respuestas de la baliza; las solicitudes empiezan por "@" y las mismas tres letras
    Public mvarCabeceraTramaRespuesta As String = "#SVM"

    ''' <summary>
    ''' Same frame as Form1.MontarTrama_SolicitudGeneral with the data from byte 11 on. Nothing as
    ''' data means no data.
    ''' </summary>
    Public Function MontarTrama_EscrituraGeneral(ByVal Comando As Integer, ByVal Subcomando As Integer, ByVal Datos() As Byte, ByVal PosIni As Integer) As Byte()
        Try
            If Datos Is Nothing Then Datos = New Byte() {}

            Dim mLTrama(0 To 13 + Datos.Length - 1) As Byte
            mLTrama(0) = 64
            mLTrama(1) = Asc(mvarCabeceraTramaRespuesta(1))
            mLTrama(2) = Asc(mvarCabeceraTramaRespuesta(2))
            mLTrama(3) = Asc(mvarCabeceraTramaRespuesta(3))
            mLTrama(4) = mLTrama.Length
            mLTrama(5) = Comando
            mLTrama(6) = Subcomando
            'posicion inicial en 3 bytes, el mas significativo primero
            Dim mLPosIni() As Byte = Uint32ToBytes(PosIni)
            mLTrama(7) = mLPosIni(2)
            mLTrama(8) = mLPosIni(1)
            mLTrama(9) = mLPosIni(0)
            mLTrama(Form1.POS_RESULTADO) = Datos.Length
            Array.Copy(Datos, 0, mLTrama, 11, Datos.Length)

            CalcularCRC16(mLTrama, mLTrama.Length - 3, True)

            Return mLTrama

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' CRC-16/CCITT-FALSE (polynomial &amp;H1021, initial &amp;HFFFF) of bytes 0 to Hasta. When
    ''' Escribir is True it is stored high byte first in Hasta + 1 and Hasta + 2.
    ''' </summary>
    Public Function CalcularCRC16(ByVal Trama() As Byte, ByVal Hasta As Integer, ByVal Escribir As Boolean) As Integer
        Dim mLCRC As Integer = &HFFFF

        For i As Integer = 0 To Hasta
            mLCRC = mLCRC Xor (CInt(Trama(i)) << 8)
            For j As Integer = 1 To 8
                If (mLCRC And &H8000) <> 0 Then
                    mLCRC = ((mLCRC << 1) Xor &H1021) And &HFFFF
                Else
                    mLCRC = (mLCRC << 1) And &HFFFF
                End If
            Next
        Next

        If Escribir Then
            Trama(Hasta + 1) = mLCRC >> 8
            Trama(Hasta + 2) = mLCRC And &HFF
        End If

        Return mLCRC
    End Function

    'True si los dos ultimos bytes son el CRC de los anteriores
    Public Function VerificarCRC16(ByVal Trama() As Byte) As Boolean
        Dim mLLongitud As Integer = Trama.Length
        Return CalcularCRC16(Trama, mLLongitud - 3, False) = Trama(mLLongitud - 2) * 256 + Trama(mLLongitud - 1)
    End Function

    'Conversiones: el byte menos significativo primero
    Public Function Uint32ToBytes(ByVal Valor As UInteger) As Byte()
        Return BitConverter.GetBytes(Valor)
    End Function

    Public Function BytesToUint32(ByVal Datos() As Byte, ByVal Pos As Integer, ByVal Longitud As Integer) As UInteger
        Dim mLValor As UInteger = 0
        For i As Integer = Longitud - 1 To 0 Step -1
            mLValor = mLValor * 256 + Datos(Pos + i)
        Next
        Return mLValor
    End Function

    Public Function FloatToBytes(ByVal Valor As Single) As Byte()
        Return BitConverter.GetBytes(Valor)
    End Function

    Public Function BytesToFloat(ByVal Datos() As Byte, ByVal Pos As Integer, ByVal Longitud As Integer) As Single
        Dim mLValor(0 To 3) As Byte
        Array.Copy(Datos, Pos, mLValor, 0, Longitud)
        Return BitConverter.ToSingle(mLValor, 0)
    End Function

    'Texto ASCII sin el relleno de ceros
    Public Function BytesToString(ByVal Datos() As Byte, ByVal Pos As Integer, ByVal Longitud As Integer) As String
        Return Encoding.ASCII.GetString(Datos, Pos, Longitud).Replace(vbNullChar, "")
    End Function

    Public Function ArrayCopy(ByVal Trama() As Byte) As Byte()
        Return Trama.Clone()
    End Function

    'Espera sin bloquear los mensajes del formulario
    Public Sub Mi_Sleep(ByVal Milisegundos As Integer)
        Dim mLFin As DateTime = Now.AddMilliseconds(Milisegundos)
        Do While Now < mLFin
            Application.DoEvents()
            Threading.Thread.Sleep(1)
        Loop
    End Sub

    ''' <summary>
    ''' Takes out of the TextBox every character that ASCII cannot carry, so none is sent as '?'.
    ''' </summary>
    Public Sub ImpedirCaracteresRaros(ByVal sender As Object)
        Dim mLTexto As TextBox = sender
        Dim mLLimpio As New String(mLTexto.Text.Where(Function(c) AscW(c) < 128).ToArray())

        If mLLimpio <> mLTexto.Text Then
            Dim mLCursor As Integer = mLTexto.SelectionStart - (mLTexto.Text.Length - mLLimpio.Length)
            mLTexto.Text = mLLimpio
            mLTexto.SelectionStart = Math.Max(0, mLCursor)
        End If
    End Sub

End Module
