''' <summary>Runs stubs/servo/servo_sim.py on its own link path for one test.</summary>
Public Class Simulator
    Implements IDisposable

    ''' <summary>
    ''' Shared across instances and raised before each use, so the first simulator gets
    ''' /dev/ttyUSB91, the next 92, and so on; no two tests in one run share a path.
    ''' </summary>
    Private Shared NextNumber As Integer = 90
    Public ReadOnly Path As String
    Private ReadOnly Process As Process

    Public Sub New(ParamArray ServoIDs() As Integer)
        NextNumber += 1
        Path = "/dev/ttyUSB" & NextNumber
        Dim Folder = AppDomain.CurrentDomain.BaseDirectory
        ' Climbs parent folders from the test binaries until one contains the simulator script.
        Do Until IO.File.Exists(IO.Path.Combine(Folder, "stubs/servo/servo_sim.py"))
            Folder = IO.Path.GetDirectoryName(Folder.TrimEnd("/"c))
        Loop
        ' Builds the arguments as the quoted script path, the link path, then the IDs separated by
        ' spaces; for example Simulator(3, 12) passes "…/servo_sim.py" /dev/ttyUSB92 3 12.
        Process = Process.Start(New ProcessStartInfo("python3", String.Format("""{0}"" {1} {2}", IO.Path.Combine(Folder, "stubs/servo/servo_sim.py"), Path, String.Join(" ", ServoIDs))) With {.UseShellExecute = False})
        Dim Watch = Stopwatch.StartNew()
        ' Waits up to five seconds for the script to create the link path, checking every 10 ms.
        ' It returns even if the path never appears.
        Do Until IO.File.Exists(Path) OrElse Watch.ElapsedMilliseconds > 5000
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>
    ''' Name defaults to empty, so callers pass Sim.Path to aim the port at this simulator's link.
    ''' </summary>
    Public Shared Function Settings(Optional Name As String = "") As MelveLia.cPort.sPortSettings
        Return New MelveLia.cPort.sPortSettings With {.Name = Name, .Baud = 115200, .Parity = IO.Ports.Parity.None, .DataBits = 8, .StopBit = IO.Ports.StopBits.One,
                                                      .ReadTimeout = 100, .WriteTimeout = 500, .ReadBufferSize = 4096, .WriteBufferSize = 2048, .NewLine = vbCr, .DelayPreOpen = 10}
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Process.Kill()
        ' The process is waited on before the link path is checked and deleted if it is still
        ' there.
        Process.WaitForExit()
        If IO.File.Exists(Path) Then IO.File.Delete(Path)
    End Sub

End Class
