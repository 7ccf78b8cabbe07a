Imports System.Threading

''' <summary>
''' The background poller of one Box. On its own thread, until cancelled, it reads the signal about
''' once a second, and the status or the current service when RefreshStatus or RefreshCurrentChannel
''' has asked for it. Each kind of read has its own BoxCommand, since a command is tied to its first
''' type. A failed read ends the loop with MonitorFinished carrying that read's exception. Creating a
''' Monitor starts nothing.
''' </summary>
Public Class Monitor

  Public Event MonitorStarted As EventHandler(Of MonitorStartedEventArgs)
  Public Class MonitorStartedEventArgs
    Inherits EventArgs
  End Class
  Public Event MonitorFinished As EventHandler(Of MonitorFinishedEventArgs)
  Public Class MonitorFinishedEventArgs
    Inherits EventArgs
    ''' <summary>Nothing when the monitor was cancelled.</summary>
    Public ReadOnly Exception As StatusException
    Public Sub New(ByVal ex As StatusException)
      Exception = ex
    End Sub
  End Class
  Public Event SignalRead As EventHandler(Of SignalReadEventArgs)
  Public Class SignalReadEventArgs
    Inherits EventArgs
    Public ReadOnly Signal As BoxSignal
    Public Sub New(ByVal _Signal As BoxSignal)
      Signal = _Signal
    End Sub
  End Class
  Public Event StatusRead As EventHandler(Of StatusReadEventArgs)
  Public Class StatusReadEventArgs
    Inherits EventArgs
    Public ReadOnly Status As BoxStatus
    Public Sub New(ByVal _Status As BoxStatus)
      Status = _Status
    End Sub
  End Class
  Public Event CurrentChannelRead As EventHandler(Of CurrentChannelReadEventArgs)
  Public Class CurrentChannelReadEventArgs
    Inherits EventArgs
    Public ReadOnly Ch As Channel
    Public Sub New(ByVal _Ch As Channel)
      Ch = _Ch
    End Sub
  End Class

  Private mThread As Thread
  Private mCancelled As Boolean
  Private mStatusAsked As Boolean
  Private mChannelAsked As Boolean
  Private ReadOnly mWake As New AutoResetEvent(False)
  Private WithEvents mSignalCommand As BoxCommand
  Private WithEvents mStatusCommand As BoxCommand
  Private WithEvents mChannelCommand As BoxCommand

  Public Sub New(ByVal b As Box)
    mSignalCommand = New BoxCommand(b)
    mStatusCommand = New BoxCommand(b)
    mChannelCommand = New BoxCommand(b)
  End Sub

  Public Sub Start()
    If Not IsNothing(mThread) AndAlso mThread.IsAlive Then Return
    mCancelled = False
    mThread = New Thread(AddressOf Run)
    mThread.IsBackground = True
    mThread.Start()
  End Sub
  Public Sub Cancel()
    mCancelled = True
    mWake.Set()
  End Sub
  ''' <summary>A request made before Start is served by the first round.</summary>
  Public Sub RefreshStatus()
    mStatusAsked = True
    mWake.Set()
  End Sub
  Public Sub RefreshCurrentChannel()
    mChannelAsked = True
    mWake.Set()
  End Sub

  ''' <summary>
  ''' A read that fails returns here without MonitorFinished: Command_Finished raises it with the
  ''' read's exception.
  ''' </summary>
  Private Sub Run()
    RaiseEvent MonitorStarted(Me, New MonitorStartedEventArgs())
    Do Until mCancelled
      If mChannelAsked Then
        mChannelAsked = False
        If Not mChannelCommand.GetCurrentService() Then Return
      End If
      If mStatusAsked Then
        mStatusAsked = False
        If Not mStatusCommand.ReadStatus() Then Return
      End If
      If Not mSignalCommand.ReadSignal() Then Return
      mWake.WaitOne(1000)
    Loop
    RaiseEvent MonitorFinished(Me, New MonitorFinishedEventArgs(Nothing))
  End Sub

  Private Sub Command_Finished(ByVal sender As Object, ByVal e As BoxCommand.CommandFinishedEventArgs) Handles mSignalCommand.CommandFinished, mStatusCommand.CommandFinished, mChannelCommand.CommandFinished
    If Not e.Success Then
      mCancelled = True
      RaiseEvent MonitorFinished(Me, New MonitorFinishedEventArgs(e.Exception))
      Return
    End If
    Select Case e.Command
      Case BoxCommand.CommandType.ReadSignal
        RaiseEvent SignalRead(Me, New SignalReadEventArgs(DirectCast(e.Result, BoxSignal)))
      Case BoxCommand.CommandType.ReadStatus
        RaiseEvent StatusRead(Me, New StatusReadEventArgs(DirectCast(e.Result, BoxStatus)))
      Case BoxCommand.CommandType.CurrentService
        RaiseEvent CurrentChannelRead(Me, New CurrentChannelReadEventArgs(DirectCast(e.Result, Channel)))
    End Select
  End Sub

End Class
