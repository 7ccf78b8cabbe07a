' Box represents one networked receiver. It holds the connection settings, caches the latest
' status, signal, current channel and bouquet list, and republishes changes as its own events. A
' Monitor built around this instance pushes status, signal and channel reads into the handlers
' below. Each user action creates a fresh BoxCommand whose CommandFinished handler updates the
' cache or asks the monitor to refresh. StartMonitor needs Host and Enigma to be set first.
' ReloadBouquet only merges into the stored list after ReloadBouquets has filled it.
Option Strict On
Option Explicit On
Imports System.ComponentModel
Imports System.Net
Imports System.Threading

Public Class Box

  ''' <summary>
  ''' Every event follows one pattern: a Protected Overridable On method that raises it, plus a
  ''' nested EventArgs subclass whose payload is a ReadOnly field set once in the constructor.
  ''' </summary>
  Public Event StatusChanged As EventHandler(Of StatusChangedEventArgs)
  Protected Overridable Sub OnStatusChanged(ByVal e As StatusChangedEventArgs)
    RaiseEvent StatusChanged(Me, e)
  End Sub
  Public Class StatusChangedEventArgs
    Inherits EventArgs
    Public ReadOnly Status As BoxStatus
    Public Sub New(ByVal _Status As BoxStatus)
      Status = _Status
    End Sub
  End Class
  Public Event SignalChanged As EventHandler(Of SignalChangedEventArgs)
  Protected Overridable Sub OnSignalChanged(ByVal e As SignalChangedEventArgs)
    RaiseEvent SignalChanged(Me, e)
  End Sub
  Public Class SignalChangedEventArgs
    Inherits EventArgs
    Public ReadOnly Signal As BoxSignal
    Public Sub New(ByVal _Signal As BoxSignal)
      Signal = _Signal
    End Sub
  End Class
  Public Event ExceptionRaised As EventHandler(Of ExceptionRaisedEventArgs)
  Protected Overridable Sub OnExceptionRaised(ByVal e As ExceptionRaisedEventArgs)
    RaiseEvent ExceptionRaised(Me, e)
  End Sub
  Public Class ExceptionRaisedEventArgs
    Inherits EventArgs
    Public ReadOnly Exception As StatusException
    Public Sub New(ByVal ex As StatusException)
      Exception = ex
    End Sub
  End Class
  Public Event CurrentChannelChanged As EventHandler(Of CurrentChannelEventArgs)
  Protected Overridable Sub OnCurrentChannelChanged(ByVal e As CurrentChannelEventArgs)
    RaiseEvent CurrentChannelChanged(Me, e)
  End Sub
  Public Class CurrentChannelEventArgs
    Inherits EventArgs
    Public ReadOnly Ch As Channel
    Public Sub New(ByVal _Ch As Channel)
      Ch = _Ch
    End Sub
  End Class
  Public Event BouquetsReloaded As EventHandler(Of BouquetsReloadedEventArgs)
  Protected Overridable Sub OnBouquetsReloaded(ByVal e As BouquetsReloadedEventArgs)
    RaiseEvent BouquetsReloaded(Me, e)
  End Sub
  Public Class BouquetsReloadedEventArgs
    Inherits EventArgs
    Public ReadOnly Bouquets As BindingList(Of Bouquet)
    Public Sub New(ByVal mBouquets As BindingList(Of Bouquet))
      Bouquets = mBouquets
    End Sub
  End Class
  Public Event BouquetServicesReloaded As EventHandler(Of BouquetServicesReloadedEventArgs)
  Protected Overridable Sub OnBouquetServicesReloaded(ByVal e As BouquetServicesReloadedEventArgs)
    RaiseEvent BouquetServicesReloaded(Me, e)
  End Sub
  Public Class BouquetServicesReloadedEventArgs
    Inherits EventArgs
    Public ReadOnly Bq As Bouquet
    Public Sub New(ByVal mBq As Bouquet)
      Bq = mBq
    End Sub
  End Class
  ''' <summary>
  ''' Zero means no version has been chosen yet, and Connect refuses to proceed while it stays zero.
  ''' </summary>
  Private mEnigma As Integer = 0
  Public Property Enigma As Integer
    Get
      Return mEnigma
    End Get
    Set(ByVal value As Integer)
      ' Only 1 and 2 are accepted; any other value throws and leaves mEnigma unchanged.
      Select Case value
        Case 1
          mEnigma = 1
          Exit Select
        Case 2
          mEnigma = 2
          Exit Select
        Case Else
          Throw New StatusException(Nothing, "Invalid Enigma type!")
      End Select
    End Set
  End Property
  Private mName As String
  Public Property Name As String
    Get
      Return mName
    End Get
    Set(ByVal value As String)
      mName = value
    End Set
  End Property
  Private mHost As String
  Public Property Host As String
    Get
      Return mHost
    End Get
    Set(ByVal value As String)
      mHost = value
    End Set
  End Property
  Private mUsername As String = "root"
  Public Property Username As String
    Get
      Return mUsername
    End Get
    Set(ByVal value As String)
      mUsername = value
    End Set
  End Property
  Private mPassword As String = "dreambox"
  Public Property Password As String
    Get
      Return mPassword
    End Get
    Set(ByVal value As String)
      mPassword = value
    End Set
  End Property
  Private mPort As Integer = 80
  Public Property Port As Integer
    Get
      Return mPort
    End Get
    Set(ByVal value As Integer)
      If Port > 23 AndAlso Port < 65000 Then
        mPort = value
      Else
        Throw New StatusException(Nothing, "Invalid port value!")
      End If
    End Set
  End Property
  ''' <summary>
  ''' Stays Nothing until the first StatusRead. Later reads replace the whole object rather than
  ''' mutating it, so a BoxStatus handed out earlier keeps its old values.
  ''' </summary>
  Private mStatus As BoxStatus
  Public ReadOnly Property Status As BoxStatus
    Get
      Return mStatus
    End Get
  End Property
  Private mSignal As BoxSignal
  ''' <summary>
  ''' Set and cleared by the monitor's start and finish events, not by StartMonitor itself, so it
  ''' lags the call until the monitor reports.
  ''' </summary>
  Private mIsMonitoring As Boolean
  Public ReadOnly Property IsMonitoring As Boolean
    Get
      Return mIsMonitoring
    End Get
  End Property
  ''' <summary>
  ''' Created during field initialization with this instance passed in. WithEvents lets the Handles
  ''' clauses below bind to it without AddHandler.
  ''' </summary>
  Private WithEvents mMonitor As Monitor = New Monitor(Me)
  Public ReadOnly Property Monitor As Monitor
    Get
      Return Me.mMonitor
    End Get
  End Property
  Private mChannel As Channel
  Public ReadOnly Property CurrentChannel As Channel
    Get
      Return mChannel
    End Get
  End Property
  Private mBouquets As BindingList(Of Bouquet)
  Public ReadOnly Property Bouquets As BindingList(Of Bouquet)
    Get
      Return mBouquets
    End Get
  End Property
  Private mCurrentBouquet As Bouquet
  Public PowerStateLock As Object = New Object()
  ''' <summary>
  ''' Checks only, in this order: host present, host resolvable by DNS, Enigma chosen. It either
  ''' returns True or throws a StatusException on the first failure; no session is opened here.
  ''' </summary>
  Private Function Connect() As Boolean
    If IsNothing(mHost) Then
      Throw New StatusException(Nothing, "Please specify valid address to connect to!")
    ElseIf Not IsValidHostname(mHost) Then
      Throw New StatusException(Nothing, "Unable to resolve " + mHost)
    ElseIf mEnigma = 0 Then
      Throw New StatusException(Nothing, "Please specify Enigma version!")
    End If
    Return True
  End Function
  ''' <summary>
  ''' Any exception from the DNS lookup, such as an unknown name, yields False instead of
  ''' propagating.
  ''' </summary>
  Private Function IsValidHostname(ByVal hst As String) As Boolean
    Dim hostName As String = ""
    Try
      hostName = Dns.GetHostEntry(hst).HostName
    Catch ex As Exception
      Return False
    End Try
    If Not IsNothing(hostName) Then
      Return True
    End If
    Return False
  End Function
  
#Region "Exec"
  
  ''' <summary>
  ''' Each call builds its own BoxCommand and attaches the handler before starting it, so the
  ''' completion cannot fire unobserved. The result lands in ReloadBouquets_Finished, which replaces
  ''' the whole Bouquets list.
  ''' </summary>
  Public Sub ReloadBouquets()
    
    Dim mComm As BoxCommand = New BoxCommand(Me)
    AddHandler mComm.CommandFinished, AddressOf ReloadBouquets_Finished
    mComm.GetFavoriteTVBouquetsAsync()
  End Sub
  Public Sub ReloadBouquet(ByVal bq As Bouquet)
    ' A null bouquet is ignored without raising anything.
    If IsNothing(bq) Then
      Return
    End If
    Dim mComm As BoxCommand = New BoxCommand(Me)
    AddHandler mComm.CommandFinished, AddressOf ReloadBouquetServices_Finished
    mComm.GetBouquetServicesAsync(bq)
  End Sub
  Public Sub ZAP(ByVal ch As Channel)
    If IsNothing(ch) Then
      Return
    End If
    ' Entries flagged as markers are skipped, so no command is sent for them.
    If ch.Marker Then
      ' cannot zap on this
      Return
    End If
    Dim mComm As BoxCommand = New BoxCommand(Me)
    AddHandler mComm.CommandFinished, AddressOf ZAPFinished
    mComm.ZAPAsync(ch)
  End Sub
  ''' <summary>
  ''' Validation failures are reported through ExceptionRaised rather than thrown to the caller, and
  ''' in that case the monitor is never started.
  ''' </summary>
  Public Sub StartMonitor()
    Try
      Connect()
    Catch ex As StatusException
      InvokeAction(Of Box.ExceptionRaisedEventArgs)(AddressOf OnExceptionRaised, New Box.ExceptionRaisedEventArgs(ex))
      Return
    End Try
    mMonitor.Start()
  End Sub
  ''' <summary>
  ''' The flag is cleared at once instead of waiting for MonitorFinished, so Box_CommandFinished
  ''' stops requesting refreshes immediately.
  ''' </summary>
  Public Sub StopMonitor()
    mMonitor.Cancel()
    mIsMonitoring = False
  End Sub
  ''' <summary>
  ''' The volume, mute and power commands all finish in Box_CommandFinished. That handler ignores
  ''' success and failure and only triggers a status refresh while monitoring.
  ''' </summary>
  Public Sub VolumeUp()
    Dim mComm As BoxCommand = New BoxCommand(Me)
    AddHandler mComm.CommandFinished, AddressOf Box_CommandFinished
    mComm.RCCommandAsync(Links.RCCommandCode.VolumeUp)
  End Sub
  Public Sub VolumeDown()
    Dim mComm As BoxCommand = New BoxCommand(Me)
    AddHandler mComm.CommandFinished, AddressOf Box_CommandFinished
    mComm.RCCommandAsync(Links.RCCommandCode.VolumeDown)
  End Sub
  Public Sub SetVolume(ByVal Level As Integer)
    Dim mComm As BoxCommand = New BoxCommand(Me)
    AddHandler mComm.CommandFinished, AddressOf Box_CommandFinished
    mComm.SetVolumeAsync(Level)
  End Sub
  Public Sub Mute()
    Dim mComm As BoxCommand = New BoxCommand(Me)
    AddHandler mComm.CommandFinished, AddressOf Box_CommandFinished
    mComm.SetMuteAsync()
  End Sub
  Public Sub Wakeup()
    Dim mComm As BoxCommand = New BoxCommand(Me)
    AddHandler mComm.CommandFinished, AddressOf Box_CommandFinished
    mComm.WakeUpAsync()
  End Sub
  Public Sub Standby()
    Dim mComm As BoxCommand = New BoxCommand(Me)
    AddHandler mComm.CommandFinished, AddressOf Box_CommandFinished
    mComm.StandbyAsync()
  End Sub
  ''' <summary>
  ''' Both refresh calls go straight to the monitor, and their results arrive through the StatusRead
  ''' and CurrentChannelRead handlers.
  ''' </summary>
  Public Sub RefreshStatus()
    mMonitor.RefreshStatus()
  End Sub
  Public Sub RefreshCurrentChannel()
    mMonitor.RefreshCurrentChannel()
  End Sub

