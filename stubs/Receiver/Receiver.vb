' Stand-in for a satellite receiver's web interface: it serves one Enigma 1 or Enigma 2 receiver on
' 127.0.0.1 with only the paths that ESM2's BoxCommand asks for, answers in the layouts that its
' ResponseParser reads, and keeps the tuned service, volume, mute and standby as state. The bouquets,
' services and signal figures come from receiver.txt beside it. No authentication.
Imports System.Collections.Generic
Imports System.Net
Imports System.Security

Module Program
    ''' <summary>Receiver.exe PORT ENIGMA(1|2) [DATAFILE]</summary>
    Function Main(ByVal args As String()) As Integer
        If args.Length < 2 OrElse (args(1) <> "1" AndAlso args(1) <> "2") Then
            Console.Error.WriteLine("usage: Receiver.exe PORT 1|2 [DATAFILE]")
            Return 2
        End If
        Dim dataFile As String = If(args.Length > 2, args(2), IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "receiver.txt"))
        Dim r As New Receiver(CInt(args(1)), dataFile)
        r.Start(CInt(args(0)))
        Console.WriteLine("Enigma {0} receiver stand-in on http://127.0.0.1:{1}/ (Ctrl+C stops it)", args(1), args(0))
        ' Serves until the process ends (Ctrl+C); the system then closes the listening socket.
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
        Return 0
    End Function
End Module

Public Class Receiver
    Public Class Service
        Public Reference, Name As String
        Public Marker As Boolean
        Public SNR, BER, AGC As Integer
        Public dB As String
        Public Lock, Sync As Boolean
    End Class
    Public Class Bouquet
        Public Reference, Name As String
        Public Services As New List(Of Service)
    End Class

    Public ReadOnly Enigma As Integer
    Public ReadOnly Bouquets As New List(Of Bouquet)
    Public Tuned As Service
    Public Volume As Integer = 50
    Public Muted As Boolean
    Public Standby As Boolean

    Private mListener As HttpListener

    Public Sub New(ByVal _Enigma As Integer, ByVal DataFile As String)
        Enigma = _Enigma
        For Each line As String In IO.File.ReadAllLines(DataFile)
            If line.Trim.Length = 0 OrElse line.StartsWith("#") Then Continue For
            Dim f As String() = line.Split(";"c)
            If f(0) = "bouquet" Then
                Bouquets.Add(New Bouquet With {.Reference = f(1), .Name = f(2)})
                Continue For
            End If
            Dim s As New Service With {.Reference = f(1), .Name = f(2), .Marker = (f(0) = "marker")}
            If Not s.Marker Then
                s.SNR = CInt(f(3)) : s.dB = f(4) : s.BER = CInt(f(5)) : s.AGC = CInt(f(6))
                s.Lock = (f(7) = "1") : s.Sync = (f(8) = "1")
                If Tuned Is Nothing Then Tuned = s
            End If
            Bouquets(Bouquets.Count - 1).Services.Add(s)
        Next
    End Sub

    Public Sub Start(ByVal Port As Integer)
        mListener = New HttpListener()
        mListener.Prefixes.Add(String.Format("http://127.0.0.1:{0}/", Port))
        mListener.Start()
        Dim t As New Threading.Thread(AddressOf Serve)
        t.IsBackground = True
        t.Start()
    End Sub

    Public Sub [Stop]()
        mListener.Close()
    End Sub

    Private Sub Serve()
        Do
            Dim ctx As HttpListenerContext
            Try
                ctx = mListener.GetContext()
            Catch ex As Exception
                Return ' listener closed
            End Try
            Dim raw As String = ctx.Request.RawUrl.TrimStart("/"c)
            Dim q As Integer = raw.IndexOf("?")
            Dim path As String = If(q < 0, raw, raw.Substring(0, q))
            Dim query As String = If(q < 0, "", Uri.UnescapeDataString(raw.Substring(q + 1)))
            Dim body As String
            SyncLock Me
                body = If(Enigma = 1, AnswerE1(path, query), AnswerE2(path, query))
            End SyncLock
            If body Is Nothing Then
                ctx.Response.StatusCode = 404
                body = "Not found"
            End If
            Dim data As Byte() = Text.Encoding.UTF8.GetBytes(body)
            ctx.Response.ContentType = If(Enigma = 1, "text/html; charset=UTF-8", "text/xml; charset=UTF-8")
            ctx.Response.ContentLength64 = data.Length
            ctx.Response.OutputStream.Write(data, 0, data.Length)
            ctx.Response.Close()
        Loop
    End Sub

    Private Function FindBouquet(ByVal Reference As String) As Bouquet
        Return Bouquets.Find(Function(b) b.Reference = Reference)
    End Function
    Private Function FindService(ByVal Reference As String) As Service
        For Each b As Bouquet In Bouquets
            Dim s As Service = b.Services.Find(Function(x) x.Reference = Reference AndAlso Not x.Marker)
            If s IsNot Nothing Then Return s
        Next
        Return Nothing
    End Function
    ''' <summary>Volume up (115) or down (114); False for any other key.</summary>
    Private Function PressKey(ByVal Code As String) As Boolean
        ' Only the two volume keys change anything in this stub. A real receiver acts on every key
        ' of its remote.
        If Code = "115" Then Volume = Math.Min(100, Volume + 5)
        If Code = "114" Then Volume = Math.Max(0, Volume - 5)
        Return Code = "115" OrElse Code = "114"
    End Function

