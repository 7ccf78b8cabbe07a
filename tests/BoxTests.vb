Imports System.Collections.Concurrent

''' <summary>
''' Box, its Monitor, BoxCommand, BoxRequest and ResponseParser against the receiver stand-in, for an
''' Enigma 1 and an Enigma 2 receiver.
''' </summary>
Public Class BoxTests
    Implements IDisposable

    ''' <summary>
    ''' Receiver server that Connect or ShowMainWindow starts on a free port with the data of
    ''' receiver.txt; the expected names and figures asserted below come from that data, and Dispose
    ''' stops it last.
    ''' </summary>
    Private mReceiver As Receiver.Receiver
    Private mBox As Box
    ''' <summary>
    ''' Filled by the handlers that Watch attaches, so each queue only grows during a test;
    ''' assertions read their counts inside WaitFor polls, or compare a count taken earlier with a
    ''' later one.
    ''' </summary>
    Private ReadOnly Signals As New ConcurrentQueue(Of BoxSignal)
    Private ReadOnly Channels As New ConcurrentQueue(Of Channel)
    Private ReadOnly Statuses As New ConcurrentQueue(Of BoxStatus)
    Private ReadOnly Errors As New ConcurrentQueue(Of StatusException)
    ''' <summary>
    ''' Set only by ShowMainWindow, together with mBoxes, which is why Dispose disposes mBoxes only
    ''' inside the window branch.
    ''' </summary>
    Private mWindow As frmSignalMeter
    Private mBoxes As MessageBoxCloser

    ''' <summary>
    ''' StartReceiver fills port through its ByRef argument, so the box is built for the same Enigma
    ''' type and port as the receiver, which is already listening when the box exists.
    ''' </summary>
    Private Sub Connect(ByVal Enigma As Integer)
        Dim port As Integer
        mReceiver = StartReceiver(Enigma, port)
        mBox = Watch(NewBox(Enigma, port))
    End Sub

    ''' <summary>
    ''' Returns the box it was given so that it can wrap NewBox in one expression; each of the four
    ''' events feeds one queue.
    ''' </summary>
    Private Function Watch(ByVal b As Box) As Box
        AddHandler b.SignalChanged, Sub(s, e) Signals.Enqueue(e.Signal)
        AddHandler b.CurrentChannelChanged, Sub(s, e) Channels.Enqueue(e.Ch)
        AddHandler b.StatusChanged, Sub(s, e) Statuses.Enqueue(e.Status)
        AddHandler b.ExceptionRaised, Sub(s, e) Errors.Enqueue(e.Exception)
        Return b
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If mWindow IsNot Nothing Then
            ' Disconnected first, so that no monitor of a failed test runs on into a message box.
            If mWindow.dream IsNot Nothing Then mWindow.btnConnect.PerformClick()
            ' Close hides the window; Dispose then frees it before the message box closer's timer
            ' is disposed.
            mWindow.Close()
            mWindow.Dispose()
            mBoxes.Dispose()
        End If
        ' Stopped even when a test never started the monitor, and before the receiver goes away.
        If mBox IsNot Nothing Then mBox.StopMonitor()
        If mReceiver IsNot Nothing Then mReceiver.Stop()
    End Sub

    ''' <summary>
    ''' Two readings prove that the monitor polls more than once; after StopMonitor, exactly one
    ''' MonitorFinished without an exception, and 1.5 seconds with no new reading, prove that
    ''' polling ended rather than merely reporting its end.
    ''' </summary>
    <Fact>
    Public Sub MonitorPollsUntilCancelled()
        Connect(2)
        Dim finished As New ConcurrentQueue(Of Monitor.MonitorFinishedEventArgs)
        AddHandler mBox.Monitor.MonitorFinished, Sub(s, e) finished.Enqueue(e)
        mBox.StartMonitor()
        Assert.True(WaitFor(Function() Signals.Count >= 2 AndAlso mBox.IsMonitoring))
        mBox.StopMonitor()
        Assert.True(WaitFor(Function() finished.Count = 1))
        Assert.Null(finished.Single().Exception)
        ' Count taken after MonitorFinished, so any reading after this point would come from a
        ' poll that outlived the stop.
        Dim count As Integer = Signals.Count
        Threading.Thread.Sleep(1500)
        Assert.Equal(count, Signals.Count)
        Assert.Empty(Errors)
    End Sub

    ''' <summary>
    ''' The three requests are issued without waiting between them, and a single WaitFor accepts
    ''' their results in any order; the theory runs once for Enigma 1 and once for Enigma 2.
    ''' </summary>
    <Theory, InlineData(1), InlineData(2)>
    Public Sub ConnectSequenceReportsBouquetsChannelAndSignal(ByVal Enigma As Integer)
        Connect(Enigma)
        Dim bouquets As ComponentModel.BindingList(Of Bouquet) = Nothing
        AddHandler mBox.BouquetsReloaded, Sub(s, e) bouquets = e.Bouquets
        mBox.RefreshCurrentChannel()
        mBox.ReloadBouquets()
        mBox.StartMonitor()

        Assert.True(WaitFor(Function() bouquets IsNot Nothing AndAlso Channels.Count > 0 AndAlso Signals.Count > 0))
        Assert.Equal({"Favourites (TV)", "News"}, bouquets.Select(Function(b) b.Name))
        Assert.Equal(mReceiver.Bouquets(1).Reference, bouquets(1).Reference)
        Assert.Equal("Das Erste HD", Channels.Single().Name)
        Assert.Equal("Das Erste HD", mBox.CurrentChannel.Name)
        Dim sig As BoxSignal = Signals.First()
        Assert.Equal(78, sig.SNR)
        Assert.Equal(12D, sig.dB)
        Assert.True(sig.Lock)
        ' AGC and BER are checked only for Enigma 2; the Enigma 1 reading is asserted on SNR, dB
        ' and lock alone.
        If Enigma = 2 Then
            Assert.Equal(85, sig.AGC)
            Assert.Equal(0, sig.BER)
        End If
        Assert.Empty(Errors)
    End Sub

    <Theory, InlineData(1), InlineData(2)>
    Public Sub BouquetServicesAreListedWithSeparatorsMarked(ByVal Enigma As Integer)
        Connect(Enigma)
        Dim bouquets As ComponentModel.BindingList(Of Bouquet) = Nothing
        Dim loaded As Bouquet = Nothing
        AddHandler mBox.BouquetsReloaded, Sub(s, e) bouquets = e.Bouquets
        AddHandler mBox.BouquetServicesReloaded, Sub(s, e) loaded = e.Bq
        ' A bouquet asked for before any list is loaded is reported all the same.
        mBox.ReloadBouquet(New Bouquet With {.Reference = mReceiver.Bouquets(1).Reference})
        Assert.True(WaitFor(Function() loaded IsNot Nothing))
        Assert.Equal(mReceiver.Bouquets(1).Services.Count, loaded.Channels.Count)
        ' Cleared so that the next WaitFor waits for the event of the second ReloadBouquet, not
        ' the one already seen.
        loaded = Nothing
        mBox.ReloadBouquets()
        Assert.True(WaitFor(Function() bouquets IsNot Nothing))
        mBox.ReloadBouquet(bouquets(0))
        Assert.True(WaitFor(Function() loaded IsNot Nothing))

        ' Entries 0 and 3 are separators, so Marker reads True, False, False, True, False, and the
        ' service at index 2 keeps its reference.
        Assert.Equal({"Public", "Das Erste HD", "ZDF HD", "Weak", "Weak Channel"}, loaded.Channels.Select(Function(c) c.Name))
        Assert.Equal({True, False, False, True, False}, loaded.Channels.Select(Function(c) c.Marker))
        Assert.Equal(mReceiver.Bouquets(0).Services(2).Reference, loaded.Channels(2).Reference)
        ' Same instance: the loaded list is the one stored in the box's own bouquet, not a copy of
        ' it.
        Assert.Same(loaded.Channels, mBox.Bouquets(0).Channels)
    End Sub

    ''' <summary>
    ''' The first ZAP carries Marker = True and must not tune; Channels.Single then shows that only
    ''' the second ZAP raised CurrentChannelChanged.
    ''' </summary>
    <Theory, InlineData(1), InlineData(2)>
    Public Sub ZapTunesThePickedServiceButNotASeparator(ByVal Enigma As Integer)
        Connect(Enigma)
        Dim services As List(Of Receiver.Receiver.Service) = mReceiver.Bouquets(0).Services
        mBox.ZAP(New Channel(services(0).Name, services(0).Reference) With {.Marker = True})
        mBox.ZAP(New Channel(services(2).Name, services(2).Reference))

        Assert.True(WaitFor(Function() Channels.Count > 0))
        Assert.Equal("ZDF HD", mReceiver.Tuned.Name)
        Assert.Equal("ZDF HD", Channels.Single().Name)
        Assert.Equal(services(2).Reference, mBox.CurrentChannel.Reference)
    End Sub

    ''' <summary>
    ''' Each WaitFor lets the previous change reach the receiver before the next call; the volume
    ''' steps 30, then up to 35, then down twice to 25, so each step is 5.
    ''' </summary>
    <Theory, InlineData(1), InlineData(2)>
    Public Sub ControlCallsChangeTheReceiverAndStatusReportsIt(ByVal Enigma As Integer)
        Connect(Enigma)
        mBox.Standby()
        Assert.True(WaitFor(Function() mReceiver.Standby))
        mBox.Wakeup()
        Assert.True(WaitFor(Function() Not mReceiver.Standby))
        mBox.SetVolume(30)
        Assert.True(WaitFor(Function() mReceiver.Volume = 30))
        mBox.VolumeUp()
        Assert.True(WaitFor(Function() mReceiver.Volume = 35))
        mBox.VolumeDown()
        mBox.VolumeDown()
        Assert.True(WaitFor(Function() mReceiver.Volume = 25))
        mBox.Mute()
        Assert.True(WaitFor(Function() mReceiver.Muted))

        ' StartMonitor runs before RefreshStatus, and the first status then reports the 25, mute,
        ' awake and channel that the calls above set.
        mBox.StartMonitor()
        mBox.RefreshStatus()
        Assert.True(WaitFor(Function() Statuses.Count > 0))
        Dim st As BoxStatus = Statuses.First()
        Assert.Equal(25, st.Volume)
        Assert.True(st.Mute)
        Assert.False(st.Standby)
        Assert.Equal("Das Erste HD", st.Channel)
        ' The signal reads that follow keep the rest of the status.
        Dim count As Integer = Signals.Count
        Assert.True(WaitFor(Function() Signals.Count > count))
        Assert.Equal("Das Erste HD", mBox.Status.Channel)
        Assert.Equal(25, mBox.Status.Volume)
        Assert.Empty(Errors)

        ' The setter checks the range on its own: 101 throws a StatusException, while 40 is
        ' stored.
        Assert.Throws(Of StatusException)(Sub() st.Volume = 101)
        st.Volume = 40
        Assert.Equal(40, st.Volume)
    End Sub

    ''' <summary>
    ''' Standby is set on the receiver directly, not through the box, so only the signal read itself
    ''' can have woken it, and the first reading still carries SNR 78.
    ''' </summary>
    <Theory, InlineData(1), InlineData(2)>
    Public Sub SignalReadWakesAReceiverInStandby(ByVal Enigma As Integer)
        Connect(Enigma)
        mReceiver.Standby = True
        mBox.StartMonitor()
        Assert.True(WaitFor(Function() Signals.Count > 0))
        Assert.False(mReceiver.Standby)
        Assert.Equal(78, Signals.First().SNR)
    End Sub

    <Fact>
    Public Sub AnAwakeReceiverWithoutSignalOrServiceIsReportedSo()
        Connect(2)
        ' Playing a recording: no service and no signal figures, though not in standby.
        mReceiver.Tuned = New Receiver.Receiver.Service With {.Name = "N/A", .Reference = "N/A"}
        mBox.RefreshCurrentChannel()
        mBox.StartMonitor()
        ' Waits for two readings so that the last one is taken while the service is the recording;
        ' SNR -1 marks the missing figures, with no error raised.
        Assert.True(WaitFor(Function() Channels.Count > 0 AndAlso Signals.Count > 1))
        Assert.Equal("N/A", Channels.Single().Name)
        Assert.Equal(-1, Signals.Last().SNR)
        Assert.False(mReceiver.Standby)
        Assert.Empty(Errors)
    End Sub

    ''' <summary>
    ''' Open accepts only URLs whose host and port are the box's; localhost is refused although it
    ''' names the same machine, and the box's address in the query string does not help.
    ''' </summary>
    <Fact>
    Public Sub RequestsGoToTheBoxHostAndPortOnly()
        Connect(2)
        Dim req As New BoxRequest(mBox)
        Assert.True(req.Open("http://127.0.0.1:" & mBox.Port & "/web/powerstate"))
        Assert.Contains("<e2instandby>false</e2instandby>", req.Result)
        Assert.False(req.Open("http://localhost:" & mBox.Port & "/web/powerstate?box=127.0.0.1"))
        Assert.Equal("Invalid box request host in URL!", req.Exception.CustomMessage)

        ' A relative path is completed with the box's host and port, and the host keeps the case
        ' it was given.
        mBox.Host = "LocalHost"
        req.Open("web/powerstate")
        Assert.Equal("http://LocalHost:" & mBox.Port & "/web/powerstate", req.URL)
    End Sub

    ''' <summary>
    ''' The synchronous ReadSignal gives the command its type; a later async call of another type
    ''' fails through CommandFinished, which still reports the type that was asked for.
    ''' </summary>
    <Fact>
    Public Sub AnAsyncCommandOfAnotherTypeFinishesAsFailed()
        Connect(2)
        Dim cmd As New BoxCommand(mBox)
        Assert.True(cmd.ReadSignal())
        Dim finished As New ConcurrentQueue(Of BoxCommand.CommandFinishedEventArgs)
        AddHandler cmd.CommandFinished, Sub(s, e) finished.Enqueue(e)
        cmd.GetCurrentServiceAsync()
        Assert.True(WaitFor(Function() finished.Count = 1))
        Assert.False(finished.Single().Success)
        Assert.Equal(BoxCommand.CommandType.CurrentService, finished.Single().Command)
        Assert.Equal("Unable to change command type!", finished.Single().Exception.CustomMessage)
    End Sub

    ''' <summary>
    ''' FreePort returns a port that nothing listens on once its listener has stopped, so the first
    ''' request fails and the monitor ends itself.
    ''' </summary>
    <Theory, InlineData(1), InlineData(2)>
    Public Sub MissingReceiverOrAddressEndsInExceptionRaised(ByVal Enigma As Integer)
        mBox = Watch(NewBox(Enigma, FreePort()))
        mBox.StartMonitor()
        Assert.True(WaitFor(Function() Errors.Count = 1))
        Assert.Equal("Failed to open box request!", Errors.Single().CustomMessage)
        Assert.False(mBox.IsMonitoring)

        ' No Host: the error is already queued when StartMonitor returns, with no WaitFor, so the
        ' address check runs before any request is made.
        Dim noHost As Box = Watch(New Box With {.Enigma = Enigma})
        noHost.StartMonitor()
        Assert.Equal(2, Errors.Count)
        Assert.Equal("Please specify valid address to connect to!", Errors.Last().CustomMessage)
    End Sub

    ''' <summary>
    ''' Starts the receiver stand-in and, from a first run's settings with a profile for it added as the
    ''' second, shows the main window with that profile picked. Dispose disconnects and closes it.
    ''' </summary>
    Private Function ShowMainWindow(ByVal Enigma As Integer) As frmSignalMeter
        ' With the settings file deleted, ReadSettings writes its one default profile, so the
        ' added profile lands at index 1; True in AddProfile's last argument selects Enigma 1.
        Dim port As Integer
        mReceiver = StartReceiver(Enigma, port)
        IO.File.Delete(IO.Path.Combine(Application.StartupPath, "SignalMeter_Profiles.xml"))
        main.dsProfiles = New ds
        main.ReadSettings()
        Assert.True(main.AddProfile("Stand-in", "127.0.0.1", "root", "", port, Enigma = 1))
        ' Created before Show, so any message box raised from the window is closed and its text
        ' kept for the final check.
        mBoxes = New MessageBoxCloser
        mWindow = frmSignalMeter.DefInstance
        mWindow.Show()
        mWindow.cbProfile.SelectedIndex = 1
        Return mWindow
    End Function

    <Fact>
    Public Sub MainWindowConnectsListsZapsAndDisconnects()
        Dim f As frmSignalMeter = ShowMainWindow(2)
        f.btnMute.PerformClick()
        f.btnConnect.PerformClick()
        Assert.True(WaitFor(Function() f.lbBouquets.Items.Count = 2 AndAlso f.lblCurrentService.Text = "Das Erste HD" AndAlso f.lblSNR.Text = "SNR: 78%"))
        ' After connecting, the services of the first bouquet load and the current channel, index
        ' 1, is selected without a click.
        Assert.True(WaitFor(Function() f.lbServices.Items.Count = 5 AndAlso f.lbServices.SelectedIndex = 1))
        Assert.Equal("Das Erste HD", CType(f.lbServices.SelectedItem, Channel).Name)
        ' Picking another entry in the list zaps the receiver; both the receiver and the label
        ' then show ZDF HD.
        f.lbServices.SelectedIndex = 2
        Assert.True(WaitFor(Function() mReceiver.Tuned.Name = "ZDF HD" AndAlso f.lblCurrentService.Text = "ZDF HD"))

        ' The second click disconnects: the button text, both lists and both labels are reset, and
        ' the profile stays picked.
        f.btnConnect.PerformClick()
        Assert.Equal("Connect", f.btnConnect.Text)
        Assert.Equal(0, f.lbBouquets.Items.Count)
        Assert.Equal(0, f.lbServices.Items.Count)
        Assert.Equal("", f.lblCurrentService.Text)
        Assert.Equal("SNR", f.lblSNR.Text)
        Assert.Equal("Stand-in", f.cbProfile.Text)
        Assert.Empty(mBoxes.Texts)
    End Sub

    ''' <summary>
    ''' Scripts named espeak-ng and play are put first on PATH (":" separated), so speech goes to
    ''' the spoken log through cat and each beep's arguments to the played log; the Finally block
    ''' restores PATH.
    ''' </summary>
    <Fact>
    Public Sub MainWindowSpeaksTheSNRBeepsItInsteadAndMuteSilencesBoth()
        Dim bin As String = IO.Path.Combine(IO.Path.GetTempPath(), "esm2-sound-" & Guid.NewGuid.ToString("N"))
        Dim spoken As String = IO.Path.Combine(bin, "spoken"), played As String = IO.Path.Combine(bin, "played")
        IO.Directory.CreateDirectory(bin)
        WriteScript(IO.Path.Combine(bin, "espeak-ng"), "cat >> """ & spoken & """")
        WriteScript(IO.Path.Combine(bin, "play"), "echo ""$*"" >> """ & played & """")
        Dim path As String = Environment.GetEnvironmentVariable("PATH")
        Environment.SetEnvironmentVariable("PATH", bin & ":" & path)
        Dim readings, seen, said As Integer
        Dim Lines As Func(Of String, String()) = Function(file) If(IO.File.Exists(file), IO.File.ReadAllLines(file), {})
        Try
            Dim f As frmSignalMeter = ShowMainWindow(1)
            f.btnConnect.PerformClick()
            ' Counts readings of the window's own box; the handler is attached only after Connect
            ' has created it.
            AddHandler f.dream.SignalChanged, Sub(s, e) readings += 1
            Assert.True(WaitFor(Function() Lines(spoken).Contains("78")))

            ' Clicks Mute and returns the lines of the log, which then stays as it is over the next
            ' readings. A sound made before the click may still be written: the count is taken one
            ' reading on.
            Dim MuteHolds As Func(Of String, Integer) =
                Function(log)
                    f.btnMute.PerformClick()
                    seen = readings
                    Assert.True(WaitFor(Function() readings > seen))
                    Dim count As Integer = Lines(log).Length
                    Assert.True(WaitFor(Function() readings > seen + 2))
                    Assert.Equal(count, Lines(log).Length)
                    Return count
                End Function
            ' said holds the number of speech lines once Mute holds, and it must stay unchanged
            ' while beeps play.
            said = MuteHolds(spoken)

            ' Unmuting and switching to beeps makes the next reading play a beep, and the speech
            ' log does not grow.
            f.btnMute.PerformClick()
            f.btnBeepSignal.PerformClick()
            seen = readings
            Assert.True(WaitFor(Function() Lines(played).Contains("-q -n synth 0.5 sine 1648") AndAlso readings > seen + 1))
            Assert.Equal(said, Lines(spoken).Length)

            ' A lock lost while the beeps run starts no second chain beside them: one beep each 0.5 s.
            Dim beeps As Integer = Lines(played).Length
            ' Upper bound of one beep per 0.5 s plus one: after 2.1 s, 2100 \ 500 = 4, so at most
            ' 5 new lines are allowed, where two chains would exceed that.
            Dim sw As Stopwatch = Stopwatch.StartNew()
            mReceiver.Tuned.Lock = False
            seen = readings
            Assert.True(WaitFor(Function() readings > seen + 3))
            Assert.InRange(Lines(played).Length - beeps, 1, CInt(sw.ElapsedMilliseconds \ 500) + 1)
            ' Mute stops the beeps as well as the speech.
            MuteHolds(played)
        Finally
            Environment.SetEnvironmentVariable("PATH", path)
            IO.Directory.Delete(bin, True)
        End Try
    End Sub
End Class
