' A borderless Windows Forms window for setting up a device over a serial port. On load it picks
' the working mode from the command line, selects the last saved port, prepares the controls and
' shows the title and version. The title bar panel's buttons close, minimize and toggle maximize
' the window, and pressing the mouse on that panel drags it through two user32 calls. Public
' fields keep state that other parts of the class share: received serial bytes, connection and
' reading flags, the user mode and the decimal separators. Constants name the result codes of a
' synchronization reply.
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Form1
    Inherits System.Windows.Forms.Form
    Private components As System.ComponentModel.IContainer

    'Recursos
    Public mvarProcesoConexionError As Boolean
    Public mvarDatosRecibidosCOM() As Byte
    Public mvarActivoDataReceived As Boolean
    'Modo de trabajo: MSM con el argumento de arranque MSM
    Public mvarModoUsuario As MODO_USUARIO = MODO_USUARIO.USUARIO
    Public mvarBalizaLeida As Boolean
    'Separador decimal de la cultura actual, y el otro de "." y ","
    Public mvarSimboloDecimalBueno As Char = Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
    ''' <summary>
    ''' The separator opposite to the culture's: with "," as the culture separator this holds ".";
    ''' with "." it holds ","; with any other separator it also holds ".", because only "." is
    ''' tested.
    ''' </summary>
    Public mvarSimboloDecimalMalo As Char = If(mvarSimboloDecimalBueno = ".", ",", ".")
    'Nombres de las alarmas del log por codigo (0-4 llevan tension)
    Public mvarListaAlarmas() As String = {"Battery alarm ON", "Battery alarm OFF", "Solar panel security OFF", "Solar panel security ON",
                                           "Power on", "Extension 1", "Extension 2", "Extension 3", "GPS"}


    Friend WithEvents cmbListaPuertos As ComboBox
    Friend WithEvents Panel1 As Panel
    Friend WithEvents Label21 As Label
    ''' <summary>
    ''' Declared WithEvents so that its serial events can be handled by Handles clauses in the
    ''' class.
    ''' </summary>
    Friend WithEvents comActivo As IO.Ports.SerialPort
    Friend WithEvents lblIntento As Label
    Friend WithEvents pnlFormOut As Panel
    Friend WithEvents pnlFormIn As Panel
    Friend WithEvents nudClsB_ComState As NumericUpDown
    Friend WithEvents Label33 As Label
    Friend WithEvents nudClsB_ComStateSelFlag As NumericUpDown
    Friend WithEvents Label32 As Label
    Friend WithEvents nudClsB_RaimFlag As NumericUpDown
    Friend WithEvents nudClsB_AsignedModeFlag As NumericUpDown
    Friend WithEvents Label30 As Label
    Friend WithEvents Label31 As Label
    Friend WithEvents nudClsB_Msg22Flag As NumericUpDown
    Friend WithEvents nudClsB_BandFlag As NumericUpDown
    Friend WithEvents nudClsB_DSCFlag As NumericUpDown
    Friend WithEvents nudClsB_DisplayFlag As NumericUpDown
    Friend WithEvents Label29 As Label
    Friend WithEvents Label27 As Label
    Friend WithEvents Label23 As Label
    Friend WithEvents Label22 As Label
    Friend WithEvents Label14 As Label
    Friend WithEvents nudClsB_CSUnit As NumericUpDown
    Friend WithEvents Label34 As Label
    Friend WithEvents nudPowerPanelON As NumericUpDown
    Friend WithEvents nudPowerPanelOFF As NumericUpDown
    Friend WithEvents nudPowerBatON As NumericUpDown
    Friend WithEvents Label36 As Label
    Friend WithEvents Label37 As Label
    Friend WithEvents nudPowerBatOFF As NumericUpDown
    Friend WithEvents Label38 As Label
    Friend WithEvents Label55 As Label
    Friend WithEvents nudGPS_MinUpdateDate As NumericUpDown
    Friend WithEvents Label54 As Label
    Friend WithEvents nudGPS_MinCalidad As NumericUpDown
    Friend WithEvents Label53 As Label
    Friend WithEvents nudGPS_MinSat As NumericUpDown
    Friend WithEvents Label52 As Label
    Friend WithEvents Label51 As Label
    Friend WithEvents Label50 As Label
    Friend WithEvents nudExt_Temp3 As NumericUpDown
    Friend WithEvents cmbExt_State3 As ComboBox
    Friend WithEvents cmbExt_Func3 As ComboBox
    Friend WithEvents Label48 As Label
    Friend WithEvents Label49 As Label
    Friend WithEvents nudExt_Temp2 As NumericUpDown
    Friend WithEvents cmbExt_State2 As ComboBox
    Friend WithEvents cmbExt_Func2 As ComboBox
    Friend WithEvents Label46 As Label
    Friend WithEvents Label47 As Label
    Friend WithEvents nudExt_Temp1 As NumericUpDown
    Friend WithEvents cmbExt_State1 As ComboBox
    Friend WithEvents cmbExt_Func1 As ComboBox
    Friend WithEvents Label43 As Label
    Friend WithEvents Label44 As Label
    Friend WithEvents Label45 As Label
    Friend WithEvents Label42 As Label
    Friend WithEvents Label41 As Label
    Friend WithEvents Label40 As Label
    Friend WithEvents lblInfoModoTest As Label
    Friend WithEvents Label71 As Label
    Friend WithEvents Panel13 As Panel
    Friend WithEvents Panel14 As Panel
    Friend WithEvents Panel11 As Panel
    Friend WithEvents Panel12 As Panel
    Friend WithEvents Label70 As Label
    Friend WithEvents Panel3 As Panel
    Friend WithEvents Panel4 As Panel
    Friend WithEvents Label69 As Label
    Friend WithEvents Panel15 As Panel
    Friend WithEvents Panel16 As Panel
    Friend WithEvents Panel17 As Panel
    Friend WithEvents Panel18 As Panel
    Friend WithEvents Panel9 As Panel
    Friend WithEvents Panel10 As Panel

#Disable Warning IDE1006 ' Estilos de nombres
    Friend WithEvents Panel5 As Panel
#Enable Warning IDE1006 ' Estilos de nombres
    Friend WithEvents Panel6 As Panel
    Friend WithEvents pnlLimite As Panel
    Friend WithEvents btnBorrarMemo As Button
    Friend WithEvents Label35 As Label
    Friend WithEvents btnBorrarLog As Button
    Friend WithEvents btnReadLog As Button
    Friend WithEvents lblNsDestellador As Label
    Friend WithEvents lblPorcentaje As Label
    Friend WithEvents txtMMSI As TextBox
    Friend WithEvents Label39 As Label

    Public Const POS_RESULTADO As Integer = 10
    'Se utilizan para saber el resultado de la sincronización
    Public Const RESPUESTA_ERROR As Integer = &H0
    Public Const RESPUESTA_OK As Integer = &H1
    Public Const RESPUESTA_OCUPADA As Integer = &H2
    Private mvarIndiceLog As Integer
    Private mvarLecturaLog() As Byte

    Private Declare Sub ReleaseCapture Lib "user32.DLL" ()
    ''' <summary>
    ''' Declared as a Sub, so the return value of SendMessage is dropped; the window handle is
    ''' passed as IntPtr and the other arguments as 32-bit integers.
    ''' </summary>
    Private Declare Sub SendMessage Lib "user32.DLL" (ByVal hWnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer)

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Any exception in these steps skips the rest, so the title and version labels can stay
        ' empty, and the message is shown in a critical box instead of closing the program.
        Try
            'modo MSM con el argumento de arranque MSM
            If My.Application.CommandLineArgs.Contains("MSM") Then
                mvarModoUsuario = MODO_USUARIO.MSM
            End If

            'puertos del equipo y el ultimo elegido
            RellenarComboComs()
            ' The saved port is selected only if the list holds it; a port that is no longer
            ' present leaves the combo's selection unchanged.
            If cmbListaPuertos.Items.Contains(My.Settings.PuertoConexion) Then
                cmbListaPuertos.SelectedItem = My.Settings.PuertoConexion
            End If

            Inicializar_Controles()

            lblTitulo.Text = My.Application.Info.Title
            lblVersion.Text = "Version " & My.Application.Info.Version.ToString
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    'Barra de titulo --------------------
    Private Sub BtnCerrar_Click(sender As Object, e As EventArgs) Handles btnCerrar.Click
        Me.Close()
    End Sub

    Private Sub BtnMinimizar_Click(sender As Object, e As EventArgs) Handles btnMinimizar.Click
        Me.WindowState = FormWindowState.Minimized
    End Sub

    Private Sub BtnMaximizar_Click(sender As Object, e As EventArgs) Handles btnMaximizar.Click
        ' Each click toggles between the two states; a minimized window counts as not maximized,
        ' so a click maximizes it.
        If Me.WindowState = FormWindowState.Maximized Then
            Me.WindowState = FormWindowState.Normal
        Else
            Me.WindowState = FormWindowState.Maximized
        End If
    End Sub

    'Arrastra la ventana sin borde (user32 solo existe en Windows)
    Private Sub PnlTitulo_MouseDown(sender As Object, e As MouseEventArgs) Handles pnlTitulo.MouseDown
        ' On platforms without user32 the calls throw, and the empty handler swallows the error,
        ' so the window just does not move.
        Try
            ' Releasing the mouse capture first lets the system take over the button press for the
            ' move loop.
            ReleaseCapture()
            ' WM_SYSCOMMAND (&H112) with SC_MOVE plus the caption hit code (&HF012) makes Windows
            ' move the window as if its caption were dragged; it returns only when the button is
            ' released.
            SendMessage(Me.Handle, &H112, &HF012, 0)
        Catch ex As Exception
        End Try
    End Sub

    'La lista es mas estrecha que los nombres: el tipo elegido se ve entero en el ToolTip
    Private Sub CmbTypeShip_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbTypeShip.SelectedIndexChanged
        Try
            ' Runs on each change of selection, so the tooltip always shows the full name of the
            ' current type; an error here is ignored and the old tooltip remains.
            ToolTip1.SetToolTip(cmbTypeShip, cmbTypeShip.Text)
        Catch ex As Exception
        End Try
    End Sub
End Class
