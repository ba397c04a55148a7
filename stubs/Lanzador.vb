' STAND-IN for what Mono's SerialPort lacks: Mono never raises SerialPort.DataReceived, the
' program's only way to receive. This launcher runs the program's own entry point and, on another
' thread, raises DataReceived for every open port of its open windows whenever bytes wait.
' "Stubs.exe [MSM]" starts the program; "Stubs.exe baliza IMAGE PORT" runs the beacon stand-in.
Imports System.IO.Ports
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms

Public Module Lanzador

    Private mvarIniciada As Boolean

    Public Sub Main(ByVal Args As String())
        If Args.Length = 3 AndAlso Args(0) = "baliza" Then
            Using mLBaliza As New Baliza(Args(1), Args(2))
                mLBaliza.Atender()
            End Using
            Return
        End If

        'el programa en su propio dominio, para que sea el ensamblado de entrada
        Dim mLPrograma As String = GetType(SolvoVia.Form1).Assembly.Location
        Dim mLDominio As AppDomain = AppDomain.CreateDomain("SolvoVia", Nothing,
                                                            New AppDomainSetup With {.ApplicationBase = IO.Path.GetDirectoryName(mLPrograma)})
        mLDominio.DoCallBack(AddressOf IniciarVigilancia)
        mLDominio.ExecuteAssembly(mLPrograma, Args)
    End Sub

    'Una sola vigilancia por dominio
    Public Sub IniciarVigilancia()
        If mvarIniciada Then Return
        mvarIniciada = True
        Dim mLHilo As New Thread(AddressOf Vigilar) With {.IsBackground = True}
        mLHilo.Start()
    End Sub

    Private Sub Vigilar()
        Dim mLLanzar As MethodInfo = GetType(SerialPort).GetMethod("OnDataReceived", BindingFlags.NonPublic Or BindingFlags.Instance,
                                                                   Nothing, {GetType(SerialDataReceivedEventArgs)}, Nothing)
        Dim mLArgs As Object = Activator.CreateInstance(GetType(SerialDataReceivedEventArgs), BindingFlags.NonPublic Or BindingFlags.Instance,
                                                        Nothing, {SerialData.Chars}, Nothing)
        Do
            Try
                For Each mLForm As Form In Application.OpenForms.Cast(Of Form).ToArray()
                    For Each mLCampo As FieldInfo In mLForm.GetType().GetFields(BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance)
                        Dim mLPuerto As SerialPort = TryCast(mLCampo.GetValue(mLForm), SerialPort)
                        If mLPuerto IsNot Nothing AndAlso mLPuerto.IsOpen AndAlso mLPuerto.BytesToRead > 0 Then
                            mLLanzar.Invoke(mLPuerto, {mLArgs})
                        End If
                    Next
                Next
            Catch ex As Exception
                'la ventana o el puerto cambian mientras se miran: se vuelve a mirar
            End Try
            Thread.Sleep(5)
        Loop
    End Sub

End Module
