Imports System.IO

' Guardar y cargar la configuracion en ficheros .svmcnf.
Public Class FicheroTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own file path.
    ''' </summary>
    Private ReadOnly mvarRuta As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".svmcnf")

    'Un valor por campo, distinto del que deja Inicializar_Controles
    Friend Shared Function Valores(f As Form1) As Dictionary(Of Control, Object)
        ' Entries are in form order. The USUARIO check below treats txtVendorID and every entry
        ' after it as MSM-only.
        Return New Dictionary(Of Control, Object) From {
            {f.txtName, "SEA STAR"}, {f.cmbTypeShip, 12}, {f.nudDimBow, 300D}, {f.nudDimStern, 20D}, {f.nudDimPort, 5D},
            {f.nudDimStarboard, 6D}, {f.txtCallSign, "EA1234"}, {f.cmbExt_Func1, 1}, {f.cmbExt_State1, 1},
            {f.nudExt_Temp1, 12.5D}, {f.cmbExt_Func2, 2}, {f.cmbExt_State2, 1}, {f.nudExt_Temp2, 6553.5D},
            {f.cmbExt_Func3, 1}, {f.cmbExt_State3, 1}, {f.nudExt_Temp3, 0.1D}, {f.txtMMSI, "224123456"},
            {f.txtVendorID, "ABC"}, {f.nudUnitModelCode, 7D}, {f.nudSerialNumber, 1048575D}, {f.nudPowerBatOFF, 11.25D},
            {f.nudPowerBatON, 12.75D}, {f.nudPowerPanelOFF, 3.5D}, {f.nudPowerPanelON, 4.5D}, {f.nudGPS_MinSat, 4D},
            {f.nudGPS_MinCalidad, 2.5D}, {f.nudGPS_MinUpdateDate, 30D}, {f.nudClsB_ComState, 393222D},
            {f.nudClsB_CSUnit, 1D}, {f.nudClsB_DisplayFlag, 1D}, {f.nudClsB_DSCFlag, 1D}, {f.nudClsB_BandFlag, 1D},
            {f.nudClsB_Msg22Flag, 1D}, {f.nudClsB_RaimFlag, 1D}, {f.nudClsB_AsignedModeFlag, 1D},
            {f.nudClsB_ComStateSelFlag, 1D}}
    End Function

    ''' <summary>
    ''' Valor is assigned late-bound, so its boxed Integer, Decimal or String is converted to the
    ''' property's type at run time: SelectedIndex for combos, Value for numerics, Text otherwise.
    ''' </summary>
    Friend Shared Sub Poner(Ctrl As Control, Valor As Object)
        If TypeOf Ctrl Is ComboBox Then
            CType(Ctrl, ComboBox).SelectedIndex = Valor
        ElseIf TypeOf Ctrl Is NumericUpDown Then
            CType(Ctrl, NumericUpDown).Value = Valor
        Else
            Ctrl.Text = Valor
        End If
    End Sub

    ''' <summary>
    ''' Returns the boxed Integer, Decimal or String that Poner sets. Assert.Equal then compares the
    ''' boxed values, so expected values must have the same type (12 for a combo, 300D for a
    ''' numeric).
    ''' </summary>
    Friend Shared Function Leer(Ctrl As Control) As Object
        If TypeOf Ctrl Is ComboBox Then Return CType(Ctrl, ComboBox).SelectedIndex
        If TypeOf Ctrl Is NumericUpDown Then Return CType(Ctrl, NumericUpDown).Value
        Return Ctrl.Text
    End Function

    <Fact>
    Public Sub GuardarYCargar_DevuelvenTodosLosCampos()
        Using mLForm As New Form1, mLDialogos As New Dialogos
            mLForm.Show()
            ' MSM mode is set after Show, so the MSM-only fields are included in the save and the
            ' first load.
            mLForm.mvarModoUsuario = MODO_USUARIO.MSM
            Dim mLValores As Dictionary(Of Control, Object) = Valores(mLForm)
            For Each mLPar In mLValores
                Poner(mLPar.Key, mLPar.Value)
            Next

            ' cancelar no escribe nada
            mLDialogos.Ficheros.Enqueue(Nothing)
            mLForm.btnEscribirFichero.PerformClick()
            ' Cancel in the file dialog writes no file.
            Assert.False(File.Exists(mvarRuta))

            mLDialogos.Ficheros.Enqueue(mvarRuta)
            mLForm.btnEscribirFichero.PerformClick()
            ' A CRLF split gives 36 pieces, one per entry of Valores.
            Assert.Equal(36, File.ReadAllText(mvarRuta).Split({vbCrLf}, StringSplitOptions.None).Length)

            ' Blanks every field to "" or 0, queues the path for the open dialog and loads the
            ' file.
            Dim Vaciar_y_Cargar = Sub()
                                      For Each mLCtrl In mLValores.Keys
                                          Poner(mLCtrl, If(TypeOf mLCtrl Is TextBox, "", 0))
                                      Next
                                      mLDialogos.Ficheros.Enqueue(mvarRuta)
                                      mLForm.btnLeerFichero.PerformClick()
                                  End Sub

            ' en modo MSM vuelven todos
            Vaciar_y_Cargar()
            For Each mLPar In mLValores
                Assert.Equal(mLPar.Value, Leer(mLPar.Key))
            Next

            ' en modo USUARIO los campos solo de MSM conservan su valor
            mLForm.mvarModoUsuario = MODO_USUARIO.USUARIO
            ' SkipWhile keeps txtVendorID and all keys after it. This relies on the keys coming
            ' back in the order they were added.
            Dim mLSoloMSM = mLValores.Keys.SkipWhile(Function(c) c IsNot mLForm.txtVendorID).ToList()
            Vaciar_y_Cargar()
            For Each mLPar In mLValores
                ' Leer returns Decimal for numerics, so an emptied MSM-only numeric is expected as
                ' 0D; an Integer 0 would not compare equal.
                Assert.Equal(If(mLSoloMSM.Contains(mLPar.Key), If(TypeOf mLPar.Key Is TextBox, "", 0D), mLPar.Value), Leer(mLPar.Key))
            Next

            ' One save and two loads report success; the cancelled save adds no message.
            Assert.Equal({"Process done correctly.", "Process done correctly.", "Process done correctly."}, mLDialogos.Mensajes)
        End Using
        File.Delete(mvarRuta)
    End Sub

    <Fact>
    Public Sub Cargar_FicheroConLFOValorFueraDeRango()
        Using mLForm As New Form1, mLDialogos As New Dialogos
            mLForm.Show()

            ' solo CRLF separa las lineas: con LF no se carga nada ni hay mensaje
            File.WriteAllText(mvarRuta, "txtName@#@SEA" & vbLf & "txtCallSign@#@EA1")
            mLDialogos.Ficheros.Enqueue(mvarRuta)
            mLForm.btnLeerFichero.PerformClick()
            Assert.Equal("", mLForm.txtName.Text)
            Assert.Empty(mLDialogos.Mensajes)

            ' un valor fuera de rango para la carga: quedan las lineas anteriores
            File.WriteAllText(mvarRuta, "txtName@#@SEA" & vbCrLf & "nudDimPort@#@99" & vbCrLf & "txtCallSign@#@EA1")
            mLDialogos.Ficheros.Enqueue(mvarRuta)
            mLForm.btnLeerFichero.PerformClick()
            ' The line before the bad value is applied.
            Assert.Equal("SEA", mLForm.txtName.Text)
            ' nudDimPort keeps the 1 it had: 99 is out of range for it, and loading stops on that
            ' line.
            Assert.Equal(1D, mLForm.nudDimPort.Value)
            ' The line after the bad value is never applied.
            Assert.Equal("", mLForm.txtCallSign.Text)
            ' The single message is the error, not the success report.
            Assert.DoesNotContain("Process done correctly.", Assert.Single(mLDialogos.Mensajes))
        End Using
        File.Delete(mvarRuta)
    End Sub

End Class
