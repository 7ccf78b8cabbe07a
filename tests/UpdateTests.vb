''' <summary>
''' The new-version check and the self-update against the update site stand-in, reached as the proxy.
''' Each runs in a copy of this exe made in a new folder (UpdateProbe), so that the running program
''' and its version are that copy's, and no file that the test did not make is replaced.
''' </summary>
Public Class UpdateTests
    Implements IDisposable

    Private ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "esm2-update-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly Probe As String = IO.Path.Combine(Folder, "ESM2.Tests.exe")
    Private ReadOnly Served As String = IO.Path.Combine(Folder, "served.exe")
    Private mServer As UpdateServer.UpdateServer
    Private mPort As Integer

    Public Sub New()
        IO.Directory.CreateDirectory(Folder)
        For Each name As String In {"ESM2.Tests.exe", "SignalMeter.exe", "System.Speech.dll", "xunit.core.dll", "xunit.abstractions.dll"}
            IO.File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name), IO.Path.Combine(Folder, name))
        Next
        IO.File.WriteAllBytes(Served, Text.Encoding.ASCII.GetBytes("the new version's bytes"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If mServer IsNot Nothing Then mServer.Stop()
        IO.Directory.Delete(Folder, True)
    End Sub

    ''' <summary>Serves the given version and runs the probe copy; returns what it printed.</summary>
    Private Function RunProbe(ByVal Version As String, ByVal Mode As String) As String
        If mServer IsNot Nothing Then mServer.Stop()
        mPort = FreePort()
        mServer = New UpdateServer.UpdateServer(Version, Served)
        mServer.Start(mPort)
        Return RunProbeOn(mPort, Mode)
    End Function

    ''' <summary>Runs the probe copy with the site on the given port as its proxy; returns what it printed.</summary>
    Private Function RunProbeOn(ByVal Port As Integer, ByVal Mode As String) As String
        Dim psi As New ProcessStartInfo("mono", """" & Probe & """ " & Mode)
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.EnvironmentVariables("http_proxy") = "http://127.0.0.1:" & Port
        Using p As Process = Process.Start(psi)
            Dim output As String = p.StandardOutput.ReadToEndAsync().Result
            If Not p.WaitForExit(60000) Then p.Kill()
            Return output
        End Using
    End Function

    <Fact>
    Public Sub CheckFindsOnlyANewerVersion()
        ' The probe's own version, as Application.ProductVersion gives it, is 1.0.0.
        Assert.Equal("1.0.0", FileVersionInfo.GetVersionInfo(Probe).ProductVersion)
        Assert.Equal("True", RunProbe("1.0.1", "check"))
        Assert.Equal("False", RunProbe("1.0.0", "check"))
        Assert.Equal("False", RunProbe("0.9.9", "check"))
    End Sub

    <Fact>
    Public Sub UpdateReplacesTheExeAndKeepsTheOldOneAsBak()
        Dim old As Byte() = IO.File.ReadAllBytes(Probe)
        Assert.Equal("True", RunProbe("1.0.1", "update"))
        Assert.Equal(IO.File.ReadAllBytes(Served), IO.File.ReadAllBytes(Probe))
        Assert.Equal(old, IO.File.ReadAllBytes(Probe & ".bak"))
    End Sub

    ''' <summary>
    ''' Runs the probe copy against a site that answers its one request with the given header line
    ''' and body, then closes the connection; returns what the probe printed.
    ''' </summary>
    Private Function RunProbeAnswered(ByVal Header As String, ByVal Body As Byte(), ByVal Mode As String) As String
        Dim site As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        site.Start()
        Threading.Tasks.Task.Run(
            Sub()
                Using client As Net.Sockets.TcpClient = site.AcceptTcpClient(), stream As Net.Sockets.NetworkStream = client.GetStream()
                    Dim reader As New IO.StreamReader(stream, Text.Encoding.ASCII)
                    Do While reader.ReadLine() <> ""
                    Loop
                    Dim head As Byte() = Text.Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & Header & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                    stream.Write(head, 0, head.Length)
                    stream.Write(Body, 0, Body.Length)
                End Using
            End Sub)
        Try
            Return RunProbeOn(CType(site.LocalEndpoint, Net.IPEndPoint).Port, Mode)
        Finally
            site.Stop()
        End Try
    End Function

    <Fact>
    Public Sub UpdateTakesAVersionSentInChunksButNoneCutShort()
        Dim old As Byte() = IO.File.ReadAllBytes(Probe)
        Dim body As Byte() = IO.File.ReadAllBytes(Served)
        Assert.Equal("False", RunProbeAnswered("Content-Length: " & body.Length + 10, body, "update"))
        Assert.Equal(old, IO.File.ReadAllBytes(Probe))

        Dim chunked As Byte() = Text.Encoding.ASCII.GetBytes(body.Length.ToString("x") & vbCrLf).Concat(body).Concat(Text.Encoding.ASCII.GetBytes(vbCrLf & "0" & vbCrLf & vbCrLf)).ToArray()
        Assert.Equal("True", RunProbeAnswered("Transfer-Encoding: chunked", chunked, "update"))
        Assert.Equal(body, IO.File.ReadAllBytes(Probe))
    End Sub
End Class
