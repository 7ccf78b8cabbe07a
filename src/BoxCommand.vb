' Runs commands against a set-top box, each in a synchronous form and an Async form that runs the
' same method on a thread-pool thread through a delegate's BeginInvoke. Each synchronous command
' takes the instance lock and calls InitCommand. It then raises CommandStarted and dispatches on
' mBox.Enigma to an E1 or E2 routine, which opens a request path through a BoxRequest and hands
' mRequest.Result to ResponseParser. Finally it raises CommandFinished with the outcome, any
' StatusException and the command's result object. An instance serves one command type:
' InitCommand records the first type and refuses any other, and the single BoxRequest is reused
' with the current TimeOut. E2 power-state changes also lock on the box's PowerStateLock, so
' commands holding the same Box do not interleave the read-then-set of the power state.
Imports System.Threading
Imports System.Runtime.Remoting
Public Class BoxCommand
#Region "Enums"
    ''' <summary>
    ''' Values start at 1, so the default 0 held by mCommand means no command has run yet;
    ''' InitCommand relies on that.
    ''' </summary>
    Public Enum CommandType
        ReadSignal = 1
        ReadStatus
        WakeUp
        Standby
        SetVolume
        SetMute
        RCCommand
        CurrentService
        GetFavoriteTVBouquets
        GetBouquetServices
        ZAP
    End Enum
#End Region

#Region "RemoteCalls"
    ''' <summary>
    ''' Each delegate wraps the synchronous method of the same name (delZAP wraps ZAPService). The
    ''' Async methods start it with BeginInvoke and pass the delegate itself as the state object, so
    ''' the matching Ended callback can get it back from AsyncState and call EndInvoke on it.
    ''' </summary>
    Private delReadSignal As New ReadSignalDelegate(AddressOf ReadSignal)
    Private delReadStatus As New ReadStatusDelegate(AddressOf ReadStatus)
    Private delWakeUp As New WakeUpDelegate(AddressOf WakeUp)
    Private delStandby As New StandbyDelegate(AddressOf Standby)
    Private delSetVolume As New SetVolumeDelegate(AddressOf SetVolume)
    Private delSetMute As New SetMuteDelegate(AddressOf SetMute)
    Private delRCCommand As New RCCommandDelegate(AddressOf RCCommand)
    Private delGetCurrentService As New GetCurrentServiceDelegate(AddressOf GetCurrentService)
    Private delGetFavoriteTVBouquets As New GetFavoriteTVBouquetsDelegate(AddressOf GetFavoriteTVBouquets)
    Private delGetBouquetServices As New GetBouquetServicesDelegate(AddressOf GetBouquetServices)
    Private delZAP As New ZAPDelegate(AddressOf ZAPService)

#Region "ReadSignal"
    ''' <summary>
    ''' Handle of a ReadSignalAsync run returned by BeginInvoke; ReadSignalEnded sets it to Nothing
    ''' once the run has ended.
    ''' </summary>
    Private ReadSignalResult As IAsyncResult
    Private Delegate Function ReadSignalDelegate() As Boolean

    ''' <summary>
    ''' Completion callback for ReadSignalAsync. The Boolean result is dropped here, so callers of
    ''' the Async methods must read the outcome from CommandFinished. EndInvoke is still required to
    ''' complete the asynchronous delegate call, and it rethrows any exception that escaped the
    ''' synchronous method, such as the one from InitCommand; EndFailed reports that one too.
    ''' </summary>
    Private Sub ReadSignalEnded(ByVal result As IAsyncResult)
        ' Attempt to cast the IAsync result to 
        ' an AsyncResult object
        Dim asyncResult As Runtime.Remoting.Messaging.AsyncResult = _
            TryCast(result, Runtime.Remoting.Messaging.AsyncResult)
        ' If the cast succeeded check the EndInvoke flag.
        If (Not IsNothing(asyncResult) AndAlso Not asyncResult.EndInvokeCalled) Then
            ' The EndInvoke is called on the correct object. 
            delReadSignal = CType(result.AsyncState, ReadSignalDelegate)
            ' Call EndInvoke. This function call blocks until 
            ' the results are available. Since this is being handled in the
            ' async callback method EndInvoke will not block
            Try
                delReadSignal.EndInvoke(result)
            Catch ex As Exception
                EndFailed(CommandType.ReadSignal, ex)
            End Try
        End If
        ' EndInvoke already called. Set reference to nothing.
        ReadSignalResult = Nothing
    End Sub
#End Region

#Region "ReadStatus"
    Private ReadStatusResult As IAsyncResult
    Private Delegate Function ReadStatusDelegate(ByVal ReadE2Extra As Boolean) As Boolean

    ''' <summary>
    ''' Completion callback for ReadStatusAsync. The cast and the EndInvokeCalled check make
    ''' EndInvoke run only for a delegate call that has not been ended yet, as one result may be
    ''' ended only once.
    ''' </summary>
    Private Sub ReadStatusEnded(ByVal result As IAsyncResult)
        ' Attempt to cast the passed IAsync result to an AsyncResult object. 
        Dim asyncResult As Runtime.Remoting.Messaging.AsyncResult = _
            TryCast(result, Runtime.Remoting.Messaging.AsyncResult)
        If (Not IsNothing(asyncResult) AndAlso Not asyncResult.EndInvokeCalled) Then
            ' The EndInvoke is called on the correct object. 
            delReadStatus = CType(result.AsyncState, ReadStatusDelegate)
            ' Call EndInvoke. This function call blocks until 
            ' the results are available. Since this is being handled in the
            ' async callback method EndInvoke will not block
            Try
                delReadStatus.EndInvoke(result)
            Catch ex As Exception
                ' Any exception from ReadStatus arrives here, including the one InitCommand throws
                ' when this instance already ran another command type. It is reported as a failed
                ' ReadStatus.
                EndFailed(CommandType.ReadStatus, ex)
            End Try
        End If
        ReadStatusResult = Nothing
    End Sub
#End Region

#Region "WakeUp"
    Private WakeUpResult As IAsyncResult
    Private Delegate Function WakeUpDelegate() As Boolean

    ''' <summary>
    ''' Completion callback for WakeUpAsync; the Boolean from WakeUp is dropped, so the outcome
    ''' reaches callers only through CommandFinished.
    ''' </summary>
    Private Sub WakeUpEnded(ByVal result As IAsyncResult)
        ' Attempt to cast the passed IAsync result to an AsyncResult object. 
        Dim asyncResult As Runtime.Remoting.Messaging.AsyncResult = _
            TryCast(result, Runtime.Remoting.Messaging.AsyncResult)
        If (Not IsNothing(asyncResult) AndAlso Not asyncResult.EndInvokeCalled) Then
            ' The EndInvoke is called on the correct object. 
            delWakeUp = CType(result.AsyncState, WakeUpDelegate)
            ' Call EndInvoke. This function call blocks until 
            ' the results are available. Since this is being handled in the
            ' async callback method EndInvoke will not block
            Try
                delWakeUp.EndInvoke(result)
            Catch ex As Exception
                EndFailed(CommandType.WakeUp, ex)
            End Try
        End If
        ' Cleared whether or not EndInvoke ran in this call, so the field does not keep the ended
        ' run's handle.
        WakeUpResult = Nothing
    End Sub
