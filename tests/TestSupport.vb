Imports System.Collections.Concurrent
Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Waits, ports, the receiver stand-in and closing of main.vb's message boxes.</summary>
Friend Module TestSupport
    ''' <summary>Pumps the window messages until the condition holds or the time is up.</summary>
    Public Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 15) As Boolean
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Do Until condition()
            If sw.Elapsed.TotalSeconds > seconds Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Return True
    End Function

    Public Function FreePort() As Integer
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
        Return port
    End Function

    Public Function StartReceiver(ByVal Enigma As Integer, ByRef Port As Integer) As Receiver.Receiver
        Port = FreePort()
        Dim r As New Receiver.Receiver(Enigma, IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "receiver.txt"))
        r.Start(Port)
        Return r
    End Function

    Public Function NewBox(ByVal Enigma As Integer, ByVal Port As Integer) As Box
        Dim b As New Box
        b.Name = "Test"
        b.Host = "127.0.0.1"
        b.Port = Port
        b.Enigma = Enigma
        Return b
    End Function

    ''' <summary>Writes an executable shell script with the given body.</summary>
    Public Sub WriteScript(ByVal Path As String, ByVal Body As String)
        IO.File.WriteAllText(Path, "#!/bin/sh" & vbLf & Body & vbLf)
        Process.Start("chmod", "+x """ & Path & """").WaitForExit()
    End Sub

End Module

''' <summary>
''' Closes each of main.vb's modal message boxes that a test on this thread reaches and keeps its
''' text, so that no test waits on a dialog.
''' </summary>
Friend Class MessageBoxCloser
    Implements IDisposable

    Public ReadOnly Texts As New List(Of String)
    Private WithEvents mTimer As New Windows.Forms.Timer With {.Interval = 50}

    Public Sub New()
        mTimer.Start()
    End Sub

    Private Sub mTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles mTimer.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            If f.GetType.Name = "MessageBoxForm" Then
                Texts.Add(CStr(f.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)))
                f.Close()
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mTimer.Dispose()
    End Sub
End Class

''' <summary>
''' Entry of the copy of this exe that the update tests start as the running program:
''' "check" or "update" calls main's fncCheckNewVersion or fncUpdateVersion and prints the result.
''' Its error boxes are closed.
''' </summary>
Friend Class UpdateProbe
    Shared Function Main(ByVal args As String()) As Integer
        Dim name As String = If(args(0) = "check", "fncCheckNewVersion", "fncUpdateVersion")
        Using New MessageBoxCloser
            Console.Write(GetType(ESM2.main).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Nothing))
        End Using
        Return 0
    End Function
End Class
