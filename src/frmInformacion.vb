'Ventana "Acerca de": titulo y version del programa
Public Class frmInformacion
    Inherits System.Windows.Forms.Form

    Friend WithEvents lblInformacion As Label
    Friend WithEvents btnAceptar As Button

    Public Sub New()
        ' The label shows the assembly title and its version on two lines. Both values come from
        ' the assembly's own attributes, so they change with each build.
        lblInformacion = New Label With {.Name = "lblInformacion", .Location = New Point(12, 12), .Size = New Size(300, 40),
                                         .Text = My.Application.Info.Title & vbCrLf & "Version " & My.Application.Info.Version.ToString}
        ' Closing is left to DialogResult: when the form is shown with ShowDialog, clicking this
        ' button returns OK and hides the dialog, with no Click handler needed.
        btnAceptar = New Button With {.Name = "btnAceptar", .Text = "OK", .Location = New Point(237, 60), .DialogResult = DialogResult.OK}
        Controls.AddRange({lblInformacion, btnAceptar})
        ' Enter triggers OK.
        AcceptButton = btnAceptar
        ClientSize = New Size(324, 95)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ' CenterParent takes effect when the form is opened with ShowDialog over an owner.
        StartPosition = FormStartPosition.CenterParent
        Text = "About"
    End Sub

End Class