#End Region

#Region "Standby"
    Private StandbyResult As IAsyncResult
    Private Delegate Function StandbyDelegate() As Boolean

    ''' <summary>
    ''' Completion callback for StandbyAsync, following the same EndInvoke-once pattern as the other
    ''' Ended handlers.
    ''' </summary>
    Private Sub StandbyEnded(ByVal result As IAsyncResult)
        ' Attempt to cast the passed IAsync result to an AsyncResult object. 
        Dim asyncResult As Runtime.Remoting.Messaging.AsyncResult = _
            TryCast(result, Runtime.Remoting.Messaging.AsyncResult)
        If (Not IsNothing(asyncResult) AndAlso Not asyncResult.EndInvokeCalled) Then
            ' The EndInvoke is called on the correct object. 
            delStandby = CType(result.AsyncState, StandbyDelegate)
            ' Call EndInvoke. This function call blocks until 
            ' the results are available. Since this is being handled in the
            ' async callback method EndInvoke will not block
            Try
                delStandby.EndInvoke(result)
            Catch ex As Exception
                EndFailed(CommandType.Standby, ex)
            End Try
        End If
        StandbyResult = Nothing
    End Sub
#End Region

#Region "SetVolume"
    Private SetVolumeResult As IAsyncResult
    Private Delegate Function SetVolumeDelegate(ByVal Level As Integer) As Boolean

    ''' <summary>
    ''' Completion callback for SetVolumeAsync; the level it carried was clamped to 0..100 by
    ''' SetVolume, which is the method the delegate ran.
    ''' </summary>
    Private Sub SetVolumeEnded(ByVal result As IAsyncResult)
        ' Attempt to cast the passed IAsync result to an AsyncResult object. 
        Dim asyncResult As Runtime.Remoting.Messaging.AsyncResult = _
            TryCast(result, Runtime.Remoting.Messaging.AsyncResult)
        If (Not IsNothing(asyncResult) AndAlso Not asyncResult.EndInvokeCalled) Then
            ' The EndInvoke is called on the correct object. 
            delSetVolume = CType(result.AsyncState, SetVolumeDelegate)
            ' Call EndInvoke. This function call blocks until 
            ' the results are available. Since this is being handled in the
            ' async callback method EndInvoke will not block
            Try
                delSetVolume.EndInvoke(result)
            Catch ex As Exception
                EndFailed(CommandType.SetVolume, ex)
            End Try
        End If
        SetVolumeResult = Nothing
    End Sub
#End Region

#Region "SetMute"
    Private SetMuteResult As IAsyncResult
    Private Delegate Function SetMuteDelegate() As Boolean

    ''' <summary>
    ''' Completion callback for SetMuteAsync; exceptions escaping SetMute are turned into a failed
    ''' CommandFinished for SetMute.
    ''' </summary>
    Private Sub SetMuteEnded(ByVal result As IAsyncResult)
        ' Attempt to cast the passed IAsync result to an AsyncResult object. 
        Dim asyncResult As Runtime.Remoting.Messaging.AsyncResult = _
            TryCast(result, Runtime.Remoting.Messaging.AsyncResult)
        If (Not IsNothing(asyncResult) AndAlso Not asyncResult.EndInvokeCalled) Then
            ' The EndInvoke is called on the correct object. 
            delSetMute = CType(result.AsyncState, SetMuteDelegate)
            ' Call EndInvoke. This function call blocks until 
            ' the results are available. Since this is being handled in the
            ' async callback method EndInvoke will not block
            Try
                delSetMute.EndInvoke(result)
            Catch ex As Exception
                EndFailed(CommandType.SetMute, ex)
            End Try
        End If
        SetMuteResult = Nothing
    End Sub
#End Region

#Region "RCCommand"
    Private RCCommandResult As IAsyncResult
    Private Delegate Function RCCommandDelegate(ByVal Code As Links.RCCommandCode) As Boolean

    ''' <summary>
    ''' Completion callback for RCCommandAsync; the remote-control code sent is visible to handlers
    ''' only through the CommandFinished raised by RCCommand itself.
    ''' </summary>
    Private Sub RCCommandEnded(ByVal result As IAsyncResult)
        ' Attempt to cast the passed IAsync result to an AsyncResult object. 
        Dim asyncResult As Runtime.Remoting.Messaging.AsyncResult = _
            TryCast(result, Runtime.Remoting.Messaging.AsyncResult)
        If (Not IsNothing(asyncResult) AndAlso Not asyncResult.EndInvokeCalled) Then
            ' The EndInvoke is called on the correct object. 
            delRCCommand = CType(result.AsyncState, RCCommandDelegate)
            ' Call EndInvoke. This function call blocks until 
            ' the results are available. Since this is being handled in the
            ' async callback method EndInvoke will not block
            Try
                delRCCommand.EndInvoke(result)
            Catch ex As Exception
                EndFailed(CommandType.RCCommand, ex)
            End Try
        End If
        RCCommandResult = Nothing
    End Sub
#End Region

#Region "CurrentService"
    Private GetCurrentServiceResult As IAsyncResult
    Private Delegate Function GetCurrentServiceDelegate() As Boolean

    ''' <summary>
    ''' Completion callback for GetCurrentServiceAsync; the filled Channel is delivered only as the
    ''' Result of CommandFinished.
    ''' </summary>
    Private Sub GetCurrentServiceEnded(ByVal result As IAsyncResult)
        ' Attempt to cast the passed IAsync result to an AsyncResult object. 
        Dim asyncResult As Runtime.Remoting.Messaging.AsyncResult = _
            TryCast(result, Runtime.Remoting.Messaging.AsyncResult)
        If (Not IsNothing(asyncResult) AndAlso Not asyncResult.EndInvokeCalled) Then
            ' The EndInvoke is called on the correct object. 
            delGetCurrentService = CType(result.AsyncState, GetCurrentServiceDelegate)
            ' Call EndInvoke. This function call blocks until 
            ' the results are available. Since this is being handled in the
            ' async callback method EndInvoke will not block
            Try
                delGetCurrentService.EndInvoke(result)
            Catch ex As Exception
                EndFailed(CommandType.CurrentService, ex)
            End Try
        End If
        GetCurrentServiceResult = Nothing
    End Sub
#End Region

