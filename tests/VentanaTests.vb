Imports System.Reflection

' La ventana principal tal como la arranca el programa.
Public Class VentanaTests

    <Fact>
    Public Sub Arranque_ListaPuertosYEligeElGuardado()
        Using mLCable As New Cable, mLForm As New Form1
            ' The saved port is set before Show, so the startup code finds it and selects it from
            ' the port list, which includes the link the Cable just created.
            SolvoVia.My.MySettings.Default.PuertoConexion = Cable.PUERTO_PROGRAMA
            mLForm.Show()

            Assert.Contains(Cable.PUERTO_PROGRAMA, mLForm.cmbListaPuertos.Items.Cast(Of String))
            Assert.Equal(Cable.PUERTO_PROGRAMA, mLForm.cmbListaPuertos.Text)
            Assert.Equal(MODO_USUARIO.USUARIO, mLForm.mvarModoUsuario)
            Assert.Equal(82, mLForm.cmbTypeShip.Items.Count)
            Assert.Equal(0, mLForm.cmbExt_Func2.SelectedIndex)

            ' el enlace de refresco mantiene el puerto elegido
            mLForm.lnkRefrescarCOM.GetType().GetMethod("OnLinkClicked", BindingFlags.NonPublic Or BindingFlags.Instance).
                Invoke(mLForm.lnkRefrescarCOM, {New LinkLabelLinkClickedEventArgs(mLForm.lnkRefrescarCOM.Links(0))})
            ' OnLinkClicked is protected, so it is invoked above by reflection to raise
            ' LinkClicked as a click would. The list is rebuilt and the chosen port stays
            ' selected.
            Assert.Equal(Cable.PUERTO_PROGRAMA, mLForm.cmbListaPuertos.SelectedItem)

            mLForm.cmbTypeShip.SelectedIndex = 12
            ' The tooltip follows the selected ship type: index 12 shows "30 - Fishing".
            Assert.Equal("30 - Fishing", mLForm.ToolTip1.GetToolTip(mLForm.cmbTypeShip))
        End Using
    End Sub

    <Fact>
    Public Sub BarraTitulo_MinimizaMaximizaYCierra()
        Dim mLForm As New Form1
        mLForm.Show()

        ' arrastrar la ventana no falla sin user32
        GetType(Control).GetMethod("OnMouseDown", BindingFlags.NonPublic Or BindingFlags.Instance).
            Invoke(mLForm.pnlTitulo, {New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0)})

        ' Mono no sigue el estado maximizado de una ventana sin borde: se comprueba su tamano
        mLForm.btnMaximizar.PerformClick()
        ' Esperar pumps messages until the window fills the primary screen, giving up after five
        ' seconds.
        Assert.True(Esperar(Function() mLForm.Bounds = Screen.PrimaryScreen.Bounds))
        mLForm.btnMinimizar.PerformClick()
        Assert.True(Esperar(Function() mLForm.WindowState = FormWindowState.Minimized))
        mLForm.btnCerrar.PerformClick()
        Assert.True(mLForm.IsDisposed)
    End Sub

    <Fact>
    Public Sub Nombre_QuitaLosCaracteresQueASCIINoLleva()
        Using mLForm As New Form1
            mLForm.Show()
            mLForm.txtName.Text = "Año Ñ 1"
            ' Both Ñ and ñ are dropped and the spaces are kept, so the space before and the space
            ' after Ñ become two spaces in a row.
            Assert.Equal("Ao  1", mLForm.txtName.Text)
        End Using
    End Sub

    <Fact>
    Public Sub CamposDecimales_CambianElSeparadorEquivocado()
        Using mLForm As New Form1
            mLForm.Show()
            ' The form is activated and the field focused so that SendKeys types into
            ' nudPowerBatON.
            mLForm.Activate()
            mLForm.nudPowerBatON.Select()
            ' Ctrl+A selects the current text, then "12", the wrong separator and "5" are typed.
            ' TAB leaves the field so the text is parsed into Value.
            SendKeys.SendWait("^a12" & mLForm.mvarSimboloDecimalMalo & "5{TAB}")
            ' DoEvents processes the queued key messages before the value is checked.
            Application.DoEvents()
            Assert.Equal(12.5D, mLForm.nudPowerBatON.Value)
        End Using
    End Sub

End Class
