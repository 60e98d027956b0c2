''' <summary>
''' Starts the NAIPS stand-in on a free loopback port, runs the built program against it as the README
''' starts it, and stops the stand-ins after the tests.
''' </summary>
Public Class NaipsStandIn
    Implements IDisposable

    Public ReadOnly Folder As String = Path.GetDirectoryName(GetType(NaipsStandIn).Assembly.Location)
    Private ReadOnly Servers As New List(Of Process)
    Public ReadOnly Url As String

    Public Sub New()
        Url = Start()
    End Sub

    ''' <summary>Starts a stand-in (with the given area file, if any) and gives its URL, ending in /naips/.</summary>
    Public Function Start(ParamArray arguments As String()) As String
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        Dim server As Process = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(Folder, "NaipsServer.exe") & """ " & port & " " & String.Join(" ", arguments)) With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        Servers.Add(server)
        server.StandardOutput.ReadLine()
        Return "http://127.0.0.1:" & port & "/naips/"
    End Function

    ''' <summary>Runs the program with these arguments in a new folder; gives that folder.</summary>
    Public Function Run(ParamArray arguments As String()) As String
        Dim work As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(work)
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(Folder, "WindowsApplication1.exe") & """ " & String.Join(" ", arguments.Select(Function(a) """" & a & """"))) With {
            .UseShellExecute = False, .WorkingDirectory = work}
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        start.EnvironmentVariables("MONO_BROWSER_ENGINE") = "webkit"
        Using program As Process = Process.Start(start)
            If Not program.WaitForExit(60000) Then program.Kill()
            Assert.True(program.HasExited And program.ExitCode = 0, "The program did not end by itself.")
        End Using
        Return Path.Combine(work, "OUT")
    End Function

    ''' <summary>Runs the program with its /S arguments and gives the last line of its log.</summary>
    Public Function LastLogLine(ByVal user As String, ByVal password As String, ByVal logonUrl As String, ByVal briefingUrl As String, Optional ByVal seventh As String = "/S") As String
        Return File.ReadAllLines(Path.Combine(Run("OUT", user, password, "", logonUrl, briefingUrl, seventh), "AustraliaWx.log")).Last()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each server As Process In Servers
            If Not server.HasExited Then server.Kill()
        Next
    End Sub

End Class
