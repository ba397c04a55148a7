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