#Region "Enigma 2"
    Private Function AnswerE2(ByVal path As String, ByVal query As String) As String
        Select Case path
            Case "web/signal"
                ' In standby, or playing no service (a tuned entry without figures), there is no signal.
                Dim na As Boolean = Standby OrElse Tuned.dB Is Nothing
                Dim snr As String = If(na, "N/A", Tuned.SNR & " %")
                Dim db As String = If(na, "N/A", Tuned.dB & " dB")
                Return Xml("e2frontendstatus", "e2snrdb", db, "e2snr", snr, "e2ber", If(na, "N/A", CStr(Tuned.BER)), "e2acg", If(na, "N/A", Tuned.AGC & " %"))
            Case "web/powerstate"
                ' Only newstate=0, the standby toggle, is acted on. The other newstate values that
                ' a real Enigma 2 receiver takes, such as wakeup or reboot, only return the
                ' current state here.
                If query = "newstate=0" Then Standby = Not Standby
                Return Xml("e2powerstate", "e2instandby", Standby.ToString.ToLower)
            Case "web/vol"
                ' The set=up and set=down requests, which a real Enigma 2 receiver also takes,
                ' leave the volume unchanged here and just report it.
                If query = "set=mute" Then
                    Muted = Not Muted
                ElseIf query.StartsWith("set=set") Then
                    Volume = Math.Max(0, Math.Min(100, CInt(query.Substring(7))))
                End If
                Return Xml("e2volume", "e2result", "True", "e2current", CStr(Volume), "e2ismuted", Muted.ToString)
            Case "web/remotecontrol"
                Dim code As String = query.Replace("command=", "")
                Return Xml("e2remotecontrol", "e2result", PressKey(code).ToString, "e2resulttext", "RC command " & code)
            Case "web/subservices"
                Return ServiceList(New Service() {If(Standby, New Service With {.Reference = "N/A", .Name = "N/A"}, Tuned)})
            Case "web/getservices"
                If query = "" Then
                    Return ServiceList(Bouquets.ConvertAll(Function(b) New Service With {.Reference = b.Reference, .Name = b.Name}))
                End If
                Dim bq As Bouquet = FindBouquet(query.Replace("sRef=", ""))
                Return ServiceList(If(bq Is Nothing, New List(Of Service), bq.Services))
            Case "web/zap"
                Dim s As Service = FindService(query.Replace("sRef=", ""))
                If s IsNot Nothing Then Tuned = s
                Return Xml("e2simplexmlresult", "e2state", (s IsNot Nothing).ToString, "e2statetext", If(s Is Nothing, "Service not found", "Active service is now '" & s.Name & "'"))
        End Select
        Return Nothing
    End Function

    Private Const XmlHeader As String = "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbLf

    ''' <summary>Root element holding name/value pairs as child elements.</summary>
    Private Function Xml(ByVal root As String, ParamArray pairs As String()) As String
        Dim sb As New Text.StringBuilder(XmlHeader & "<" & root & ">" & vbLf)
        For i As Integer = 0 To pairs.Length - 1 Step 2
            sb.AppendFormat("  <{0}>{1}</{0}>" & vbLf, pairs(i), SecurityElement.Escape(pairs(i + 1)))
        Next
        Return sb.Append("</" & root & ">" & vbLf).ToString
    End Function
    Private Function ServiceList(ByVal services As IEnumerable(Of Service)) As String
        Dim sb As New Text.StringBuilder(XmlHeader & "<e2servicelist>" & vbLf)
        For Each s As Service In services
            sb.AppendFormat("  <e2service>" & vbLf & "    <e2servicereference>{0}</e2servicereference>" & vbLf & "    <e2servicename>{1}</e2servicename>" & vbLf & "  </e2service>" & vbLf, SecurityElement.Escape(s.Reference), SecurityElement.Escape(s.Name))
        Next
        Return sb.Append("</e2servicelist>" & vbLf).ToString
    End Function
#End Region

#Region "Enigma 1"
    Private Const E1BouquetsRoot As String = "4097:7:0:6:0:0:0:0:0:0:"

    Private Function AnswerE1(ByVal path As String, ByVal query As String) As String
        Select Case path
            Case "satFinder"
                Dim snr As Integer = If(Standby, 0, Tuned.SNR)
                Return "<html><body><table>" & vbLf &
                    "<tr><td>LOCK</td><td><input type=""checkbox"" value=""" & OnOff(Tuned.Lock And Not Standby) & """ disabled></td>" &
                    "<td>SYNC</td><td><input type=""checkbox"" value=""" & OnOff(Tuned.Sync And Not Standby) & """ disabled></td></tr>" & vbLf &
                    "<tr><td align=""center"">" & snr & "%</td><td align=""center"">" & If(Standby, 0, Tuned.AGC) & "%</td><td align=""center"">" & If(Standby, 0, Tuned.BER) & "</td></tr>" & vbLf &
                    "</table></body></html>" & vbLf
            Case "data"
                Return "<html><head><script>" & vbLf &
                    "var agc = """ & Tuned.AGC & "%"";" & vbLf & "var snr = """ & Tuned.SNR & "%"";" & vbLf & "var ber = """ & Tuned.BER & """;" & vbLf &
                    "var serviceName = """ & Tuned.Name & """;" & vbLf & "var serviceReference = """ & Tuned.Reference & """;" & vbLf &
                    "var standby = " & If(Standby, 1, 0) & ";" & vbLf & "var mute = " & If(Muted, 1, 0) & ";" & vbLf & "var volume = " & Volume & ";" & vbLf &
                    "</script></head><body></body></html>" & vbLf
            Case "cgi-bin/admin"
                If query.StartsWith("command=wakeup") Then Standby = False
                If query.StartsWith("command=standby") Then Standby = True
                Return "<html><body>OK</body></html>"
            Case "setVolume"
                If query.StartsWith("mute=") Then
                    Muted = Not Muted
                ElseIf query.StartsWith("volume=") Then
                    Volume = Math.Max(0, Math.Min(100, CInt(query.Substring(7))))
                End If
                Return "<html><body>OK</body></html>"
            Case "cgi-bin/rc"
                PressKey(query)
                Return "<html><body>OK</body></html>"
            Case "cgi-bin/getServices"
                Dim ref As String = query.Replace("ref=", "")
                Dim sb As New Text.StringBuilder
                Dim bq As Bouquet = FindBouquet(ref)
                If ref = E1BouquetsRoot Then
                    For Each b As Bouquet In Bouquets
                        sb.Append(b.Reference & ";" & b.Name & vbLf)
                    Next
                ElseIf bq IsNot Nothing Then
                    ' A service line has a third field; a separator has only reference and name.
                    For Each s As Service In bq.Services
                        sb.Append(s.Reference & ";" & s.Name & If(s.Marker, "", ";" & If(s Is Tuned, "selected", "")) & vbLf)
                    Next
                End If
                Return sb.ToString
            Case "cgi-bin/zapTo"
                Dim s As Service = FindService(query.Replace("path=", ""))
                If s IsNot Nothing Then Tuned = s
                Return "<html><body>" & If(s Is Nothing, "Service not found", "OK") & "</body></html>"
        End Select
        Return Nothing
    End Function

    Private Function OnOff(ByVal b As Boolean) As String
        Return If(b, "on", "off")
    End Function
#End Region
End Class
