' Stand-in for the maker's site: a small HTTP server on 127.0.0.1 that serves ESM2/esm2.xml with the
' version given on its command line and ESM2/SignalMeter.exe from the file named there. The program
' reaches it as its proxy (http_proxy), so a request's path may be the full URL.
Imports System.Net
Imports System.Net.Sockets

Module Program
    ''' <summary>UpdateServer.exe PORT VERSION EXEFILE</summary>
    Function Main(ByVal args As String()) As Integer
        If args.Length < 3 Then
            Console.Error.WriteLine("usage: UpdateServer.exe PORT VERSION EXEFILE")
            Return 2
        End If
        Dim server As New UpdateServer(args(1), args(2))
        server.Start(CInt(args(0)))
        Console.WriteLine("Update site stand-in on 127.0.0.1:{0}, offering version {1} (Ctrl+C stops it)", args(0), args(1))
        ' Serves until the process ends (Ctrl+C); the system then closes the listening socket.
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
        Return 0
    End Function
End Module

Public Class UpdateServer
    Private ReadOnly mVersion As String
    Private ReadOnly mExeFile As String
    Private mListener As TcpListener

    Public Sub New(ByVal Version As String, ByVal ExeFile As String)
        mVersion = Version
        mExeFile = ExeFile
    End Sub

    Public Sub Start(ByVal Port As Integer)
        mListener = New TcpListener(IPAddress.Loopback, Port)
        mListener.Start()
        Dim t As New Threading.Thread(AddressOf Serve)
        t.IsBackground = True
        t.Start()
    End Sub

    Public Sub [Stop]()
        mListener.Stop()
    End Sub

    Private Sub Serve()
        Do
            Dim client As TcpClient
            Try
                client = mListener.AcceptTcpClient()
            Catch ex As Exception
                Return ' listener stopped
            End Try
            Using stream As NetworkStream = client.GetStream()
                Dim reader As New IO.StreamReader(stream, Text.Encoding.ASCII)
                Dim requestLine As String = reader.ReadLine()
                Do While Not String.IsNullOrEmpty(reader.ReadLine()) ' headers
                Loop
                Dim parts As String() = If(requestLine, "").Split(" "c)
                Dim target As String = If(parts.Length > 1, parts(1), "")
                Dim status As String = "200 OK", contentType As String = "text/xml", body As Byte()
                If target.EndsWith("/ESM2/esm2.xml") Then
                    body = Text.Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""UTF-8""?>" & vbLf & "<ESM2><Version>" & Global.System.Security.SecurityElement.Escape(mVersion) & "</Version></ESM2>" & vbLf)
                ElseIf target.EndsWith("/ESM2/SignalMeter.exe") Then
                    contentType = "application/octet-stream"
                    body = IO.File.ReadAllBytes(mExeFile)
                Else
                    status = "404 Not Found"
                    body = Text.Encoding.ASCII.GetBytes("Not found")
                End If
                Dim head As Byte() = Text.Encoding.ASCII.GetBytes(String.Format("HTTP/1.1 {0}" & vbCrLf & "Content-Type: {1}" & vbCrLf & "Content-Length: {2}" & vbCrLf & "Connection: close" & vbCrLf & vbCrLf, status, contentType, body.Length))
                stream.Write(head, 0, head.Length)
                stream.Write(body, 0, body.Length)
            End Using
            client.Close()
        Loop
    End Sub
End Class