#Region "GetFavoriteTVBouquets"
    Private GetFavoriteTVBouquetsResult As IAsyncResult
    Private Delegate Function GetFavoriteTVBouquetsDelegate() As Boolean

    ''' <summary>
    ''' Completion callback for GetFavoriteTVBouquetsAsync; the bouquet list built inside the
    ''' synchronous method reaches callers only as the Result of CommandFinished.
    ''' </summary>
    Private Sub GetFavoriteTVBouquetsEnded(ByVal result As IAsyncResult)
        ' Attempt to cast the passed IAsync result to an AsyncResult object. 
        Dim asyncResult As Runtime.Remoting.Messaging.AsyncResult = _
            TryCast(result, Runtime.Remoting.Messaging.AsyncResult)
        If (Not IsNothing(asyncResult) AndAlso Not asyncResult.EndInvokeCalled) Then
            ' The EndInvoke is called on the correct object. 
            delGetFavoriteTVBouquets = CType(result.AsyncState, GetFavoriteTVBouquetsDelegate)
            ' Call EndInvoke. This function call blocks until 
            ' the results are available. Since this is being handled in the
            ' async callback method EndInvoke will not block
            Try
                delGetFavoriteTVBouquets.EndInvoke(result)
            Catch ex As Exception
                EndFailed(CommandType.GetFavoriteTVBouquets, ex)
            End Try
        End If
        GetFavoriteTVBouquetsResult = Nothing
    End Sub
#End Region

#Region "GetBouquetServices"
    Private GetBouquetServicesResult As IAsyncResult
    Private Delegate Function GetBouquetServicesDelegate(ByVal bq As Bouquet) As Boolean

    ''' <summary>
    ''' Completion callback for GetBouquetServicesAsync; handlers get the passed Bouquet back as
    ''' Result.
    ''' </summary>
    Private Sub GetBouquetServicesEnded(ByVal result As IAsyncResult)
        ' Attempt to cast the passed IAsync result to an AsyncResult object. 
        Dim asyncResult As Runtime.Remoting.Messaging.AsyncResult = _
            TryCast(result, Runtime.Remoting.Messaging.AsyncResult)
        If (Not IsNothing(asyncResult) AndAlso Not asyncResult.EndInvokeCalled) Then
            ' The EndInvoke is called on the correct object. 
            delGetBouquetServices = CType(result.AsyncState, GetBouquetServicesDelegate)
            ' Call EndInvoke. This function call blocks until 
            ' the results are available. Since this is being handled in the
            ' async callback method EndInvoke will not block
            Try
                delGetBouquetServices.EndInvoke(result)
            Catch ex As Exception
                EndFailed(CommandType.GetBouquetServices, ex)
            End Try
        End If
        GetBouquetServicesResult = Nothing
    End Sub
#End Region

#Region "ZAP"
    Private ZAPResult As IAsyncResult
    Private Delegate Function ZAPDelegate(ByVal ch As Channel) As Boolean

    ''' <summary>
    ''' Completion callback for ZAPAsync; the delegate runs ZAPService, and a failure is reported
    ''' under CommandType.ZAP.
    ''' </summary>
    Private Sub ZAPEnded(ByVal result As IAsyncResult)
        ' Attempt to cast the passed IAsync result to an AsyncResult object. 
        Dim asyncResult As Runtime.Remoting.Messaging.AsyncResult = _
            TryCast(result, Runtime.Remoting.Messaging.AsyncResult)
        If (Not IsNothing(asyncResult) AndAlso Not asyncResult.EndInvokeCalled) Then
            ' The EndInvoke is called on the correct object. 
            delZAP = CType(result.AsyncState, ZAPDelegate)
            ' Call EndInvoke. This function call blocks until 
            ' the results are available. Since this is being handled in the
            ' async callback method EndInvoke will not block
            Try
                delZAP.EndInvoke(result)
            Catch ex As Exception
                EndFailed(CommandType.ZAP, ex)
            End Try
        End If
        ZAPResult = Nothing
    End Sub
#End Region

#End Region

#Region "Properties"
    ''' <summary>
    ''' The box behind every request and every Enigma dispatch; set once in the constructor, which
    ''' refuses Nothing.
    ''' </summary>
    Private mBox As Box
    Private mParams As Object
    ''' <summary>
    ''' Created by the first command and reused by every later one on this instance, so after a
    ''' failure mRequest.Exception reflects the last request made.
    ''' </summary>
    Private mRequest As BoxRequest
    ''' <summary>
    ''' Every synchronous command holds this lock for its whole run. Commands on one instance, Async
    ''' runs on thread-pool threads included, therefore run one at a time and do not overwrite
    ''' mCommand, mException or mRequest mid-run.
    ''' </summary>
    Private ThreadLock As New Object

    ''' <summary>
    ''' Failure of the current run; cleared by InitCommand, filled by the catches or from
    ''' mRequest.Exception, and passed in CommandFinished.
    ''' </summary>
    Private mException As StatusException
    ''' <summary>
    ''' Set by the first E1 signal read that sees an SNR of 0. Nothing in this class resets it, so
    ''' that wake-up and re-read happen at most once per instance.
    ''' </summary>
    Private mWakeupSent As Boolean

    ''' <summary>
    ''' Zero until the first command; from then on InitCommand keeps it at that command type.
    ''' </summary>
    Private mCommand As CommandType
    Public ReadOnly Property Command() As CommandType
        Get
            Return mCommand
        End Get
    End Property

    ''' <summary>
    ''' 60 * 1000 = 60000. It is copied into mRequest.TimeOut at the start of every command, so a
    ''' change applies from the next command on, not to one already running.
    ''' </summary>
    Private mTimeOut As Long = 60 * 1000
    Public Property TimeOut() As Long
        Get
            Return mTimeOut
        End Get
        Set(ByVal value As Long)
            mTimeOut = value
        End Set
    End Property
#End Region

#Region "Events"
    ''' <summary>
    ''' Raised after InitCommand has succeeded and before any request is sent to the box.
    ''' </summary>
    Public Class CommandStartedEventArgs : Inherits EventArgs
        Public ReadOnly Command As CommandType
        Public Sub New(ByVal _Command As CommandType)
            Command = _Command
        End Sub
    End Class
    ''' <summary>
    ''' Raised by the command methods through main.InvokeAction with OnCommandStarted, not by a
    ''' direct RaiseEvent in each command.
    ''' </summary>
    Public Event CommandStarted As EventHandler(Of CommandStartedEventArgs)
    Protected Overridable Sub OnCommandStarted(ByVal e As CommandStartedEventArgs)
        RaiseEvent CommandStarted(Me, e)
    End Sub
    Public Class CommandFinishedEventArgs : Inherits EventArgs
        Public ReadOnly Command As CommandType
        ''' <summary>
        ''' Per command: the BoxSignal or BoxStatus read, the clamped volume level, the
        ''' remote-control code, the Channel filled by GetCurrentService or passed to ZAPService,
        ''' the Bouquet passed in, or the bouquet list. It is Nothing for WakeUp, Standby, SetMute
        ''' and failures reported by EndFailed.
        ''' </summary>
        Public ReadOnly Result As Object
        Public ReadOnly Exception As StatusException
        Public ReadOnly Box As Box
        ''' <summary>
        ''' The same Boolean the synchronous command returns.
        ''' </summary>
        Public ReadOnly Success As Boolean
        Public Sub New(ByVal _Command As CommandType, ByVal _Result As Object, ByVal _Exception As StatusException, ByVal _Box As Box, ByVal _Success As Boolean)
            Command = _Command
            Result = _Result
            Exception = _Exception
            Box = _Box
            Success = _Success
        End Sub
    End Class
    ''' <summary>
    ''' Raised once per command run that got past InitCommand, on success and failure alike; Async
    ''' callers learn the outcome only here.
    ''' </summary>
    Public Event CommandFinished As EventHandler(Of CommandFinishedEventArgs)
    Protected Overridable Sub OnCommandFinished(ByVal e As CommandFinishedEventArgs)
        RaiseEvent CommandFinished(Me, e)
    End Sub