#End Region
  
#Region "Service/Monitor Threads"  
  
    
  Private Sub mMonitor_CurrentChannelRead(ByVal sender As Object, ByVal e As Monitor.CurrentChannelReadEventArgs) Handles mMonitor.CurrentChannelRead
    Dim c As Channel = e.Ch
    ' CurrentChannelChanged fires only when the reference differs. For example, a read with the
    ' same reference but a new name replaces mChannel silently.
    If IsNothing(mChannel) OrElse mChannel.Reference <> e.Ch.Reference Then
      mChannel = c
      InvokeAction(Of Box.CurrentChannelEventArgs)(AddressOf OnCurrentChannelChanged, New Box.CurrentChannelEventArgs(c))
    Else
      ' The new instance is still stored so its other fields stay current even though no event is
      ' raised.
      mChannel = c
    End If
  End Sub
  Private Sub mMonitor_MonitorFinished(ByVal sender As Object, ByVal e As ESM2.Monitor.MonitorFinishedEventArgs) Handles mMonitor.MonitorFinished
    ' Cleared before the exception is forwarded, so ExceptionRaised handlers already see
    ' IsMonitoring as False.
    mIsMonitoring = False
    If Not IsNothing(e.Exception) Then
      InvokeAction(Of Box.ExceptionRaisedEventArgs)(AddressOf OnExceptionRaised, New Box.ExceptionRaisedEventArgs(e.Exception))
    End If
  End Sub
  Private Sub mMonitor_MonitorStarted(ByVal sender As Object, ByVal e As ESM2.Monitor.MonitorStartedEventArgs) Handles mMonitor.MonitorStarted
    mIsMonitoring = True
  End Sub
  ''' <summary>
  ''' Until StatusRead has stored a status, signal reads leave mStatus as Nothing. After that each
  ''' read stores a new status with the new signal figures and the channel, standby, mute and volume
  ''' of the stored one. SignalChanged is raised in either case.
  ''' </summary>
  Private Sub mMonitor_SignalRead(ByVal sender As Object, ByVal e As Monitor.SignalReadEventArgs) Handles mMonitor.SignalRead
    ' The raw signal is kept whether or not a status exists yet.
    mSignal = e.Signal
    If Not IsNothing(mStatus) Then
      Dim old As BoxStatus = mStatus
      ' A new object is built instead of editing the old one, so a status already passed to
      ' StatusChanged handlers is not altered underneath them.
      mStatus = New BoxStatus()
      mStatus.Channel = old.Channel
      mStatus.Reference = old.Reference
      mStatus.CurrentEvent = old.CurrentEvent
      mStatus.Standby = old.Standby
      mStatus.Mute = old.Mute
      mStatus.Volume = old.Volume
      mStatus.AGC = e.Signal.AGC
      mStatus.BER = e.Signal.BER
      mStatus.dB = e.Signal.dB
      mStatus.Lock = e.Signal.Lock
      mStatus.SNR = e.Signal.SNR
      mStatus.Sync = e.Signal.Sync
    End If
    InvokeAction(Of Box.SignalChangedEventArgs)(AddressOf OnSignalChanged, New Box.SignalChangedEventArgs(e.Signal))
  End Sub
  ''' <summary>
  ''' Rebuilds mChannel from the status's name and reference as a fresh Channel. This overwrites any
  ''' channel set by ZAP or CurrentChannelRead without raising CurrentChannelChanged; only
  ''' StatusChanged is raised.
  ''' </summary>
  Private Sub mMonitor_StatusRead(ByVal sender As Object, ByVal e As Monitor.StatusReadEventArgs) Handles mMonitor.StatusRead
    mStatus = e.Status
    mChannel = New Channel()
    mChannel.Name = mStatus.Channel
    mChannel.Reference = mStatus.Reference
    InvokeAction(Of Box.StatusChangedEventArgs)(AddressOf OnStatusChanged, New Box.StatusChangedEventArgs(e.Status))
  End Sub
  ''' <summary>
  ''' Shared by every fire-and-forget command, and the event arguments are not inspected.
  ''' </summary>
  Private Sub Box_CommandFinished(ByVal sender As Object, ByVal e As BoxCommand.CommandFinishedEventArgs)
    If mIsMonitoring Then
      mMonitor.RefreshStatus()
    End If
  End Sub
  Private Sub ReloadBouquets_Finished(ByVal sender As Object, ByVal e As BoxCommand.CommandFinishedEventArgs)
    ' The command type is checked so this handler ignores completions of any other kind. A failure
    ' that carries no exception is dropped silently.
    If Not e.Command = BoxCommand.CommandType.GetFavoriteTVBouquets Then
      Return
    End If
    If Not e.Success Then
      If Not IsNothing(e.Exception) Then
        InvokeAction(Of Box.ExceptionRaisedEventArgs)(AddressOf OnExceptionRaised, New Box.ExceptionRaisedEventArgs(e.Exception))
      End If
    Else
      ' DirectCast throws if the result is not a bouquet list. The event carries the same list
      ' instance that Bouquets now returns.
      mBouquets = DirectCast(e.Result, BindingList(Of Bouquet))
      InvokeAction(Of Box.BouquetsReloadedEventArgs)(AddressOf OnBouquetsReloaded, New Box.BouquetsReloadedEventArgs(mBouquets))
    End If
  End Sub
  Private Sub ReloadBouquetServices_Finished(ByVal sender As Object, ByVal e As BoxCommand.CommandFinishedEventArgs)
    If Not e.Command = BoxCommand.CommandType.GetBouquetServices Then
      Return
    End If
    If Not e.Success Then
      If Not IsNothing(e.Exception) Then
        InvokeAction(Of Box.ExceptionRaisedEventArgs)(AddressOf OnExceptionRaised, New Box.ExceptionRaisedEventArgs(e.Exception))
      End If
    Else
      ' The cast assumes a successful GetBouquetServices always returns a Bouquet.
      Dim bq As Bouquet = DirectCast(e.Result, Bouquet)
      ' Channels are copied into the instance already held in Bouquets, matched by Reference, so
      ' anything bound to that list sees them. If no list is loaded yet or no entry matches,
      ' nothing is stored, but the event is still raised with the loaded bouquet.
      If Not IsNothing(mBouquets) Then
        For Each i As Bouquet In mBouquets
          If i.Reference = bq.Reference Then
            i.Channels = bq.Channels
            Exit For
          End If
        Next
      End If
      InvokeAction(Of Box.BouquetServicesReloadedEventArgs)(AddressOf OnBouquetServicesReloaded, New Box.BouquetServicesReloadedEventArgs(bq))
    End If
  End Sub
  ''' <summary>
  ''' Mirrors mMonitor_CurrentChannelRead: the confirmed channel is stored either way, but
  ''' CurrentChannelChanged fires only when the reference actually changes.
  ''' </summary>
  Private Sub ZAPFinished(ByVal sender As Object, ByVal e As BoxCommand.CommandFinishedEventArgs)
    If Not e.Command = BoxCommand.CommandType.ZAP Then
      Return
    End If
    If Not e.Success Then
      If Not IsNothing(e.Exception) Then
        InvokeAction(Of Box.ExceptionRaisedEventArgs)(AddressOf OnExceptionRaised, New Box.ExceptionRaisedEventArgs(e.Exception))
      End If
    Else
      Dim c As Channel = DirectCast(e.Result, Channel)
      If IsNothing(mChannel) OrElse mChannel.Reference <> c.Reference Then
        mChannel = c
        InvokeAction(Of Box.CurrentChannelEventArgs)(AddressOf OnCurrentChannelChanged, New Box.CurrentChannelEventArgs(c))
      Else
        mChannel = c
      End If
    End If
  End Sub
  
#End Region

End Class
