' STAND-IN for the AIS beacon, a device that is not here. It answers the program's serial protocol
' on the far end of a virtual cable (socat): requests "@SVM", replies "#SVM" (see README). Its
' memory is an image file: zone 0 (configuration, 256 bytes), then zone 1 (log, &H1100 bytes).
Imports System.IO
Imports System.IO.Ports
Imports System.Threading

Public Class Baliza
    Implements IDisposable

    Private ReadOnly mvarZonas()() As Byte = {New Byte(255) {}, New Byte(&H10FF) {}}
    Private ReadOnly mvarImagen As String
    Private ReadOnly mvarPuerto As SerialPort

    Public Sub New(Imagen As String, Puerto As String)
        mvarImagen = Imagen
        If File.Exists(Imagen) Then
            Dim mLImagen() As Byte = File.ReadAllBytes(Imagen)
            Array.Copy(mLImagen, 0, mvarZonas(0), 0, 256)
            Array.Copy(mLImagen, 256, mvarZonas(1), 0, &H1100)
        Else
            For Each mLZona In mvarZonas
                For i As Integer = 0 To mLZona.Length - 1
                    mLZona(i) = &HFF
                Next
            Next
            Guardar()
        End If
        mvarPuerto = New SerialPort(Puerto, 38400, Parity.None, 8, StopBits.One)
        mvarPuerto.Open()
    End Sub

    Private Sub Guardar()
        File.WriteAllBytes(mvarImagen, mvarZonas(0).Concat(mvarZonas(1)).ToArray())
    End Sub

    'Lee tramas del puerto y las contesta hasta que se cierra
    Public Sub Atender()
        Dim mLRecibido As New List(Of Byte)
        Try
            Do
                Dim mLBloque(mvarPuerto.BytesToRead - 1) As Byte
                mvarPuerto.Read(mLBloque, 0, mLBloque.Length)
                mLRecibido.AddRange(mLBloque)

                'se descarta lo que no empieza por "@"
                Dim mLInicio As Integer = mLRecibido.IndexOf(64)
                mLRecibido.RemoveRange(0, If(mLInicio < 0, mLRecibido.Count, mLInicio))
                If mLRecibido.Count > 4 AndAlso mLRecibido(4) < 13 Then
                    mLRecibido.RemoveAt(0)
                ElseIf mLRecibido.Count > 4 AndAlso mLRecibido.Count >= mLRecibido(4) Then
                    Dim mLTrama() As Byte = mLRecibido.Take(mLRecibido(4)).ToArray()
                    mLRecibido.RemoveRange(0, mLTrama.Length)
                    Dim mLRespuesta() As Byte = Responder(mLTrama)
                    If mLRespuesta IsNot Nothing Then mvarPuerto.Write(mLRespuesta, 0, mLRespuesta.Length)
                Else
                    Thread.Sleep(2)
                End If
            Loop
        Catch ex As Exception
            'puerto cerrado
        End Try
    End Sub

    'Respuesta a una solicitud; Nothing si el CRC no es valido
    Public Function Responder(Trama() As Byte) As Byte()
        If Not VerificarCRC16(Trama) Then Return Nothing

        Dim mLPosicion As Integer = Trama(7) * 65536 + Trama(8) * 256 + Trama(9)
        Dim mLLongitud As Integer = Trama(Form1.POS_RESULTADO)
        Dim mLDatos() As Byte = {}
        Dim mLResultado As Byte = Form1.RESPUESTA_OK

        Select Case Trama(5)
            Case COMANDO.LECTURA, COMANDO.ESCRITURA
                Dim mLZona() As Byte = mvarZonas(Trama(6))
                If mLPosicion + mLLongitud > mLZona.Length Then
                    mLResultado = Form1.RESPUESTA_ERROR
                ElseIf Trama(5) = COMANDO.LECTURA Then
                    mLDatos = mLZona.Skip(mLPosicion).Take(mLLongitud).ToArray()
                Else
                    Array.Copy(Trama, 11, mLZona, mLPosicion, mLLongitud)
                    Guardar()
                End If
            Case COMANDO.REINICIO
                'con el indice del log a cero se borran los registros
                If mvarZonas(1).Skip(252).Take(4).All(Function(b) b = 0) Then
                    For i As Integer = &H100 To &H10FF
                        mvarZonas(1)(i) = &HFF
                    Next
                    Guardar()
                End If
        End Select

        Dim mLRespuesta(13 + mLDatos.Length - 1) As Byte
        Array.Copy(Trama, mLRespuesta, 10)
        mLRespuesta(0) = 35
        mLRespuesta(4) = mLRespuesta.Length
        mLRespuesta(Form1.POS_RESULTADO) = mLResultado
        mLDatos.CopyTo(mLRespuesta, 11)
        CalcularCRC16(mLRespuesta, mLRespuesta.Length - 3, True)
        Return mLRespuesta
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        mvarPuerto.Close()
    End Sub

End Class
