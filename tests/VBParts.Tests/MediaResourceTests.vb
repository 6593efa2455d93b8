Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Xunit
Imports ZalleRex

Public Class MediaResourceTests

    ''' <summary>
    ''' The test runs once with the true size declared and once with -1, so the download must finish
    ''' whether or not its length is known beforehand.
    ''' </summary>
    <Theory>
    <InlineData(1000)>
    <InlineData(-1)>
    Public Sub ARemoteSoundIsDownloadedWholeWithItsSizeKnownOrUnknown(ByVal declaredSize As Integer)
        Dim server As Process = Nothing
        ' StartServer fills server by reference and returns a base address ending in a slash,
        ' which the upload and manager paths below append to.
        Dim url As String = StartServer(server)
        Dim dir As String = LocalDirectoryManager.EnsureDirectory("Sounds_" & Path.GetRandomFileName())
        Try
            ' A 1000-byte sound, stored on the server as an upload.
            Dim sound As Byte() = Enumerable.Range(0, 1000).Select(Function(i) CByte(i Mod 251)).ToArray()
            File.WriteAllBytes(Path.Combine(dir, "upload.mp3"), sound)
            ' The id that the upload returns becomes both the resource name and the downloaded
            ' file's name in dir.
            Dim id As String = FileUploader.UploadFile(Path.Combine(dir, "upload.mp3"), url & "gps-mission/media/S1/mp3")

            ' The factory and the manager share dir, so the downloaded file lands where the
            ' assertions look.
            Dim sounds As New MediaResourceManager("SoundManager", New ManagedSoundFactory(dir), url, "gps-mission/media/")
            sounds.DeclareRemoteResource(id, declaredSize)
            ' DeclareRemoteResource returns before the download ends, so IsLoaded is polled for up
            ' to 10 seconds.
            Assert.True(SpinWait.SpinUntil(Function() sounds.GetMediaResourceWrapper(id).IsLoaded(), 10000), "the download did not end")
            Assert.True(File.Exists(Path.Combine(dir, id)), "the downloaded sound was deleted")
            Assert.Equal(sound, File.ReadAllBytes(Path.Combine(dir, id)))
        Finally
            ' WaitForExit lets the server process end fully before the test moves on.
            server.Kill()
            server.WaitForExit()
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub AJobThatThrowsDoesNotStopTheQueue()
        ' The queue runs jobs on a worker it starts itself, and the name is only a label here.
        Dim downloads As New JobQueue("test")
        Dim ran As New ManualResetEvent(False)
        ' The first job throws, and the assertion below fails if that exception ends the worker
        ' before the second job runs.
        downloads.EnqueueJob(New ActionJob(Sub() Throw New IOException("disk full")))
        downloads.EnqueueJob(New ActionJob(Sub() ran.Set()))
        Assert.True(ran.WaitOne(10000), "the job after the failing one did not run")

        ' A job queued once the worker has stopped gets a new worker.
        ran.Reset()
        ' The 200 ms pause is meant to let the idle worker finish before the next job is queued.
        Thread.Sleep(200)
        downloads.EnqueueJob(New ActionJob(Sub() ran.Set()))
        Assert.True(ran.WaitOne(10000), "a later job did not run")
    End Sub

    ''' <summary>
    ''' Wraps a delegate as an IJob, so a test can queue any code.
    ''' </summary>
    Private Class ActionJob
        Implements IJob

        Private ReadOnly action As Action

        Public Sub New(ByVal action As Action)
            Me.action = action
        End Sub

        Public Sub Execute() Implements IJob.Execute
            action()
        End Sub
    End Class

    ''' <summary>
    ''' Starts the game-server stand-in on a free loopback port and returns its address.
    ''' </summary>
    Private Shared Function StartServer(ByRef server As Process) As String
        ' Port 0 asks the operating system for a free loopback port, and the probe stops at once
        ' so the server process can bind that port.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        ' The server executable starts in the installation directory with the port as its only
        ' argument.
        server = Process.Start(New ProcessStartInfo("mono", "AWEServer.exe " & port) With {
            .WorkingDirectory = LocalDirectoryManager.InstallationDirectory, .UseShellExecute = False, .RedirectStandardOutput = True})
        ' The server counts as started once a TCP connection succeeds, and refused connections
        ' throw SocketException and are retried for up to 10 seconds.
        Assert.True(SpinWait.SpinUntil(Function()
                                           Try
                                               Call New TcpClient("127.0.0.1", port).Close()
                                               Return True
                                           Catch ex As SocketException
                                               Return False
                                           End Try
                                       End Function, 10000), "the server stand-in did not start")
        Return "http://127.0.0.1:" & port & "/"
    End Function

End Class
