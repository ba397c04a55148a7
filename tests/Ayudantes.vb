' Esperas y respuestas a los dialogos, como lo haria un usuario.
Public Module Ayudantes

    'Atiende los mensajes del formulario hasta que se cumple la condicion (o pasan los segundos)
    Public Function Esperar(Condicion As Func(Of Boolean), Optional Segundos As Integer = 5) As Boolean
        Dim mLFin As DateTime = Now.AddSeconds(Segundos)
        Do Until Condicion()
            If Now > mLFin Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
        Return True
    End Function

End Module

' Contesta los mensajes y los dialogos de fichero de Mono mientras estan abiertos: OK, o
' RespuestaSiNo a las preguntas; los dialogos de fichero toman la siguiente ruta (Nothing = Cancel).
Public Class Dialogos
    Implements IDisposable

    Public ReadOnly Mensajes As New List(Of String)
    Public ReadOnly Ficheros As New Queue(Of String)
    Public RespuestaSiNo As DialogResult = DialogResult.Yes
    Private ReadOnly mvarAtendidos As New HashSet(Of Form)
    Private WithEvents mvarReloj As New Timer With {.Interval = 50, .Enabled = True}

    Private Shared Function Campo(Objeto As Object, Nombre As String) As Object
        Dim mLTipo As Type = Objeto.GetType()
        Do Until mLTipo.GetField(Nombre, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance) IsNot Nothing
            mLTipo = mLTipo.BaseType
        Loop
        Return mLTipo.GetField(Nombre, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Objeto)
    End Function

    Private Sub Contestar(sender As Object, e As EventArgs) Handles mvarReloj.Tick
        For Each mLForm As Form In Application.OpenForms.Cast(Of Form).ToArray()
            If Not mLForm.Visible OrElse Not mvarAtendidos.Add(mLForm) Then Continue For
            If mLForm.GetType().Name = "MessageBoxForm" Then
                Dim mLTexto As String = Campo(mLForm, "msgbox_text")
                Mensajes.Add(mLTexto)
                mLForm.DialogResult = If(mLTexto.EndsWith("?"), RespuestaSiNo, DialogResult.OK)
            ElseIf mLForm.GetType().Name = "DialogForm" Then
                Dim mLRuta As String = Ficheros.Dequeue()
                If mLRuta Is Nothing Then
                    mLForm.DialogResult = DialogResult.Cancel
                Else
                    CType(Campo(Campo(mLForm, "owner"), "fileNameComboBox"), ComboBox).Text = mLRuta
                    CType(Campo(Campo(mLForm, "owner"), "openSaveButton"), Button).PerformClick()
                End If
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mvarReloj.Dispose()
    End Sub

End Class
