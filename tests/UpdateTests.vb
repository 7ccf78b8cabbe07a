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
        Dim psi As New ProcessStartInfo("mono", """" & Probe & """ " & Mode)
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.EnvironmentVariables("http_proxy") = "http://127.0.0.1:" & mPort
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
End Class
