Imports System.Diagnostics
Imports System.IO

' Cable serie virtual con socat: el extremo del programa es /dev/ttyUSB-COM1.
Public Class Cable
    Implements IDisposable

    Public Const PUERTO_PROGRAMA As String = "/dev/ttyUSB-COM1"
    ''' <summary>
    ''' A fresh Guid gives each Cable its own link path for the beacon end. The program end is a
    ''' fixed constant, so only one cable can exist at a time.
    ''' </summary>
    Public ReadOnly PuertoBaliza As String = Path.Combine(Path.GetTempPath(), "baliza-" & Guid.NewGuid().ToString("N") & ".pty")
    Private ReadOnly mvarSocat As Process

    Public Sub New()
        ' socat pairs two raw pseudo-terminals with echo off and exposes them as the two symlinks.
        ' Bytes written to one end are read at the other.
        mvarSocat = Process.Start("socat", $"pty,raw,echo=0,link={PUERTO_PROGRAMA} pty,raw,echo=0,link={PuertoBaliza}")
        Dim mLFin As DateTime = Now.AddSeconds(5)
        ' Polls every 20 ms, for at most five seconds, until both symlinks exist.
        Do Until (File.Exists(PUERTO_PROGRAMA) AndAlso File.Exists(PuertoBaliza)) OrElse Now > mLFin
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        'con TERM socat quita los enlaces
        Process.Start("kill", mvarSocat.Id.ToString()).WaitForExit()
        mvarSocat.WaitForExit()
    End Sub

End Class
