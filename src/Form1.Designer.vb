Partial Class Form1
    Inherits System.Windows.Forms.Form

    Friend WithEvents Label As System.Windows.Forms.Label
    Friend WithEvents pnlControles As System.Windows.Forms.Panel
    Friend WithEvents pnlTitulo As System.Windows.Forms.Panel
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents btnCerrar As System.Windows.Forms.Button
    Friend WithEvents btnMaximizar As System.Windows.Forms.Button
    Friend WithEvents btnMinimizar As System.Windows.Forms.Button
    Friend WithEvents lblTitulo As System.Windows.Forms.Label
    Friend WithEvents pnl2Fondo As System.Windows.Forms.Panel
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents nudTimeStamp As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents tmrEnvio As System.Windows.Forms.Timer
    Friend WithEvents tmrTramasMin As System.Windows.Forms.Timer
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents tmrReconexion As System.Windows.Forms.Timer
    Friend WithEvents picLogoTELSAREX As System.Windows.Forms.PictureBox
    Friend WithEvents lblVersion As System.Windows.Forms.Label
    Friend WithEvents btnLeerDispositivo As System.Windows.Forms.Button
    Friend WithEvents btnEscribirDispositivo As System.Windows.Forms.Button
    Friend WithEvents btnLeerFichero As System.Windows.Forms.Button
    Friend WithEvents btnEscribirFichero As System.Windows.Forms.Button
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents nudCommStateFlag As System.Windows.Forms.NumericUpDown
    Friend WithEvents nudCommStateRadio As System.Windows.Forms.NumericUpDown
    Friend WithEvents nudRaimFlag As System.Windows.Forms.NumericUpDown
    Friend WithEvents nudAssignedModeFlag As System.Windows.Forms.NumericUpDown
    Friend WithEvents nudMsg22Flag As System.Windows.Forms.NumericUpDown
    Friend WithEvents nudBandFlag As System.Windows.Forms.NumericUpDown
    Friend WithEvents nudDscFlag As System.Windows.Forms.NumericUpDown
    Friend WithEvents nudDisplayFlag As System.Windows.Forms.NumericUpDown
    Friend WithEvents nudCsUnit As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents txtName As System.Windows.Forms.TextBox
    Friend WithEvents nudDTE As System.Windows.Forms.NumericUpDown
    Friend WithEvents nudDimStarboard As System.Windows.Forms.NumericUpDown
    Friend WithEvents nudDimPort As System.Windows.Forms.NumericUpDown
    Friend WithEvents nudDimStern As System.Windows.Forms.NumericUpDown
    Friend WithEvents nudDimBow As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents cmbTypeShip As System.Windows.Forms.ComboBox
    Friend WithEvents txtCallSign As System.Windows.Forms.TextBox
    Friend WithEvents txtVendorID As System.Windows.Forms.TextBox
    Friend WithEvents nudSerialNumber As System.Windows.Forms.NumericUpDown
    Friend WithEvents nudUnitModelCode As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label24 As System.Windows.Forms.Label
    Friend WithEvents Label25 As System.Windows.Forms.Label
    Friend WithEvents Label26 As System.Windows.Forms.Label
    Friend WithEvents Label28 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents pnlCOM As System.Windows.Forms.Panel
    Friend WithEvents lnkRefrescarCOM As System.Windows.Forms.LinkLabel

    'Limpieza de los componentes del formulario
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Crea y coloca los controles que usa el codigo; sin imagenes
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.comActivo = New System.IO.Ports.SerialPort(Me.components)

        'Barra de titulo
        Me.pnlTitulo = New Panel With {.Name = "pnlTitulo", .Dock = DockStyle.Top, .Size = New Size(1000, 32), .BackColor = Color.FromArgb(0, 51, 102)}
        Me.lblTitulo = New Label With {.Name = "lblTitulo", .Location = New Point(10, 7), .AutoSize = True, .ForeColor = Color.White,
                                       .Font = New Font(Me.Font, FontStyle.Bold)}
        Me.btnMinimizar = New Button With {.Name = "btnMinimizar", .Text = "_", .Location = New Point(890, 3), .Size = New Size(34, 26)}
        Me.btnMaximizar = New Button With {.Name = "btnMaximizar", .Text = "[ ]", .Location = New Point(926, 3), .Size = New Size(34, 26)}
        Me.btnCerrar = New Button With {.Name = "btnCerrar", .Text = "X", .Location = New Point(962, 3), .Size = New Size(34, 26)}
        For Each mLBoton As Button In {btnMinimizar, btnMaximizar, btnCerrar}
            mLBoton.Anchor = AnchorStyles.Top Or AnchorStyles.Right
            mLBoton.FlatStyle = FlatStyle.Flat
            mLBoton.ForeColor = Color.White
        Next
        Me.pnlTitulo.Controls.AddRange({lblTitulo, btnMinimizar, btnMaximizar, btnCerrar})

        'Puerto serie
        Me.pnlCOM = New Panel With {.Name = "pnlCOM", .Location = New Point(10, 40), .Size = New Size(980, 40), .BorderStyle = BorderStyle.FixedSingle}
        Me.Label21 = New Label With {.Text = "Serial port:", .Location = New Point(10, 11), .AutoSize = True}
        Me.cmbListaPuertos = New ComboBox With {.Name = "cmbListaPuertos", .Location = New Point(95, 8), .Size = New Size(200, 22),
                                                .DropDownStyle = ComboBoxStyle.DropDownList}
        Me.lnkRefrescarCOM = New LinkLabel With {.Name = "lnkRefrescarCOM", .Text = "Refresh", .Location = New Point(305, 11), .AutoSize = True}
        Me.lblIntento = New Label With {.Name = "lblIntento", .Location = New Point(380, 11), .Size = New Size(110, 20), .Visible = False}
        Me.Label42 = New Label With {.Text = "Flasher:", .Location = New Point(500, 11), .AutoSize = True}
        Me.lblNsDestellador = New Label With {.Name = "lblNsDestellador", .Location = New Point(560, 11), .Size = New Size(200, 20)}
        Me.lblInfoModoTest = New Label With {.Name = "lblInfoModoTest", .Location = New Point(770, 11), .Size = New Size(200, 20)}
        Me.pnlCOM.Controls.AddRange({Label21, cmbListaPuertos, lnkRefrescarCOM, lblIntento, Label42, lblNsDestellador, lblInfoModoTest})

        'Campos de la configuracion
        Me.pnlControles = New Panel With {.Name = "pnlControles", .Location = New Point(10, 88), .Size = New Size(980, 470), .BorderStyle = BorderStyle.FixedSingle}
        Me.Label1 = Titulo_Grupo("Vessel", 10, 8)
        Me.Label2 = Titulo_Grupo("Extensions", 335, 8)
        Me.Label3 = Titulo_Grupo("Identification, power and GPS", 660, 8)
        Me.Label32 = Titulo_Grupo("Class B", 10, 345)

        Me.txtName = New TextBox With {.MaxLength = 20}
        Me.cmbTypeShip = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .DropDownWidth = 420}
        Me.nudDimBow = Campo_Numerico(511)
        Me.nudDimStern = Campo_Numerico(511)
        Me.nudDimPort = Campo_Numerico(63)
        Me.nudDimStarboard = Campo_Numerico(63)
        Me.txtCallSign = New TextBox With {.MaxLength = 7}
        Me.txtMMSI = New TextBox With {.MaxLength = 9}
        Me.Label4 = Colocar_Campo("Name", txtName, NameOf(txtName), 10, 38)
        Me.Label5 = Colocar_Campo("Type ship", cmbTypeShip, NameOf(cmbTypeShip), 10, 68)
        Me.Label6 = Colocar_Campo("Dimension to Bow (m)", nudDimBow, NameOf(nudDimBow), 10, 98)
        Me.Label7 = Colocar_Campo("Dimension to Stern (m)", nudDimStern, NameOf(nudDimStern), 10, 128)
        Me.Label8 = Colocar_Campo("Dimension to Port (m)", nudDimPort, NameOf(nudDimPort), 10, 158)
        Me.Label9 = Colocar_Campo("Dimension to Starboard (m)", nudDimStarboard, NameOf(nudDimStarboard), 10, 188)
        Me.Label10 = Colocar_Campo("Call sign", txtCallSign, NameOf(txtCallSign), 10, 218)
        Me.Label11 = Colocar_Campo("MMSI", txtMMSI, NameOf(txtMMSI), 10, 248)

        Me.cmbExt_Func1 = Lista_Extension(True)
        Me.cmbExt_State1 = Lista_Extension(False)
        Me.nudExt_Temp1 = Campo_Numerico(6553.5D, 1)
        Me.cmbExt_Func2 = Lista_Extension(True)
        Me.cmbExt_State2 = Lista_Extension(False)
        Me.nudExt_Temp2 = Campo_Numerico(6553.5D, 1)
        Me.cmbExt_Func3 = Lista_Extension(True)
        Me.cmbExt_State3 = Lista_Extension(False)
        Me.nudExt_Temp3 = Campo_Numerico(6553.5D, 1)
        Me.Label12 = Colocar_Campo("Functionality 1", cmbExt_Func1, NameOf(cmbExt_Func1), 335, 38)
        Me.Label13 = Colocar_Campo("State 1", cmbExt_State1, NameOf(cmbExt_State1), 335, 68)
        Me.Label14 = Colocar_Campo("Timing 1", nudExt_Temp1, NameOf(nudExt_Temp1), 335, 98)
        Me.Label15 = Colocar_Campo("Functionality 2", cmbExt_Func2, NameOf(cmbExt_Func2), 335, 128)
        Me.Label16 = Colocar_Campo("State 2", cmbExt_State2, NameOf(cmbExt_State2), 335, 158)
        Me.Label17 = Colocar_Campo("Timing 2", nudExt_Temp2, NameOf(nudExt_Temp2), 335, 188)
        Me.Label18 = Colocar_Campo("Functionality 3", cmbExt_Func3, NameOf(cmbExt_Func3), 335, 218)
        Me.Label19 = Colocar_Campo("State 3", cmbExt_State3, NameOf(cmbExt_State3), 335, 248)
        Me.Label20 = Colocar_Campo("Timing 3", nudExt_Temp3, NameOf(nudExt_Temp3), 335, 278)

        Me.txtVendorID = New TextBox With {.MaxLength = 3}
        Me.nudUnitModelCode = Campo_Numerico(15)
        Me.nudSerialNumber = Campo_Numerico(1048575)
        Me.nudPowerBatOFF = Campo_Numerico(30, 2)
        Me.nudPowerBatON = Campo_Numerico(30, 2)
        Me.nudPowerPanelOFF = Campo_Numerico(30, 2)
        Me.nudPowerPanelON = Campo_Numerico(30, 2)
        Me.nudGPS_MinSat = Campo_Numerico(12)
        Me.nudGPS_MinCalidad = Campo_Numerico(25.5D, 1)
        Me.nudGPS_MinUpdateDate = Campo_Numerico(255)
        Me.Label22 = Colocar_Campo("Vendor ID", txtVendorID, NameOf(txtVendorID), 660, 38)
        Me.Label23 = Colocar_Campo("Unit model code", nudUnitModelCode, NameOf(nudUnitModelCode), 660, 68)
        Me.Label24 = Colocar_Campo("Serial number", nudSerialNumber, NameOf(nudSerialNumber), 660, 98)
        Me.Label25 = Colocar_Campo("Battery alarm OFF (V)", nudPowerBatOFF, NameOf(nudPowerBatOFF), 660, 128)
        Me.Label26 = Colocar_Campo("Battery alarm ON (V)", nudPowerBatON, NameOf(nudPowerBatON), 660, 158)
        Me.Label27 = Colocar_Campo("Solar panel security OFF (V)", nudPowerPanelOFF, NameOf(nudPowerPanelOFF), 660, 188)
        Me.Label28 = Colocar_Campo("Solar panel security ON (V)", nudPowerPanelON, NameOf(nudPowerPanelON), 660, 218)
        Me.Label29 = Colocar_Campo("Minimum GPS satellites", nudGPS_MinSat, NameOf(nudGPS_MinSat), 660, 248)
        Me.Label30 = Colocar_Campo("Minimum GPS quality", nudGPS_MinCalidad, NameOf(nudGPS_MinCalidad), 660, 278)
        Me.Label31 = Colocar_Campo("Minutes to update date", nudGPS_MinUpdateDate, NameOf(nudGPS_MinUpdateDate), 660, 308)

        Me.nudClsB_ComState = Campo_Numerico(4294967295D)
        Me.nudClsB_CSUnit = Campo_Numerico(1)
        Me.nudClsB_DisplayFlag = Campo_Numerico(1)
        Me.nudClsB_DSCFlag = Campo_Numerico(1)
        Me.nudClsB_BandFlag = Campo_Numerico(1)
        Me.nudClsB_Msg22Flag = Campo_Numerico(1)
        Me.nudClsB_AsignedModeFlag = Campo_Numerico(1)
        Me.nudClsB_RaimFlag = Campo_Numerico(1)
        Me.nudClsB_ComStateSelFlag = Campo_Numerico(1)
        Me.Label33 = Colocar_Campo("Communication state", nudClsB_ComState, NameOf(nudClsB_ComState), 10, 375)
        Me.Label34 = Colocar_Campo("CS unit", nudClsB_CSUnit, NameOf(nudClsB_CSUnit), 10, 405)
        Me.Label35 = Colocar_Campo("Display flag", nudClsB_DisplayFlag, NameOf(nudClsB_DisplayFlag), 10, 435)
        Me.Label36 = Colocar_Campo("DSC flag", nudClsB_DSCFlag, NameOf(nudClsB_DSCFlag), 335, 375)
        Me.Label37 = Colocar_Campo("Band flag", nudClsB_BandFlag, NameOf(nudClsB_BandFlag), 335, 405)
        Me.Label38 = Colocar_Campo("Message 22 flag", nudClsB_Msg22Flag, NameOf(nudClsB_Msg22Flag), 335, 435)
        Me.Label39 = Colocar_Campo("Assigned mode flag", nudClsB_AsignedModeFlag, NameOf(nudClsB_AsignedModeFlag), 660, 375)
        Me.Label40 = Colocar_Campo("RAIM flag", nudClsB_RaimFlag, NameOf(nudClsB_RaimFlag), 660, 405)
        Me.Label41 = Colocar_Campo("Comm. state selector flag", nudClsB_ComStateSelFlag, NameOf(nudClsB_ComStateSelFlag), 660, 435)

        'Tipos de barco AIS: 0, 1 y del 20 al 99
        Dim mLGrupos() As String = {"Wing in ground (WIG)", "", "High speed craft (HSC)", "", "Passenger", "Cargo", "Tanker", "Other type"}
        Dim mLTipos30() As String = {"Fishing", "Towing", "Towing: length exceeds 200m or breadth exceeds 25m", "Dredging or underwater ops",
                                     "Diving ops", "Military ops", "Sailing", "Pleasure craft", "Reserved for future use", "Reserved for future use"}
        Dim mLTipos50() As String = {"Pilot vessel", "Search and rescue vessel", "Tug", "Port tender", "Anti-pollution equipment",
                                     "Law enforcement", "Spare - local vessel", "Spare - local vessel", "Medical transport",
                                     "Noncombatant ship according to RR Resolution No. 18"}
        Me.cmbTypeShip.Items.AddRange({"0 - Not available", "1 - Reserved for future use"})
        For mLTipo As Integer = 20 To 99
            Dim mLDecena As Integer = mLTipo \ 10
            Dim mLUnidad As Integer = mLTipo Mod 10
            Dim mLTexto As String = mLGrupos(mLDecena - 2)
            If mLDecena = 3 Then
                mLTexto = mLTipos30(mLUnidad)
            ElseIf mLDecena = 5 Then
                mLTexto = mLTipos50(mLUnidad)
            ElseIf mLUnidad = 0 Then
                mLTexto &= ", all ships of this type"
            ElseIf mLUnidad <= 4 Then
                mLTexto &= ", hazardous category " & Chr(64 + mLUnidad)
            ElseIf mLUnidad = 9 AndAlso mLDecena > 2 Then
                mLTexto &= ", no additional information"
            Else
                mLTexto &= ", reserved for future use"
            End If
            Me.cmbTypeShip.Items.Add(mLTipo & " - " & mLTexto)
        Next

        'Botones de acciones
        Me.btnLeerDispositivo = New Button With {.Name = "btnLeerDispositivo", .Text = "Read device"}
        Me.btnEscribirDispositivo = New Button With {.Name = "btnEscribirDispositivo", .Text = "Write device"}
        Me.btnLeerFichero = New Button With {.Name = "btnLeerFichero", .Text = "Load file"}
        Me.btnEscribirFichero = New Button With {.Name = "btnEscribirFichero", .Text = "Save file"}
        Me.btnBorrarMemo = New Button With {.Name = "btnBorrarMemo", .Text = "Clear memory"}
        Me.btnReadLog = New Button With {.Name = "btnReadLog", .Text = "Read log"}
        Me.btnBorrarLog = New Button With {.Name = "btnBorrarLog", .Text = "Delete log"}
        Dim mLX As Integer = 10
        For Each mLBoton As Button In {btnLeerDispositivo, btnEscribirDispositivo, btnLeerFichero, btnEscribirFichero, btnBorrarMemo, btnReadLog, btnBorrarLog}
            mLBoton.Location = New Point(mLX, 570)
            mLBoton.Size = New Size(130, 36)
            Me.Controls.Add(mLBoton)
            mLX += 140
        Next
        Me.lblPorcentaje = New Label With {.Name = "lblPorcentaje", .Location = New Point(10, 618), .Size = New Size(200, 20)}
        Me.lblVersion = New Label With {.Name = "lblVersion", .Location = New Point(790, 618), .Size = New Size(200, 20),
                                        .TextAlign = ContentAlignment.MiddleRight, .Cursor = Cursors.Hand}

        'Formulario sin borde
        Me.Name = "Form1"
        Me.FormBorderStyle = FormBorderStyle.None
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New Size(1000, 645)
        Me.Controls.AddRange({pnlTitulo, pnlCOM, pnlControles, lblPorcentaje, lblVersion})
    End Sub

    Private Function Titulo_Grupo(Texto As String, X As Integer, Y As Integer) As Label
        Titulo_Grupo = New Label With {.Text = Texto, .Location = New Point(X, Y), .AutoSize = True, .Font = New Font(Me.Font, FontStyle.Bold)}
        Me.pnlControles.Controls.Add(Titulo_Grupo)
    End Function

    Private Function Campo_Numerico(Maximo As Decimal, Optional Decimales As Integer = 0) As NumericUpDown
        Return New NumericUpDown With {.Maximum = Maximo, .DecimalPlaces = Decimales}
    End Function

    Private Function Lista_Extension(Funcionalidad As Boolean) As ComboBox
        Lista_Extension = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
        If Funcionalidad Then
            Lista_Extension.Items.AddRange({"0 - Disabled", "1 - Input", "2 - Output"})
        Else
            Lista_Extension.Items.AddRange({"0 - Off", "1 - On"})
        End If
    End Function

    'Coloca un campo con su rotulo en pnlControles
    Private Function Colocar_Campo(Texto As String, Ctrl As Control, Nombre As String, X As Integer, Y As Integer) As Label
        Colocar_Campo = New Label With {.Text = Texto, .Location = New Point(X, Y + 3), .Size = New Size(165, 20)}
        Ctrl.Name = Nombre
        Ctrl.Location = New Point(X + 170, Y)
        Ctrl.Size = New Size(130, 22)
        Me.pnlControles.Controls.AddRange({Colocar_Campo, Ctrl})
    End Function
End Class
