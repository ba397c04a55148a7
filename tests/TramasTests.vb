Imports System.Text

' Tramas del protocolo de la baliza: solicitud, respuesta y borrado de memoria.
Public Class TramasTests

    <Fact>
    Public Sub SolicitudGeneral_LlevaCabeceraPosicionYCRC()
        Using mLForm As New Form1
            ' Read request for zone 1, 24-bit position &H10280, length &H80.
            Dim mLTrama() As Byte = mLForm.MontarTrama_SolicitudGeneral(COMANDO.LECTURA, 1, &H10280, &H80)

            Assert.Equal(13, mLTrama.Length)
            Assert.Equal("@SVM", Encoding.ASCII.GetString(mLTrama, 0, 4))
            ' Byte 4 is the frame length (13). Byte 5 is the command (LECTURA is 0) and byte 6 the
            ' zone. Bytes 7..9 hold the position big-endian: &H10280 gives 1, 2, &H80. Byte 10 is
            ' the length.
            Assert.Equal(New Byte() {13, 0, 1, 1, 2, &H80, &H80}, mLTrama.Skip(4).Take(7).ToArray())
            ' The 13 bytes are 11 of header plus the CRC in bytes 11 and 12.
            Assert.True(VerificarCRC16(mLTrama))
            ' valor de control de CRC-16/CCITT-FALSE
            Assert.Equal(&H29B1, CalcularCRC16(Encoding.ASCII.GetBytes("123456789"), 8, False))
        End Using
    End Sub

    <Fact>
    Public Sub Respuesta_SeEncuentraTrasRuidoYSeRechazaDaniada()
        Using mLForm As New Form1
            Dim mLSolicitud() As Byte = mLForm.MontarTrama_SolicitudGeneral(COMANDO.LECTURA, 0, 150, 5)
            ' Reply "#SVM": length 18, then command, zone, position 150 and a result byte at 10.
            ' Five data bytes follow at 11..15, with two CRC bytes left at 16 and 17.
            Dim mLRespuesta() As Byte = {35, 83, 86, 77, 18, 0, 0, 0, 0, 150, 1, 1, 2, 3, 4, 5, 0, 0}
            ' The second argument is the index of the last covered byte, so bytes 0..15 enter the
            ' CRC. True stores it in bytes 16 and 17.
            CalcularCRC16(mLRespuesta, 15, True)
            ' The noise includes a stray '@' before the reply, so the filter must skip more than
            ' bytes that are not '@'.
            Dim mLRecibido() As Byte = New Byte() {7, 64, 0}.Concat(mLRespuesta).ToArray()
            Dim mLOk As Boolean

            ' The bytes returned are exactly the reply, without the three noise bytes.
            Assert.Equal(mLRespuesta, mLForm.FiltrarInicioTrama_VerificarTrama(mLRecibido, mLSolicitud, mLOk))
            Assert.True(mLOk)

            ' Index 14 of mLRecibido is reply byte 11, the first data byte. Changing it from 1 to
            ' 9 breaks the CRC.
            mLRecibido(14) = 9
            mLForm.FiltrarInicioTrama_VerificarTrama(mLRecibido, mLSolicitud, mLOk)
            Assert.False(mLOk)
        End Using
    End Sub

    <Fact>
    Public Sub BorradoMemoria_EsUnaTramaDe98BytesFF()
        Using mLForm As New Form1
            Dim mLTramas As List(Of Byte()) = mLForm.MontarTrama_BorradoMemoria()

            Dim mLTrama() As Byte = Assert.Single(mLTramas)
            ' 111 = 11 header bytes + 98 data bytes + 2 CRC bytes.
            Assert.Equal(111, mLTrama.Length)
            ' A write to zone 0 at position 0, 98 bytes long.
            Assert.Equal(New Byte() {111, COMANDO.ESCRITURA, 0, 0, 0, 0, 98}, mLTrama.Skip(4).Take(7).ToArray())
            Assert.All(mLTrama.Skip(11).Take(98), Sub(b) Assert.Equal(&HFF, b))
            Assert.True(VerificarCRC16(mLTrama))
        End Using
    End Sub

End Class