#End Region

#Region "Constructor"
    Public Sub New(ByVal b As Box)
        ' The dispatch reads mBox.Enigma and the request is built from mBox, so a missing box is
        ' refused here instead of failing at the first command.
        If IsNothing(b) Then Throw New StatusException(Nothing, "Failed to create command with empty box!")
        mBox = b
    End Sub
#End Region

#Region "Items"
    Public Function ReadSignal() As Boolean
        ' Created outside the lock and passed ByRef down to the E1 and E2 readers. A reader may
        ' replace it with a fresh BoxSignal after a wake-up, and CommandFinished carries whichever
        ' instance ends up in this variable.
        Dim Signal As New BoxSignal
        SyncLock ThreadLock
            ' InitCommand sits before the Try, so its exception (another command type on this
            ' instance) leaves without this method raising CommandStarted or CommandFinished.
            Dim bRet As Boolean = InitCommand(CommandType.ReadSignal)
            main.InvokeAction(Of CommandStartedEventArgs)(AddressOf OnCommandStarted, New CommandStartedEventArgs(mCommand))
            Try
                bRet = mReadSignalInfo(Signal)
                ' A reader that returns False without throwing leaves any reason in the shared
                ' request, so it is copied into mException for the event.
                If Not bRet Then mException = mRequest.Exception
            Catch ex As StatusException
                mException = ex
                bRet = False
            Catch ex As Exception
                ' Any other exception is wrapped, so handlers always receive a StatusException,
                ' with the original as inner exception.
                mException = New StatusException(ex, "Reading box signal failed!")
                bRet = False
            Finally
                ' Runs after success and after either catch. On success EndCommand's result (True)
                ' becomes the return value; on failure its value is ignored and bRet stays False.
                If bRet Then
                    bRet = EndCommand()
                Else
                    EndCommand()
                End If
                main.InvokeAction(Of CommandFinishedEventArgs)(AddressOf OnCommandFinished, New CommandFinishedEventArgs(mCommand, Signal, mException, mBox, bRet))
            End Try
            Return bRet
        End SyncLock
    End Function
    ''' <summary>
    ''' Returns at once without a result; ReadSignal then runs on a thread-pool thread, and its
    ''' outcome is delivered through CommandFinished.
    ''' </summary>
    Public Sub ReadSignalAsync()
        Dim cb As New AsyncCallback(AddressOf ReadSignalEnded)
        ReadSignalResult = delReadSignal.BeginInvoke(cb, delReadSignal)
    End Sub
    ''' <summary>
    ''' Same flow as ReadSignal. The BoxStatus is filled by the E1 status parser, or on E2 assembled
    ''' from separate signal, volume and current-service reads.
    ''' </summary>
    Public Function ReadStatus() As Boolean
        Dim Status As New BoxStatus
        SyncLock ThreadLock
            Dim bRet As Boolean = InitCommand(CommandType.ReadStatus)
            main.InvokeAction(Of CommandStartedEventArgs)(AddressOf OnCommandStarted, New CommandStartedEventArgs(mCommand))
            Try
                bRet = mReadStatusInfo(Status)
                If Not bRet Then mException = mRequest.Exception
            Catch ex As StatusException
                mException = ex
                bRet = False
            Catch ex As Exception
                mException = New StatusException(ex, "Reading box status failed!")
                bRet = False
            Finally
                If bRet Then
                    bRet = EndCommand()
                Else
                    EndCommand()
                End If
                main.InvokeAction(Of CommandFinishedEventArgs)(AddressOf OnCommandFinished, New CommandFinishedEventArgs(mCommand, Status, mException, mBox, bRet))
            End Try
            Return bRet
        End SyncLock
    End Function
    Public Sub ReadStatusAsync(Optional ByVal ReadE2Extra As Boolean = False)
        Dim cb As New AsyncCallback(AddressOf ReadStatusEnded)
        ReadStatusResult = delReadStatus.BeginInvoke(ReadE2Extra, cb, delReadStatus)
    End Sub
    ''' <summary>
    ''' Result is always Nothing. On E2 the call also succeeds when the box already reports it is
    ''' awake, without sending a power-state change.
    ''' </summary>
    Public Function WakeUp() As Boolean
        SyncLock ThreadLock
            Dim bRet As Boolean = InitCommand(CommandType.WakeUp)
            main.InvokeAction(Of CommandStartedEventArgs)(AddressOf OnCommandStarted, New CommandStartedEventArgs(mCommand))
            Try
                bRet = mWakeUp()
                If Not bRet Then mException = mRequest.Exception
            Catch ex As StatusException
                mException = ex
                bRet = False
            Catch ex As Exception
                mException = New StatusException(ex, "Failed to wake up box!")
                bRet = False
            Finally
                If bRet Then
                    bRet = EndCommand()
                Else
                    EndCommand()
                End If
                main.InvokeAction(Of CommandFinishedEventArgs)(AddressOf OnCommandFinished, New CommandFinishedEventArgs(mCommand, Nothing, mException, mBox, bRet))
            End Try
            Return bRet
        End SyncLock
    End Function
    Public Sub WakeUpAsync()
        Dim cb As New AsyncCallback(AddressOf WakeUpEnded)
        WakeUpResult = delWakeUp.BeginInvoke(cb, delWakeUp)
    End Sub
    ''' <summary>
    ''' Result is always Nothing; the E1 or E2 routine decides success from the request, and on E2
    ''' from the parsed power state.
    ''' </summary>
    Public Function Standby() As Boolean
        SyncLock ThreadLock
            Dim bRet As Boolean = InitCommand(CommandType.Standby)
            main.InvokeAction(Of CommandStartedEventArgs)(AddressOf OnCommandStarted, New CommandStartedEventArgs(mCommand))
            Try
                bRet = mStandby()
                If Not bRet Then mException = mRequest.Exception
            Catch ex As StatusException
                mException = ex
                bRet = False
            Catch ex As Exception
                mException = New StatusException(ex, "Failed to put box to standby!")
                bRet = False
            Finally
                If bRet Then
                    bRet = EndCommand()
                Else
                    EndCommand()
                End If
                main.InvokeAction(Of CommandFinishedEventArgs)(AddressOf OnCommandFinished, New CommandFinishedEventArgs(mCommand, Nothing, mException, mBox, bRet))
            End Try
            Return bRet
        End SyncLock
    End Function
    Public Sub StandbyAsync()
        Dim cb As New AsyncCallback(AddressOf StandbyEnded)
        StandbyResult = delStandby.BeginInvoke(cb, delStandby)
    End Sub
    Public Function SetVolume(ByVal Level As Integer) As Boolean
        ' Clamps to 0..100 before taking the lock, so both the request and the event use the
        ' clamped value: -5 becomes 0, 130 becomes 100, 42 stays 42.
        If Level < 0 Then Level = 0
        If Level > 100 Then Level = 100
        SyncLock ThreadLock
            Dim bRet As Boolean = InitCommand(CommandType.SetVolume)
            main.InvokeAction(Of CommandStartedEventArgs)(AddressOf OnCommandStarted, New CommandStartedEventArgs(mCommand))
            Try
                bRet = mSetVolume(Level)
                If Not bRet Then mException = mRequest.Exception
            Catch ex As StatusException
                mException = ex
                bRet = False
            Catch ex As Exception
                mException = New StatusException(ex, "Failed to change volume level!")
                bRet = False
            Finally
                If bRet Then
                    bRet = EndCommand()
                Else
                    EndCommand()
                End If
                ' Result carries the clamped level, e.g. 100 when 130 was asked for.
                main.InvokeAction(Of CommandFinishedEventArgs)(AddressOf OnCommandFinished, New CommandFinishedEventArgs(mCommand, Level, mException, mBox, bRet))
            End Try
            Return bRet
        End SyncLock
    End Function
    ''' <summary>
    ''' No clamping here; SetVolume does it on the worker thread when the delegate runs it.
    ''' </summary>
    Public Sub SetVolumeAsync(ByVal Level As Integer)
        Dim cb As New AsyncCallback(AddressOf SetVolumeEnded)
        SetVolumeResult = delSetVolume.BeginInvoke(Level, cb, delSetVolume)
    End Sub
    ''' <summary>
    ''' On E2, success requires only a parseable volume answer after the mute request; the mute
    ''' state parsed from that answer is not checked.
    ''' </summary>
    Public Function SetMute() As Boolean
        SyncLock ThreadLock
            Dim bRet As Boolean = InitCommand(CommandType.SetMute)
            main.InvokeAction(Of CommandStartedEventArgs)(AddressOf OnCommandStarted, New CommandStartedEventArgs(mCommand))
            Try
                bRet = mSetMute()
                If Not bRet Then mException = mRequest.Exception
            Catch ex As StatusException
                mException = ex
                bRet = False
            Catch ex As Exception
                mException = New StatusException(ex, "Failed to (un)mute the volume on the box!")
                bRet = False
            Finally
                If bRet Then
                    bRet = EndCommand()
                Else
                    EndCommand()
                End If
                main.InvokeAction(Of CommandFinishedEventArgs)(AddressOf OnCommandFinished, New CommandFinishedEventArgs(mCommand, Nothing, mException, mBox, bRet))
            End Try
            Return bRet
        End SyncLock
    End Function
    Public Sub SetMuteAsync()
        Dim cb As New AsyncCallback(AddressOf SetMuteEnded)
        SetMuteResult = delSetMute.BeginInvoke(cb, delSetMute)
    End Sub
    ''' <summary>
    ''' Sends one remote-control code. On E1 success means the request opened; on E2 the answer must
    ''' also pass ParseE2RCCommand.
    ''' </summary>
    Public Function RCCommand(ByVal Code As Links.RCCommandCode) As Boolean
        SyncLock ThreadLock
            Dim bRet As Boolean = InitCommand(CommandType.RCCommand)
            main.InvokeAction(Of CommandStartedEventArgs)(AddressOf OnCommandStarted, New CommandStartedEventArgs(mCommand))
            Try
                bRet = mRCCommand(Code)
                If Not bRet Then mException = mRequest.Exception
            Catch ex As StatusException
                mException = ex
                bRet = False
            Catch ex As Exception
                mException = New StatusException(ex, "Failed to send remote command to the box!")
                bRet = False
            Finally
                If bRet Then
                    bRet = EndCommand()
                Else
                    EndCommand()
                End If
                ' The code is passed back unchanged as Result so handlers can tell which key was
                ' sent.
                main.InvokeAction(Of CommandFinishedEventArgs)(AddressOf OnCommandFinished, New CommandFinishedEventArgs(mCommand, Code, mException, mBox, bRet))
            End Try
            Return bRet
        End SyncLock
    End Function
    Public Sub RCCommandAsync(ByVal Code As Links.RCCommandCode)
        Dim cb As New AsyncCallback(AddressOf RCCommandEnded)
        RCCommandResult = delRCCommand.BeginInvoke(Code, cb, delRCCommand)
    End Sub
    Public Function GetCurrentService() As Boolean
        ' A new Channel per call, filled in place by the E1 or E2 routine and handed to
        ' CommandFinished as Result.
        Dim Ch As New Channel
        SyncLock ThreadLock
            Dim bRet As Boolean = InitCommand(CommandType.CurrentService)
            main.InvokeAction(Of CommandStartedEventArgs)(AddressOf OnCommandStarted, New CommandStartedEventArgs(mCommand))
            Try
                bRet = mGetCurrentService(Ch)
                If Not bRet Then mException = mRequest.Exception
            Catch ex As StatusException
                mException = ex
                bRet = False
            Catch ex As Exception
                mException = New StatusException(ex, "Failed to get current service info!")
                bRet = False
            Finally
                If bRet Then
                    bRet = EndCommand()
                Else
                    EndCommand()
                End If
                main.InvokeAction(Of CommandFinishedEventArgs)(AddressOf OnCommandFinished, New CommandFinishedEventArgs(mCommand, Ch, mException, mBox, bRet))
            End Try
            Return bRet
        End SyncLock
    End Function
    Public Sub GetCurrentServiceAsync()
        Dim cb As New AsyncCallback(AddressOf GetCurrentServiceEnded)
        GetCurrentServiceResult = delGetCurrentService.BeginInvoke(cb, delGetCurrentService)
    End Sub
    Public Function GetFavoriteTVBouquets()
        SyncLock ThreadLock
            Dim bRet As Boolean = InitCommand(CommandType.GetFavoriteTVBouquets)
            ' A new list per call, handed to the parser to fill and then to CommandFinished as
            ' Result, whether or not the call succeeded.
            Dim mBouquets As New ComponentModel.BindingList(Of Bouquet)
            mBouquets.AllowNew = True
            mBouquets.AllowRemove = False
            ' With list-change events off, filling the list raises no ListChanged notifications;
            ' remove and edit are switched off on the list as well.
            mBouquets.RaiseListChangedEvents = False
            mBouquets.AllowEdit = False
            main.InvokeAction(Of CommandStartedEventArgs)(AddressOf OnCommandStarted, New CommandStartedEventArgs(mCommand))
            Try
                ' Passed ByRef through the dispatcher to the E1 or E2 parser, which adds the
                ' bouquets to this list.
                bRet = mGetFavoriteTVBouquets(mBouquets)
                If Not bRet Then mException = mRequest.Exception
            Catch ex As StatusException
                mException = ex
                bRet = False
            Catch ex As Exception
                mException = New StatusException(ex, "Failed to get list of bouquets from the box!")
                bRet = False
            Finally
                If bRet Then
                    bRet = EndCommand()
                Else
                    EndCommand()
                End If
                main.InvokeAction(Of CommandFinishedEventArgs)(AddressOf OnCommandFinished, New CommandFinishedEventArgs(mCommand, mBouquets, mException, mBox, bRet))
            End Try
            Return bRet
        End SyncLock
    End Function
    Public Sub GetFavoriteTVBouquetsAsync()
        Dim cb As New AsyncCallback(AddressOf GetFavoriteTVBouquetsEnded)
        GetFavoriteTVBouquetsResult = delGetFavoriteTVBouquets.BeginInvoke(cb, delGetFavoriteTVBouquets)
    End Sub
    ''' <summary>
    ''' The passed Bouquet goes by reference down to the parser, which fills it with that bouquet's
    ''' services; the same object comes back as Result.
    ''' </summary>
    Public Function GetBouquetServices(ByVal bq As Bouquet)
        SyncLock ThreadLock
            Dim bRet As Boolean = InitCommand(CommandType.GetBouquetServices)
            main.InvokeAction(Of CommandStartedEventArgs)(AddressOf OnCommandStarted, New CommandStartedEventArgs(mCommand))
            Try
                bRet = mGetBouquetServices(bq)
                If Not bRet Then mException = mRequest.Exception
            Catch ex As StatusException
                mException = ex
                bRet = False
            Catch ex As Exception
                ' The message names the bouquet by bq.Name so a failure event says which bouquet's
                ' service list could not be read.
                mException = New StatusException(ex, String.Format("Failed to get list of services for bouquet {0} !", bq.Name))
                bRet = False
            Finally
                If bRet Then
                    bRet = EndCommand()
                Else
                    EndCommand()
                End If
                main.InvokeAction(Of CommandFinishedEventArgs)(AddressOf OnCommandFinished, New CommandFinishedEventArgs(mCommand, bq, mException, mBox, bRet))
            End Try
            Return bRet
        End SyncLock
    End Function
    Public Sub GetBouquetServicesAsync(ByVal bq As Bouquet)
        Dim cb As New AsyncCallback(AddressOf GetBouquetServicesEnded)
        GetBouquetServicesResult = delGetBouquetServices.BeginInvoke(bq, cb, delGetBouquetServices)
    End Sub
    ''' <summary>
    ''' Switches the box to the given channel. The E1 or E2 parser checks the answer, and the
    ''' channel itself is reported back as Result.
    ''' </summary>
    Public Function ZAPService(ByVal ch As Channel)
        SyncLock ThreadLock
            Dim bRet As Boolean = InitCommand(CommandType.ZAP)
            main.InvokeAction(Of CommandStartedEventArgs)(AddressOf OnCommandStarted, New CommandStartedEventArgs(mCommand))
            Try
                bRet = mZAPService(ch)
                If Not bRet Then mException = mRequest.Exception
            Catch ex As StatusException
                mException = ex
                bRet = False
            Catch ex As Exception
                ' The message names the target channel by ch.Name.
                mException = New StatusException(ex, String.Format("Failed to ZAP to service {0} !", ch.Name))
                bRet = False
            Finally
                If bRet Then
                    bRet = EndCommand()
                Else
                    EndCommand()
                End If
                main.InvokeAction(Of CommandFinishedEventArgs)(AddressOf OnCommandFinished, New CommandFinishedEventArgs(mCommand, ch, mException, mBox, bRet))
            End Try
            Return bRet
        End SyncLock
    End Function
    ''' <summary>
    ''' Runs ZAPService on a thread-pool thread; ZAPEnded ends the call and reports any escaped
    ''' exception under CommandType.ZAP.
    ''' </summary>
    Public Sub ZAPAsync(ByVal ch As Channel)
        Dim cb As New AsyncCallback(AddressOf ZAPEnded)
        ZAPResult = delZAP.BeginInvoke(ch, cb, delZAP)
    End Sub
#End Region

#Region "Functions"
    ''' <summary>
    ''' Prepares the shared state for one run. It must come first in every command because it clears
    ''' mException, creates the request on first use and applies the current TimeOut.
    ''' </summary>
    Private Function InitCommand(ByVal ct As CommandType) As Boolean
        ' Once a type is recorded, any other type is refused. ReadSignal followed by ReadSignal
        ' works, but ReadSignal followed by ReadStatus on the same instance throws here; a new
        ' BoxCommand is needed for another type.
        If mCommand <> 0 AndAlso mCommand <> ct Then Throw New StatusException(Nothing, "Unable to change command type!")
        mCommand = ct
        mException = Nothing
        ' Made only on the first command, so later commands reuse this request and its state.
        If IsNothing(mRequest) Then mRequest = New BoxRequest(mBox)
        mRequest.TimeOut = mTimeOut
        Return True
    End Function
    ''' <summary>
    ''' Reports an exception that a background run let out as a failed CommandFinished of the command
    ''' asked for. The thread-pool callback that ends the run has no caller to throw it to.
    ''' </summary>
    Private Sub EndFailed(ByVal ct As CommandType, ByVal ex As Exception)
        ' A StatusException is passed on as it is; any other exception is wrapped so
        ' CommandFinishedEventArgs.Exception keeps its StatusException type.
        Dim failure As StatusException = TryCast(ex, StatusException)
        If IsNothing(failure) Then failure = New StatusException(ex, "Box command failed!")
        ' Result is Nothing and Success False, because the run ended by an exception and produced
        ' no value to return.
        main.InvokeAction(Of CommandFinishedEventArgs)(AddressOf OnCommandFinished, New CommandFinishedEventArgs(ct, Nothing, failure, mBox, False))
    End Sub
    ''' <summary>
    ''' Returns True, so a successful run stays successful when the Finally blocks assign its result
    ''' to bRet.
    ''' </summary>
    Private Function EndCommand() As Boolean
        Return True
    End Function
    Private Function mReadSignalInfo(ByRef Signal As BoxSignal) As Boolean
        ' Enigma 1 selects the E1 routine; every other value, 2 or 0 alike, goes to the E2
        ' routine. The other dispatchers below follow the same rule.
        Select Case mBox.Enigma
            Case 1
                Return mReadE1Signal(Signal)
            Case Else
                Return mReadE2Signal(Signal)
        End Select
    End Function
    ''' <summary>
    ''' The E2 branch makes three requests, while E1 reads one status page.
    ''' </summary>
    Private Function mReadStatusInfo(ByRef Status As BoxStatus) As Boolean
        Select Case mBox.Enigma
            Case 1
                Return mReadE1Status(Status)
            Case Else
                Return mReadE2Status(Status)
        End Select
    End Function
    Private Function mWakeUp() As Boolean
        Select Case mBox.Enigma
            Case 1
                Return mWakeUpE1()
            Case Else
                Return mWakeUpE2()
        End Select
    End Function
    Private Function mStandby() As Boolean
        Select Case mBox.Enigma
            Case 1
                Return mSetE1Standby()
            Case Else
                Return mSetE2Standby()
        End Select
    End Function
    Private Function mSetVolume(ByVal Level As Integer) As Boolean
        Select Case mBox.Enigma
            Case 1
                Return mSetE1Volume(Level)
            Case Else
                Return mSetE2Volume(Level)
        End Select
    End Function
    Private Function mSetMute() As Boolean
        Select Case mBox.Enigma
            Case 1
                Return mSetE1Mute()
            Case Else
                Return mSetE2Mute()
        End Select
    End Function
    Private Function mRCCommand(ByVal Code As Links.RCCommandCode) As Boolean
        Select Case mBox.Enigma
            Case 1
                Return mRCCommandE1(Code)
            Case Else
                Return mRCCommandE2(Code)
        End Select
    End Function
    Private Function mGetCurrentService(ByVal Ch As Channel) As Boolean
        Select Case mBox.Enigma
            Case 1
                Return mGetE1CurrentService(Ch)
            Case Else
                Return mGetE2CurrentService(Ch)
        End Select
    End Function
    ''' <summary>
    ''' ByRef so the list instance the caller created is the one the parser fills.
    ''' </summary>
    Private Function mGetFavoriteTVBouquets(ByRef mBouquets As ComponentModel.BindingList(Of Bouquet)) As Boolean
        Select Case mBox.Enigma
            Case 1
                Return mGetE1FavoriteTVBouquets(mBouquets)
            Case Else
                Return mGetE2FavoriteTVBouquets(mBouquets)
        End Select
    End Function
    Private Function mGetBouquetServices(ByRef bq As Bouquet) As Boolean
        Select Case mBox.Enigma
            Case 1
                Return mE1GetBouquetServices(bq)
            Case Else
                Return mE2GetBouquetServices(bq)
        End Select
    End Function
    Private Function mZAPService(ByVal ch As Channel) As Boolean
        Select Case mBox.Enigma
            Case 1
                Return mZAPE1Service(ch)
            Case Else
                Return mZAPE2Service(ch)
        End Select
    End Function
#Region "E1"
    Private Function mReadE1Signal(ByRef Signal As BoxSignal) As Boolean
        ' Each E1 and E2 routine follows the same shape: open a request path on the shared
        ' mRequest, then let ResponseParser read mRequest.Result; either step failing returns
        ' False.
        If Not mRequest.Open("satFinder") Then Return False
        If Not ResponseParser.ParseE1Signal(mRequest.Result, Signal) Then Return False
        ' An SNR of 0 on the first read triggers a wake-up and one re-read with a fresh BoxSignal.
        ' mWakeupSent is set before the recursive call, so a second SNR of 0 is accepted and the
        ' recursion stops after one level.
        If Signal.SNR = 0 And Not mWakeupSent Then
            mWakeupSent = True
            If Not mWakeUpE1() Then Return False
            ' A fresh object, so values parsed from the first read cannot stay behind when the
            ' second parse fills it; ByRef carries the new object back to ReadSignal.
            Signal = New BoxSignal
            Return mReadE1Signal(Signal)
        End If
        Return True
    End Function
    Private Function mReadE1Status(ByRef Status As BoxStatus) As Boolean
        ' Reads the same status page that mGetE1CurrentService uses; parsing fills the BoxStatus
        ' created in ReadStatus.
        If Not mRequest.Open("data") Then Return False
        If Not ResponseParser.ParseE1Status(mRequest.Result, Status) Then Return False
        Return True
    End Function
    Private Function mWakeUpE1() As Boolean
        ' On E1, success means only that the request opened; the answer is not parsed.
        If Not mRequest.Open("cgi-bin/admin?command=wakeup&requester=webif") Then Return False
        Return True
    End Function
    Private Function mSetE1Standby() As Boolean
        If Not mRequest.Open("cgi-bin/admin?command=standby&requester=webif") Then Return False
        Return True
    End Function
    Private Function mSetE1Volume(ByVal Level As Integer) As Boolean
        ' Level has already been clamped to 0..100 by SetVolume and is appended as text to the
        ' path.
        If Not mRequest.Open("/setVolume?volume=" & Level) Then Return False
        Return True
    End Function
    Private Function mSetE1Mute() As Boolean
        If Not mRequest.Open("setVolume?mute=undefined") Then Return False
        Return True
    End Function
    Private Function mRCCommandE1(ByVal Code As Links.RCCommandCode) As Boolean
        ' The code is appended to the path; success depends only on the request opening.
        If Not mRequest.Open("cgi-bin/rc?" & Code) Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Reuses the status page and copies only the service reference and channel name from the
    ''' parsed status into the caller's Channel.
    ''' </summary>
    Private Function mGetE1CurrentService(ByVal Ch As Channel) As Boolean
        Dim Status As New BoxStatus
        If Not mRequest.Open("data") Then Return False
        If Not ResponseParser.ParseE1Status(mRequest.Result, Status) Then Return False
        Ch.Reference = Status.Reference
        Ch.Name = Status.Channel
        Return True
    End Function
    Private Function mGetE1FavoriteTVBouquets(ByRef mBouquets As ComponentModel.BindingList(Of Bouquet)) As Boolean
        ' Lists the bouquets under a fixed service reference passed as it stands; the parser adds
        ' them to the caller's list.
        If Not mRequest.Open("cgi-bin/getServices?ref=4097:7:0:6:0:0:0:0:0:0:") Then Return False
        If Not ResponseParser.ParseE1Bouquets(mRequest.Result, mBouquets) Then Return False
        Return True
    End Function
    Private Function mE1GetBouquetServices(ByRef bq As Bouquet) As Boolean
        ' The bouquet's own Reference selects which services are listed.
        If Not mRequest.Open("cgi-bin/getServices?ref=" & bq.Reference) Then Return False
        If Not ResponseParser.ParseE1BouquetServices(mRequest.Result, bq) Then Return False
        Return True
    End Function
    Private Function mZAPE1Service(ByVal ch As Channel) As Boolean
        ' The channel's Reference selects the zap target; the parser checks the answer against
        ' that channel.
        If Not mRequest.Open("cgi-bin/zapTo?path=" & ch.Reference) Then Return False
        If Not ResponseParser.ParseE1ZAPService(mRequest.Result, ch) Then Return False
        Return True
    End Function
#End Region

#Region "E2"
    Private Function mReadE2Signal(ByRef Signal As BoxSignal) As Boolean
        If Not mRequest.Open("web/signal") Then Return False
        If Not ResponseParser.ParseE2Signal(mRequest.Result, Signal) Then Return False
        ' An SNR of -1 causes a wake-up and one new read, whose answer stands even when it is -1
        ' again, as it is from an awake box without signal.
        If Signal.SNR = -1 Then ' Wake up box and retry
            ' Wakes through the power state; if the box cannot be woken, the read fails and no
            ' second signal request is sent.
            If Not mWakeUpE2() Then Return False
            ' A fresh object, so nothing from the -1 answer survives into the second parse.
            Signal = New BoxSignal
            If Not mRequest.Open("web/signal") Then Return False
            Return ResponseParser.ParseE2Signal(mRequest.Result, Signal)
        End If
        Return True
    End Function
    Private Function mReadE2Status(ByRef Status As BoxStatus) As Boolean
        Dim sig As New BoxSignal
        Dim ch As New Channel
        Dim CurEvent As String = ""
        Dim Volume As Integer, Mute As Boolean
        ' Order is signal, then volume, then current service, each its own request, and the signal
        ' and service reads may wake the box. Status is written only after all three succeed, so a
        ' failure leaves it unchanged.
        If Not mReadE2Signal(sig) Then Return False
        If Not mGetE2Volume(Volume, Mute) Then Return False
        If Not mGetE2CurrentService(ch) Then Return False
        Status.AGC = sig.AGC
        Status.BER = sig.BER
        Status.dB = sig.dB
        Status.Lock = sig.Lock
        Status.SNR = sig.SNR
        Status.Sync = sig.Sync
        Status.Channel = ch.Name
        Status.Reference = ch.Reference
        ' CurEvent is never passed to a reader here, so CurrentEvent gets its initial value.
        Status.CurrentEvent = CurEvent
        Status.Volume = Volume
        Status.Mute = Mute
        Return True
    End Function
    ''' <summary>
    ''' Standby is True when the parsed power state says the box is in standby; both wake-up and
    ''' standby read it first.
    ''' </summary>
    Private Function mReadE2PowerState(ByRef Standby As Boolean) As Boolean
        If Not mRequest.Open("web/powerstate") Then Return False
        If Not ResponseParser.ParseE2PowerState(mRequest.Result, Standby) Then Return False
        Return True
    End Function
    Private Function mWakeUpE2() As Boolean
        Dim sb As Boolean
        ' Held across reading and changing the power state, so two commands on the same Box cannot
        ' both see standby and both send a change.
        SyncLock mBox.PowerStateLock
            If Not mReadE2PowerState(sb) Then Return False
            If sb Then
                If Not mRequest.Open("web/powerstate?newstate=0") Then Return False
                If Not ResponseParser.ParseE2PowerState(mRequest.Result, sb) Then Return False
                ' Success only when the parsed answer says the box is no longer in standby.
                Return Not sb
            End If
            ' Already awake: nothing is sent and the call succeeds.
            Return True
        End SyncLock
    End Function
    Private Function mSetE2Standby() As Boolean
        Dim sb As Boolean
        SyncLock mBox.PowerStateLock
            If Not mReadE2PowerState(sb) Then Return False
            ' Only a box reported as awake gets a power-state request; one already in standby
            ' counts as success without a request.
            If Not sb Then
                If Not mRequest.Open("web/powerstate?newstate=0") Then Return False
                If Not ResponseParser.ParseE2PowerState(mRequest.Result, sb) Then Return False
                ' Success only when the parsed answer reports standby.
                Return sb
            End If
            Return True
        End SyncLock
    End Function
    Private Function mSetE2Volume(ByVal Level As Integer) As Boolean
        ' The level is appended to the set value, e.g. 42 gives a request path ending in set42.
        If Not mRequest.Open("web/vol?set=set" & Level) Then Return False
        Dim Vol As Integer, Mt As Boolean
        If Not ResponseParser.ParseE2Volume(mRequest.Result, Vol, Mt) Then Return False
        ' Success means the box reports exactly the level asked for: asking for 42 and reading
        ' back 42 gives True, reading back 40 gives False, and ReadStatus-style callers then get
        ' mRequest.Exception.
        Return Vol = Level
    End Function
    ''' <summary>
    ''' Reads the level and mute flag into the caller's variables; mReadE2Status uses it to fill
    ''' Volume and Mute.
    ''' </summary>
    Private Function mGetE2Volume(ByRef Level As Integer, ByRef Mute As Boolean) As Boolean
        If Not mRequest.Open("web/vol") Then Return False
        If Not ResponseParser.ParseE2Volume(mRequest.Result, Level, Mute) Then Return False
        Return True
    End Function
    Private Function mSetE2Mute() As Boolean
        ' The answer only has to parse; Vol and Mt are read and then discarded.
        If Not mRequest.Open("web/vol?set=mute") Then Return False
        Dim Vol As Integer, Mt As Boolean
        If Not ResponseParser.ParseE2Volume(mRequest.Result, Vol, Mt) Then Return False
        Return True
    End Function
    Private Function mRCCommandE2(ByVal Code As Links.RCCommandCode) As Boolean
        ' Unlike E1, the E2 answer must also pass ParseE2RCCommand for the call to succeed.
        If Not mRequest.Open("web/remotecontrol?command=" & Code) Then Return False
        If Not ResponseParser.ParseE2RCCommand(mRequest.Result) Then Return False
        Return True
    End Function
    Private Function mGetE2Current(ByRef Ch As Channel, ByRef CurrentEvent As String) As Boolean
        ' Fills both the channel and the current event from one request through ParseE2Current.
        If Not mRequest.Open("web/getcurrent") Then Return False
        If Not ResponseParser.ParseE2Current(mRequest.Result, Ch, CurrentEvent) Then Return False
        Return True
    End Function
    Private Function mGetE2CurrentService(ByRef Ch As Channel) As Boolean
        ' Used both by GetCurrentService and by mReadE2Status; the "N/A" wake-up below applies to
        ' both.
        If Not mRequest.Open("web/subservices") Then Return False
        If Not ResponseParser.ParseE2CurrentService(mRequest.Result, Ch) Then Return False
        ' "N/A" is taken to mean the box is in standby. The method wakes it and reads once more; that
        ' answer stands even when it is "N/A" again, as it is from an awake box playing no service.
        If Ch.Name = "N/A" Then
            ' Box is in standby. Wake up and try again
            If Not mWakeUpE2() Then Return False
            If Not mRequest.Open("web/subservices") Then Return False
            Return ResponseParser.ParseE2CurrentService(mRequest.Result, Ch)
        End If
        Return True
    End Function
    Private Function mGetE2FavoriteTVBouquets(ByRef mBouquets As ComponentModel.BindingList(Of Bouquet)) As Boolean
        ' Unlike E1, no reference is given in the path; the parser fills the caller's list from
        ' the answer.
        If Not mRequest.Open("web/getservices") Then Return False
        If Not ResponseParser.ParseE2Bouquets(mRequest.Result, mBouquets) Then Return False
        Return True
    End Function
    Private Function mE2GetBouquetServices(ByRef bq As Bouquet) As Boolean
        ' The bouquet's Reference selects the services listed; the parser fills the same Bouquet
        ' object.
        If Not mRequest.Open("web/getservices?sRef=" & bq.Reference) Then Return False
        If Not ResponseParser.ParseE2BouquetServices(mRequest.Result, bq) Then Return False
        Return True
    End Function
    Private Function mZAPE2Service(ByVal ch As Channel) As Boolean
        ' The channel's Reference picks the target service; the parser checks the answer against
        ' that channel.
        If Not mRequest.Open("web/zap?sRef=" & ch.Reference) Then Return False
        If Not ResponseParser.ParseE2ZAPService(mRequest.Result, ch) Then Return False
        Return True
    End Function
#End Region
#End Region
End Class
