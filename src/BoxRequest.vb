''' <summary>
''' One instance serves one box and is meant to be reused, because the cookie container and the
''' credential are kept between calls, so a session cookie set by the box is sent on later requests.
''' </summary>
Public Class BoxRequest
    Private mStatusCode As Net.HttpStatusCode
    Private mResult As String
    Private mException As StatusException
    Private mURL As String
    Private ReadOnly mBox As Box
    ''' <summary>
    ''' 60000 ms is 60 seconds. It is converted with CInt, so a value above Integer.MaxValue throws
    ''' OverflowException; Open catches that and returns False.
    ''' </summary>
    Private mTimeOut As Long = 60000 'Maximum request time, in milliseconds.

    ''' <summary>
    ''' Open holds this lock for the whole request, so calls made at the same time, whether waiting
    ''' or in the background, run one after another. The fields reported by Finished always belong
    ''' to a single request.
    ''' </summary>
    Private ThreadLock As New Object

    Private cr As Net.NetworkCredential

    Private mUsername As String
    Private mPassword As String

    Private mHttpWebRequest As Net.HttpWebRequest
    Private mHttpWebResponse As Net.HttpWebResponse
    Private Cookies As Net.CookieContainer

    Private OpenResult As IAsyncResult 'Represents asynchronous open.

    Private Delegate Function OpenDelegate(ByVal Link As String) As Boolean 'Delegate that represents asynchronous open.

    ''' <summary>
    ''' OpenAsync runs Open through this delegate on a thread-pool thread.
    ''' </summary>
    Private delOpen As New OpenDelegate(AddressOf Open)

    ''' <summary>Raised when the request is started.</summary>
    Public Class BoxRequestStartedEventArgs
        Inherits EventArgs

        ''' <summary>The URL of the request.</summary>
        Public ReadOnly URL As String

        ''' <summary>Creates new request started event arguments.</summary>
        Public Sub New(ByVal _mURL As String)
            URL = _mURL
        End Sub
    End Class

    Public Event BoxRequestStarted As EventHandler(Of BoxRequestStartedEventArgs)
    Protected Overridable Sub OnBoxRequestStarted(e As BoxRequestStartedEventArgs)
        RaiseEvent BoxRequestStarted(Me, e)
    End Sub

    ''' <summary>Raised when the request is finished.</summary>
    Public Class BoxRequestFinishedEventArgs
        Inherits EventArgs

        Public ReadOnly StatusCode As Net.HttpStatusCode
        Public ReadOnly Result As String
        Public ReadOnly Exception As StatusException
        Public ReadOnly URL As String
        Public ReadOnly Box As Box
        Public ReadOnly TimeOut As Long
        Public ReadOnly UsingPassword As Boolean

        Public Sub New(ByVal _mStatusCode As Net.HttpStatusCode, ByVal _mResult As String, ByVal _mException As StatusException, _
                       ByVal _mUrl As String, ByVal _mBox As Box, ByVal _mTimeOut As Long)
            StatusCode = _mStatusCode
            Result = _mResult
            Exception = _mException
            URL = _mUrl
            Box = _mBox
            TimeOut = _mTimeOut
        End Sub
    End Class

    Public Event BoxRequestFinished As EventHandler(Of BoxRequestFinishedEventArgs)
    Protected Overridable Sub OnBoxRequestFinished(e As BoxRequestFinishedEventArgs)
        RaiseEvent BoxRequestFinished(Me, e)
    End Sub

    Public ReadOnly Property Enigma() As Integer
        Get
            Return mBox.Enigma
        End Get
    End Property
    Public ReadOnly Property Host() As String
        Get
            Return mBox.Host
        End Get
    End Property
    Public ReadOnly Property Username() As String
        Get
            Return mBox.Username
        End Get
    End Property
    Public ReadOnly Property Password() As String
        Get
            Return mBox.Password
        End Get
    End Property
    Public ReadOnly Property Port() As Integer
        Get
            Return mBox.Port
        End Get
    End Property
    Public ReadOnly Property URL() As String
        Get
            Return mURL
        End Get
    End Property
    Public ReadOnly Property Result() As String
        Get
            Return mResult
        End Get
    End Property
    Public ReadOnly Property [Exception]() As StatusException
        Get
            Return mException
        End Get
    End Property
    Public ReadOnly Property StatusCode() As Net.HttpStatusCode
        Get
            Return mStatusCode
        End Get
    End Property
    Public ReadOnly Property Box() As Box
        Get
            Return mBox
        End Get
    End Property

    ''' <summary>The maximum time that the request can be run for, in milliseconds.</summary>
    Public Property TimeOut() As Long
        Get
            Return mTimeOut
        End Get
        Set(ByVal value As Long)
            mTimeOut = value
        End Set
    End Property

    Public Sub New(ByVal b As Box)
        If IsNothing(b) Then Throw New StatusException(Nothing, "Failed to make box request with empty box!")
        mBox = b
    End Sub

    ''' <summary>Performs an open HTTP request on the box by requesting the URI.</summary>
    ''' <param name="Link">The URI that should be requested (HTTP or HTTPS).</param>
    Public Function Open(ByVal Link As String) As Boolean
        SyncLock ThreadLock
            ' The previous results are cleared before validation, under the lock so that a call made
            ' meanwhile waits and clears nothing of a running request, and a failed call never leaves
            ' the values of the last successful request behind.
            mException = Nothing
            mStatusCode = Nothing
            mResult = Nothing
            mURL = Nothing
            'result and mStatusCode are Nothing until the request is successful. Same for Exception.

            Try
                ' Validation failures return False before Started, so neither Started nor Finished is
                ' raised for them.
                If IsNothing(mBox) Then Throw New StatusException(Nothing, "Unable to open request on empty box!")
                If IsNothing(Link) OrElse Link.Length = 0 Then Throw New StatusException(Nothing, "Invalid box request URL!")
            Catch ex As StatusException
                mException = ex
                Return False
            End Try

            ' Started carries the link as passed in. Finished carries mURL, the expanded link with
            ' scheme, host and port.
            InvokeAction(Of BoxRequestStartedEventArgs)(AddressOf OnBoxRequestStarted, New BoxRequestStartedEventArgs(Link))
            Try
                Return MakeWebRequest(Link)
            Catch ex As StatusException
                mException = ex
                Return False

            Catch ex As Exception
                ' Timeouts, HTTP error codes and connection failures arrive here as WebException.
                ' Wrapping them means callers only ever see a StatusException.
                mException = New StatusException(ex, "Failed to open box request!")
                Return False
            Finally
                ' Finally raises Finished on success and on every failure after validation, with
                ' the fields as they stand at that point.
                InvokeAction(Of BoxRequestFinishedEventArgs)(AddressOf OnBoxRequestFinished, New BoxRequestFinishedEventArgs(mStatusCode, mResult, mException, mURL, mBox, mTimeOut))
            End Try
        End SyncLock
    End Function

    ''' <summary>Performs an async open HTTP request on the box by requesting the URI.</summary>
    ''' <param name="Link">The URI that should be requested (HTTP or HTTPS).</param>
    Public Sub OpenAsync(ByVal Link As String)
        Dim cb As New AsyncCallback(AddressOf OpenEnded) 'A callback to a method that's executed when the async call is complete.
        ' The delegate is passed as AsyncState so that OpenEnded can call EndInvoke on the same
        ' instance. Open's Boolean result is only available through Finished or the properties.
        OpenResult = delOpen.BeginInvoke(Link, cb, delOpen)
    End Sub

    Private Sub OpenEnded(ByVal result As IAsyncResult)
        Dim asyncResult As Runtime.Remoting.Messaging.AsyncResult = TryCast(result, Runtime.Remoting.Messaging.AsyncResult) 'Attempt to cast to an asynchronous result.
        ' EndInvoke may be called only once per BeginInvoke, and a second call throws
        ' InvalidOperationException.
        If Not IsNothing(asyncResult) AndAlso (Not asyncResult.EndInvokeCalled) Then 'EndInvoke is not called -> we're in a blocking-thread, and therefor no OpenEnded() call is expected here.
            delOpen = DirectCast(result.AsyncState, OpenDelegate) 'This here is the delegate passed by BeginInvoke (Look at the arguments of OpenEnded: The second is AsyncState).
            ' Open catches its own exceptions, so EndInvoke returns the Boolean here. It is
            ' discarded.
            delOpen.EndInvoke(result)
        End If
        OpenResult = Nothing
    End Sub

    Private Function MakeWebRequest(ByVal Link As String) As Boolean
        ' A full URL is rejected unless its host is the box host, ignoring case.
        If Link.ToLower.IndexOf("://") > -1 Then 'Check if a URL is already loaded, and in that case, verify it's this Box' host name (or IP address).
            If String.Compare(New Uri(Link).Host, mBox.Host, True) <> 0 Then Throw New StatusException(Nothing, "Invalid box request host in URL!")
        End If

        If Link.IndexOf("://") = -1 Then 'Check if we got HTTP present in this URL already, and in that case leave the rest alone.
            Link = Link.TrimStart("/"c)
            If Not Link.ToLower.StartsWith(mBox.Host.ToLower & "/") Then Link = String.Format("{0}/{1}", mBox.Host, Link)
            Link = "http://" & Link
        End If
        If mBox.Port <> 80 Then 'Honor a custom port
            If Link.ToLower.IndexOf(String.Format("{0}:{1}", mBox.Host.ToLower, mBox.Port)) = -1 Then 'Port is not yet in the URL.
                Dim index As Integer = Link.ToLower.IndexOf(mBox.Host.ToLower) + mBox.Host.Length
                Link = Link.Substring(0, index) & ":" & CType(mBox.Port, String) & Link.Substring(index)
            End If
        End If

        ' mURL is set before the request is sent, so Finished reports the URL even when the
        ' request fails.
        mURL = Link
        If IsNothing(Cookies) Then Cookies = New Net.CookieContainer()
        mHttpWebRequest = DirectCast(Net.WebRequest.Create(Link), Net.HttpWebRequest)
        mHttpWebRequest.Method = "GET"
        mHttpWebRequest.Proxy = Nothing
        mHttpWebRequest.PreAuthenticate = True
        mHttpWebRequest.KeepAlive = True
        mHttpWebRequest.CookieContainer = Cookies
        mHttpWebRequest.UnsafeAuthenticatedConnectionSharing = True
        ' This limit applies to the ServicePoint shared by every request to the same host and
        ' port, not only to this request.
        mHttpWebRequest.ServicePoint.ConnectionLimit = 10
        If mBox.Enigma = 1 Then
            ' Only Enigma = 1 gets text/html. Every other value, including 0, gets text/xml.
            mHttpWebRequest.ContentType = "text/html"
        Else
            mHttpWebRequest.ContentType = "text/xml"
        End If
        mHttpWebRequest.Timeout = CInt(mTimeOut)

        If (mBox.Username <> mUsername Or mBox.Password <> mPassword) Then
            mUsername = mBox.Username
            mPassword = mBox.Password
            ' A credential is made only when both username and password are non-empty. Otherwise
            ' the request is sent without credentials.
            If Not IsNothing(mBox.Username) AndAlso mBox.Username.Length > 0 AndAlso Not IsNothing(mBox.Password) AndAlso mBox.Password.Length > 0 Then
                cr = New Net.NetworkCredential(mBox.Username, mBox.Password)
            Else
                cr = Nothing
            End If
        End If

        If Not IsNothing(cr) Then mHttpWebRequest.Credentials = cr

        mHttpWebResponse = DirectCast(mHttpWebRequest.GetResponse(), Net.HttpWebResponse)
        ' The body is always decoded as UTF-8, whatever charset the response declares.
        Dim Encoding As System.Text.Encoding = System.Text.Encoding.UTF8
        Dim sr As New IO.StreamReader(mHttpWebResponse.GetResponseStream, Encoding)
        Dim result As String = sr.ReadToEnd
        mStatusCode = mHttpWebResponse.StatusCode
        sr.Close()
        sr.Dispose()
        mHttpWebResponse.Close()

        mResult = result

        Return True
    End Function
End Class
