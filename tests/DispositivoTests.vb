Imports System.IO
Imports System.Threading

' Operaciones con la baliza (leer, escribir, borrar la memoria, leer y borrar el log), por el cable
' virtual y con las sustitutas de stubs/.
Public Class DispositivoTests
    Implements IDisposable

    Private ReadOnly mvarCable As New Cable
    Private ReadOnly mvarImagen As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".img")
    Private ReadOnly mvarLog As String = Path.ChangeExtension(mvarImagen, ".txt")
    Private mvarBaliza As Baliza

    Public Sub New()
        ' Starts the launcher's background thread, which raises DataReceived on the open ports of
        ' open forms. A module flag makes every later call a no-op.
        IniciarVigilancia()
    End Sub

    Private Sub Arrancar_Baliza(Optional Imagen() As Byte = Nothing)
        ' With no image given, the file is not written; each instance's Guid path starts absent,
        ' so Baliza fills both zones with &HFF and saves that.
        If Imagen IsNot Nothing Then File.WriteAllBytes(mvarImagen, Imagen)
        mvarBaliza = New Baliza(mvarImagen, mvarCable.PuertoBaliza)
        ' Atender loops until its port is closed; Dispose closes it. The thread is a background
        ' thread, so it cannot keep the test process alive.
        Dim mLHilo As New Thread(AddressOf mvarBaliza.Atender) With {.IsBackground = True}
        mLHilo.Start()
    End Sub

    'Ventana nueva con el puerto del cable elegido
    Private Shared Function Ventana(Optional Modo As MODO_USUARIO = MODO_USUARIO.USUARIO) As Form1
        Ventana = New Form1
        ' Show comes before the port selection: VentanaTests finds the cable's port in
        ' cmbListaPuertos after Show, and the item must be in the list to be selected.
        Ventana.Show()
        Ventana.mvarModoUsuario = Modo
        Ventana.cmbListaPuertos.SelectedItem = Cable.PUERTO_PROGRAMA
    End Function

    'Imagen de la memoria: configuracion en blanco y tres registros de log, el indice en el 511
    Private Shared Function Imagen_Con_Log() As Byte()
        ' 256 configuration bytes plus the &H1100-byte log zone, matching the layout Baliza loads.
        Dim mLImagen() As Byte = Enumerable.Repeat(CByte(&HFF), 256 + &H1100).ToArray()
        Dim mLRegistros = {(511, 1215240930UI, 5, 0, 1234), (0, 1215240931UI, 6, 4, 1180), (1, 1216241200UI, 0, 8, 3)}
        For Each mLRegistro In mLRegistros
            ' Each record is 8 bytes from zone-1 offset &H100. Index 0 lands at 256+256=512 in the
            ' image; index 511 at 512+4088=4600, the last eight bytes of zone 1.
            Dim mLPos As Integer = 256 + &H100 + mLRegistro.Item1 * 8
            ' GetBytes is little-endian on the test hosts; reversing stores the 32-bit value
            ' big-endian.
            BitConverter.GetBytes(mLRegistro.Item2).Reverse().ToArray().CopyTo(mLImagen, mLPos)
            mLImagen(mLPos + 4) = mLRegistro.Item3
            mLImagen(mLPos + 5) = mLRegistro.Item4
            ' The 16-bit value is also stored big-endian: 1234 becomes 4 and 210.
            mLImagen(mLPos + 6) = mLRegistro.Item5 \ 256
            mLImagen(mLPos + 7) = mLRegistro.Item5 Mod 256
        Next
        ' Zone-1 bytes &HFE and &HFF form the big-endian index 1*256+255 = 511.
        mLImagen(256 + &HFE) = 1
        mLImagen(256 + &HFF) = 255
        Return mLImagen
    End Function

    <Fact>
    Public Sub Escribir_EnModoMSM_y_LeerEnVentanaNueva()
        ' numero del destellador: 24 bits y dos bytes sueltos
        Dim mLImagen() As Byte = Imagen_Con_Log()
        ' Config offsets 150..152 hold the 24-bit number 1*65536+2*256+3 = 66051; bytes 153 and
        ' 154 are 7 and 9, hence "66051 - 7/9" below.
        Array.Copy(New Byte() {1, 2, 3, 7, 9}, 0, mLImagen, 150, 5)
        Arrancar_Baliza(mLImagen)
        ' Dialogos answers the confirmation with Yes (its default), because the text ends in "?".
        Using mLDialogos As New Dialogos, mLEscrita As Form1 = Ventana(MODO_USUARIO.MSM)
            Dim mLValores As Dictionary(Of Control, Object) = FicheroTests.Valores(mLEscrita)
            For Each mLPar In mLValores
                FicheroTests.Poner(mLPar.Key, mLPar.Value)
            Next
            mLEscrita.btnEscribirDispositivo.PerformClick()
            Assert.Equal({"All the configuration will be written to the device. Continue?", "Configuration updated and saved correctly."}, mLDialogos.Mensajes)

            Using mLLeida As Form1 = Ventana()
                mLLeida.btnLeerDispositivo.PerformClick()
                ' en modo USUARIO se reescribe lo leido sin tocar los campos MSM
                mLLeida.btnEscribirDispositivo.PerformClick()
                mLLeida.btnLeerDispositivo.PerformClick()
                For Each mLCtrl In mLValores.Keys
                    ' Controls.Find searches nested containers, so each field is found by name in
                    ' the second window, whatever panel holds it.
                    Assert.Equal(FicheroTests.Leer(mLCtrl), FicheroTests.Leer(mLLeida.Controls.Find(mLCtrl.Name, True)(0)))
                Next
                Assert.Equal("66051 - 7/9", mLLeida.lblNsDestellador.Text)
                ' Two messages come from the first window's write; the second window's read, write
                ' and read add only two more.
                Assert.Equal(4, mLDialogos.Mensajes.Count)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub BorrarMemoria_LuegoLaConfiguracionNoEstaGrabada()
        ' A zero-filled image of 4608 bytes, so the file exists and Baliza loads it instead of
        ' creating an &HFF one.
        Arrancar_Baliza(New Byte(256 + &H10FF) {})
        Using mLDialogos As New Dialogos, mLForm As Form1 = Ventana()
            mLForm.btnBorrarMemo.PerformClick()
            mLForm.btnLeerDispositivo.PerformClick()

            ' The read after clearing fails with the "not recorded" message.
            Assert.Equal({"Are you sure?", "Memory cleared successfully.",
                          "It is not possible to read the beacon configuration as it has not been recorded.",
                          "Process finished with errors."}, mLDialogos.Mensajes)
        End Using
    End Sub

    <Fact>
    Public Sub LeerLog_LineasFechadasDesdeElIndice()
        Arrancar_Baliza(Imagen_Con_Log())
        Using mLDialogos As New Dialogos, mLForm As Form1 = Ventana()
            ' btnReadLog opens a file dialog; Dialogos dequeues this path, types it into the
            ' dialog and clicks its save button.
            mLDialogos.Ficheros.Enqueue(mvarLog)
            mLForm.btnReadLog.PerformClick()

            ' Lines follow the index: record 511 first, then 0 and 1. The stored 1234 and 1180
            ' show as 12.34 and 11.80, the GPS event as a plain 3. The trailing "" means the file
            ' ends with an empty line.
            Assert.Equal({"15/12/2024 09:30:05" & vbTab & "Battery alarm ON" & vbTab & "12.34",
                          "15/12/2024 09:31:06" & vbTab & "Power on" & vbTab & "11.80",
                          "16/12/2024 12:00:00" & vbTab & "GPS" & vbTab & "3", ""}, File.ReadAllLines(mvarLog))
            Assert.Equal({"Process done correctly."}, mLDialogos.Mensajes)
        End Using
    End Sub

    <Fact>
    Public Sub BorrarLog_LuegoNoHayLogQueMostrar()
        Arrancar_Baliza(Imagen_Con_Log())
        Using mLDialogos As New Dialogos, mLForm As Form1 = Ventana()
            mLForm.btnBorrarLog.PerformClick()
            mLForm.btnReadLog.PerformClick()

            ' Clearing the log is confirmed with Yes. The following read finds no records.
            Assert.Equal({"Are you sure?", "Log deleted successfully.", "No log to show [1]."}, mLDialogos.Mensajes)
        End Using
    End Sub

    <Fact>
    Public Sub SinPuerto_AvisaYNoLee()
        Arrancar_Baliza(Imagen_Con_Log())
        Using mLDialogos As New Dialogos, mLForm As Form1 = Ventana()
            ' Index -1 leaves no port chosen, so the read stops before comActivo is opened.
            mLForm.cmbListaPuertos.SelectedIndex = -1
            mLForm.btnLeerDispositivo.PerformClick()

            Assert.Equal({"You must select a valid serial port"}, mLDialogos.Mensajes)
            Assert.False(mLForm.comActivo.IsOpen)
        End Using
    End Sub

    <Fact>
    Public Sub Escribir_SeDetieneSinLecturaSinDatosOConNo()
        Arrancar_Baliza()
        Dim mLAntes() As Byte = File.ReadAllBytes(mvarImagen)
        Using mLDialogos As New Dialogos, mLForm As Form1 = Ventana()
            For Each mLPar In FicheroTests.Valores(mLForm)
                FicheroTests.Poner(mLPar.Key, mLPar.Value)
            Next
            ' en modo USUARIO hay que leer antes la baliza
            mLForm.btnEscribirDispositivo.PerformClick()
            ' en MSM falta un dato obligatorio
            mLForm.mvarModoUsuario = MODO_USUARIO.MSM
            ' Text of only a space counts as a missing Name.
            mLForm.txtName.Text = " "
            mLForm.btnEscribirDispositivo.PerformClick()
            ' el usuario no confirma
            mLForm.txtName.Text = "SEA STAR"
            ' The third attempt reaches the confirmation; answering No stops it.
            mLDialogos.RespuestaSiNo = DialogResult.No
            mLForm.btnEscribirDispositivo.PerformClick()

            Assert.Equal({"You must read the beacon before editing.", "The parameter is missing: Name",
                          "All the configuration will be written to the device. Continue?"}, mLDialogos.Mensajes)
            ' None of the three attempts sent a write, so the image file is byte-for-byte as
            ' Baliza created it.
            Assert.Equal(mLAntes, File.ReadAllBytes(mvarImagen))
            Assert.True(mLForm.btnLeerDispositivo.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub Leer_ValoresFueraDeRangoSeLimitan()
        Dim mLImagen() As Byte = Imagen_Con_Log()
        ' The first 98 bytes are the span the memory-clearing frame writes (see TramasTests).
        ' Zeroing them gives a recorded configuration in which only the two bytes below are out of
        ' range.
        Array.Clear(mLImagen, 0, 98)
        mLImagen(0) = 100   ' tipo de barco sin entrada en la lista
        mLImagen(5) = 100   ' babor, maximo 63
        Arrancar_Baliza(mLImagen)
        Using mLDialogos As New Dialogos, mLForm As Form1 = Ventana()
            mLForm.btnLeerDispositivo.PerformClick()

            ' The ship type with no list entry falls back to index 0.
            Assert.Equal(0, mLForm.cmbTypeShip.SelectedIndex)
            ' The port dimension of 100 is clamped to 63.
            Assert.Equal(63D, mLForm.nudDimPort.Value)
            Assert.Equal(2, mLDialogos.Mensajes.Count)
            Assert.StartsWith("The index cannot be higher than the maximum allowed.", mLDialogos.Mensajes(0))
            Assert.StartsWith("Dimension to Port: Value out of range: 100", mLDialogos.Mensajes(1))
        End Using
    End Sub

    <Fact>
    Public Sub Leer_SinRespuestaDeLaBaliza_TimeOut()
        Using mLDialogos As New Dialogos, mLForm As Form1 = Ventana()
            mLForm.btnLeerDispositivo.PerformClick()

            Assert.Equal({"TimeOut", "Process finished with errors."}, mLDialogos.Mensajes)
            Assert.False(mLForm.comActivo.IsOpen)
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' mvarBaliza is Nothing when the test never started a beacon. Closing its port makes
        ' Atender leave its loop before socat is killed.
        mvarBaliza?.Dispose()
        mvarCable.Dispose()
        ' File.Delete does not throw when the file is absent, as with the log in most tests.
        File.Delete(mvarImagen)
        File.Delete(mvarLog)
    End Sub

End Class
