' Stand-in for the DVD changer, a device that is not rebuilt here: the program that serves it.
Imports System.Runtime.InteropServices

Module Program

    ''' <summary>
    ''' dotnet run --project stubs/Sony777ESPlayer -- PORT: serves port PORT in the current folder
    ''' until the process is stopped (SIGINT or SIGTERM), then ends the socat it started.
    ''' </summary>
    Sub Main(ByVal args As String())
        Dim objPlayer As New Player()
        Dim evtStop As New Threading.ManualResetEvent(False)
        Dim subStop As Action(Of PosixSignalContext) = Sub(objContext)
                                                           objContext.Cancel = True
                                                           evtStop.Set()
                                                       End Sub

        objPlayer.Start(CInt(args(0)))
        Console.WriteLine("Serving COM" & args(0) & " until stopped")
        Using regInterrupt = PosixSignalRegistration.Create(PosixSignal.SIGINT, subStop), regTerminate = PosixSignalRegistration.Create(PosixSignal.SIGTERM, subStop)
            evtStop.WaitOne()
        End Using
        objPlayer.Stop()
    End Sub

End Module
