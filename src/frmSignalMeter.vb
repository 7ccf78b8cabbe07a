' Shows live signal readings for a Box picked by profile name, lists its bouquets and channels,
' and switches channel when the user picks one. All work with the box goes through the WithEvents
' field dream. Connect assigns it and asks for the current channel, the bouquets and monitoring.
' The replies come back as events, and their handlers fill the lists, move the selection and
' update the bars, labels and checkboxes. Connected gates every event handler, and LoadingBouquets
' and LoadingServices mark list changes made by code, so those changes cause no zap or extra
' reload. Readings can also be heard, as a chain of async beeps whose pitch follows SNR or as
' spoken values.
Imports System.Threading
Imports System.ComponentModel
Imports System.Runtime.Remoting.Messaging

Public Class frmSignalMeter

#Region "Declarations"
    ''' <summary>
    ''' Lazily created instance, rebuilt by DefInstance once the previous one is disposed.
    ''' </summary>
    Private Shared m_vb6FormDefInstance As frmSignalMeter
    ''' <summary>
    ''' True only while DefInstance runs the constructor.
    ''' </summary>
    Private Shared m_InitializingDefInstance As Boolean

    ''' <summary>
    ''' WithEvents, so assigning a Box attaches the dream_ handlers below and setting Nothing
    ''' detaches them.
    ''' </summary>
    Public WithEvents dream As Box

    Private Delegate Sub BeepDelegate(ByVal frequency As Integer, ByVal duration As Integer)

    ''' <summary>
    ''' Set while bouquets are being bound, so a selection change only relocates the current channel
    ''' and starts no reload.
    ''' </summary>
    Private LoadingBouquets As Boolean
    ''' <summary>
    ''' Set while the services list is changed by code, so lbServices_SelectedIndexChanged does not
    ''' zap.
    ''' </summary>
    Private LoadingServices As Boolean

    Private Connected As Boolean
    ''' <summary>
    ''' Latest SNR, read by BeepEnded to choose the next beep's pitch; -1 after Disconnect ends the
    ''' chain.
    ''' </summary>
    Private SignalLevelToBeep As Integer = 0
    ''' <summary>
    ''' Length of each signal beep in milliseconds.
    ''' </summary>
    Private Const BeepTime = 500
    ''' <summary>
    ''' True while a beep chain runs, so handlers don't start a second one.
    ''' </summary>
    Private Beeping As Boolean
    Private BeepResult As IAsyncResult
    ''' <summary>
    ''' aBeep blocks for the whole duration, so it is invoked through this delegate's
    ''' BeginInvoke to keep the UI responsive.
    ''' </summary>
    Private delBeep As New BeepDelegate(AddressOf aBeep)

    ''' <summary>
    ''' Returns the shared form and creates a new one when none exists or the last was disposed.
    ''' </summary>
    Public Shared Property DefInstance() As frmSignalMeter
        Get
            If m_vb6FormDefInstance Is Nothing OrElse m_vb6FormDefInstance.IsDisposed Then
                m_InitializingDefInstance = True
                m_vb6FormDefInstance = New frmSignalMeter()
                m_InitializingDefInstance = False
            End If
            DefInstance = m_vb6FormDefInstance
        End Get
        Set(ByVal Value As frmSignalMeter)
            m_vb6FormDefInstance = Value
        End Set
    End Property

#End Region


#Region "Beep subs"
    ''' <summary>
    ''' Runs on the worker thread as the completion callback of each beep. It ends the async call
    ''' unless that was already done, then starts the next beep while BeepSignal is on and the level
    ''' is above zero. Each link rereads SignalLevelToBeep, so the pitch follows the latest reading:
    ''' SNR 50 gives 400 + 50*16 = 1200 Hz for 500 ms. At level 0 or below the chain stops and
    ''' Beeping is cleared.
    ''' </summary>
    Private Sub BeepEnded(ByVal result As IAsyncResult)
        Dim asyncResult As AsyncResult = TryCast(result, AsyncResult)
        If Not IsNothing(asyncResult) AndAlso Not asyncResult.EndInvokeCalled Then
            delBeep = CType(result.AsyncState, BeepDelegate)
            delBeep.EndInvoke(result)
        End If
        BeepResult = Nothing


        If (main.BeepSignal And SignalLevelToBeep > 0) Then
            BeepAsync((400 + (SignalLevelToBeep * 16)), BeepTime)
        Else
            Beeping = False
        End If
    End Sub

    ''' <summary>
    ''' Blocks for the full duration. The stopwatch tells whether Console.Beep really played or
    ''' returned early.
    ''' </summary>
    Private Sub aBeep(ByVal frequency As Integer, ByVal duration As Integer)
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Console.Beep(frequency, duration)
        ' Mono's Console.Beep returns at once without the tone: there sox's play sounds it, and the
        ' wait keeps the duration, so the beep chain keeps its pace.
        If sw.ElapsedMilliseconds < duration Then
            Try
                ' InvariantCulture keeps a dot decimal separator: 500 ms becomes "0.5" seconds.
                ' Reading stderr to the end before WaitForExit keeps the child from stalling on a
                ' full pipe.
                Dim psi As New ProcessStartInfo("play", String.Format(Globalization.CultureInfo.InvariantCulture, "-q -n synth {0} sine {1}", duration / 1000, frequency))
                psi.UseShellExecute = False
                psi.RedirectStandardError = True
                Using p As Process = Process.Start(psi)
                    p.StandardError.ReadToEnd()
                    p.WaitForExit()
                End Using
            Catch ex As Exception
            End Try
            ' Sleeps only the time left. If play took 300 of 500 ms this waits 200, and Math.Max
            ' gives 0 if play ran over. A failed start of play is swallowed and only this wait
            ' remains.
            Threading.Thread.Sleep(CInt(Math.Max(0, duration - sw.ElapsedMilliseconds)))
        End If
    End Sub
    ''' <summary>
    ''' Beeping is set before BeginInvoke so the signal handler does not start a second chain. The
    ''' delegate is passed as AsyncState so BeepEnded can end the same call. Mute silences the beeps
    ''' too: a muted call ends the chain, and the next reading after unmuting starts it again.
    ''' </summary>
    Public Sub BeepAsync(ByVal frequency As Integer, ByVal duration As Integer)
        If main.Mute Then
            Beeping = False
            Exit Sub
        End If
        Beeping = True

        Dim callback As AsyncCallback = AddressOf BeepEnded
        BeepResult = delBeep.BeginInvoke(frequency, duration, callback, delBeep)

    End Sub

#End Region

#Region "Query subs"
    ''' <summary>
    ''' Selects the row whose Reference matches dream.CurrentChannel, or leaves no row selected when
    ''' none matches or no current channel is known. LoadingServices is held true so the change
    ''' causes no zap, and it is always false on return, even if the caller had set it.
    ''' </summary>
    Private Sub LocateCurrentChannel()
        LoadingServices = True
        lbServices.SelectedIndex = -1
        If Not (IsNothing(dream.CurrentChannel)) Then
            Dim ch As Channel

            For i As Integer = 0 To lbServices.Items.Count - 1
                ch = lbServices.Items(i)
                If (ch.Reference = dream.CurrentChannel.Reference) Then
                    lbServices.SelectedIndex = i
                    LoadingServices = False
                    Exit For
                End If
            Next

        End If
        LoadingServices = False
    End Sub

    ''' <summary>
    ''' Binds a fresh bouquet list and asks dream to reload the first selected bouquet. Its channels
    ''' arrive later through dream_BouquetServicesReloaded. On Nothing it returns before clearing
    ''' LoadingBouquets, so the flag stays as Connect set it.
    ''' </summary>
    Private Sub FillBouquets(ByVal mBouquets As BindingList(Of Bouquet))
        If IsNothing(mBouquets) Then
            Exit Sub
        End If

        ' Clearing DataSource first forces a rebind even when the same list comes back. Binding
        ' selects the first bouquet while LoadingBouquets is still set, so that change only
        ' relocates the channel. DisplayMember goes first: Mono's ListBox drops that selection when
        ' it is set after DataSource.
        lbBouquets.DataSource = Nothing
        lbBouquets.DisplayMember = "Name"
        lbBouquets.DataSource = mBouquets
        LoadingBouquets = False

        Dim SelectedBouquet As Bouquet

        ' LoadingServices stays set until FillServices, through LocateCurrentChannel, clears it.
        SelectedBouquet = lbBouquets.SelectedItem
        If Not (IsNothing(SelectedBouquet)) Then
            LoadingServices = True
            lbServices.DataSource = Nothing
            dream.ReloadBouquet(SelectedBouquet)
        End If


    End Sub

    ''' <summary>
    ''' Binds the selected bouquet's channels and selects the current channel. With no bouquet
    ''' selected it only clears LoadingServices.
    ''' </summary>
    Private Sub FillServices()

        Dim SelectedBouquet As Bouquet

        SelectedBouquet = lbBouquets.SelectedItem
        If IsNothing(SelectedBouquet) Then
            LoadingServices = False
            Exit Sub
        End If

        LoadingServices = True
        lbServices.DataSource = Nothing
        lbServices.DataSource = SelectedBouquet.Channels
        lbServices.DisplayMember = "Name"
        lbServices.SelectedIndex = -1
        LocateCurrentChannel()



    End Sub

    ''' <summary>
    ''' Rebinds the profile table from main and reselects the profile by its shown text. If no item
    ''' matches, the selection is left as the rebinding set it.
    ''' </summary>
    Private Sub FillComboWithProfiles()
        Dim SavedProfileName As String
        SavedProfileName = cbProfile.Text
        cbProfile.DataSource = Nothing
        cbProfile.DataSource = main.dsProfiles.Tables("Profiles")
        cbProfile.DisplayMember = "Name"
        For i As Integer = 0 To cbProfile.Items.Count - 1
            If (cbProfile.GetItemText(cbProfile.Items(i)) = SavedProfileName) Then
                cbProfile.SelectedIndex = i
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Picks the profile at the form's binding position again after the settings are written. Mono's
    ''' DropDownList ComboBox drops its selection when AcceptChanges resets the Profiles table, while
    ''' the binding keeps its position.
    ''' </summary>
    Private Sub KeepProfilePick()
        cbProfile.SelectedIndex = BindingContext(cbProfile.DataSource).Position
    End Sub

#End Region

#Region "Connect/Disconnect subs"
    ''' <summary>
    ''' Needs a selected profile. Connected is set before dream is assigned, so the handlers accept
    ''' its first events.
    ''' </summary>
    Private Sub Connect()
        If (IsNothing(cbProfile.SelectedItem)) Then
            Exit Sub
        End If
        Connected = True
        btnConnect.Text = "Disconnect"


        dream = main.BoxByProfileName(cbProfile.Text)
        cbProfile.Enabled = False
        lbBouquets.Enabled = True
        lbServices.Enabled = True

        btnProfiles.Enabled = False

        ' The lock and sync checkboxes appear only when dream.Enigma equals 1. The other boxes use
        ' SNR crossing zero as the lock test in dream_SignalChanged.
        If dream.Enigma = 1 Then
            ceLock.Visible = True
            ceSYNC.Visible = True
        Else
            ceLock.Visible = False
            ceSYNC.Visible = False
        End If

        dream.RefreshCurrentChannel()

        ' Set before the reload so the selection made by binding, in FillBouquets, only relocates
        ' the channel.
        LoadingBouquets = True
        dream.ReloadBouquets()

        ' Started last, so readings arrive after the lists and current channel have been
        ' requested.
        dream.StartMonitor()

    End Sub
    ''' <summary>
    ''' Connected is cleared first, so late events from dream are dropped by every handler. Setting
    ''' dream to Nothing detaches the handlers, and the controls return to their idle state.
    ''' </summary>
    Private Sub Disconnect()
        Connected = False

        btnConnect.Text = "Connect"

        If dream.IsMonitoring Then
            dream.StopMonitor()
        End If

        dream.Monitor.Cancel()

        dream = Nothing
        btnProfiles.Enabled = True

        lblCurrentService.Text = ""


        cbProfile.Enabled = True
        lbBouquets.Enabled = False
        lbServices.Enabled = False

        lblSNR.Text = "SNR"
        lbldB.Text = "db"
        lblBER.Text = "BER"
        lblAGC.Text = "AGC"

        pbSNR.Value = 0
        pbAGC.Value = 0
        pbdB.Value = 0
        pbBER.Value = 0

        ' Negative level makes BeepEnded end a running chain after its current beep.
        SignalLevelToBeep = -1

        ceLock.Visible = False
        ceSYNC.Visible = False

        lbBouquets.DataSource = Nothing
        lbServices.DataSource = Nothing

        LoadingBouquets = False
        LoadingServices = False
    End Sub
#End Region

#Region "PayPal/Internet subs"
    ''' <summary>
    ''' Opens the link in the browser. Mono's shell execute of a URL fails on Linux, so there the link
    ''' is handed to xdg-open.
    ''' </summary>
    Private Sub OpenLink(ByVal url As String)
        ' Only Win32Exception triggers the fallback; other failures reach the caller.
        Try
            System.Diagnostics.Process.Start(url)
        Catch ex As System.ComponentModel.Win32Exception
            System.Diagnostics.Process.Start("xdg-open", url)
        End Try
    End Sub
    ''' <summary>
    ''' These three open fixed pages through OpenLink, so they share its xdg-open fallback.
    ''' </summary>
    Private Sub PayPal()
        OpenLink("https://www.paypal.com/cgi-bin/webscr?cmd=_donations&business=donations%40quarorio%2eexample&lc=HR&item_name=Quarorio%2eexample&item_number=Split%20This%20List%20application&currency_code=EUR&bn=PP%2dDonationsBF%3abtn_donateCC_LG%2egif%3aNonHosted")
    End Sub
    Private Sub Facebook()
        OpenLink("http://www.facebook.com/pages/Quarorio-Developer-Site/100000000000000")
    End Sub
    Private Sub Twitter()
        OpenLink("http://twitter.com/quarorio")
    End Sub
#End Region

#Region "Event Handlers"

    ''' <summary>
    ''' Fills the profile combo and sets the mute and signal-beep buttons from the saved settings.
    ''' </summary>
    Private Sub frmSignalMeter_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lblVersion2.Text = "ver. " & System.Windows.Forms.Application.ProductVersion
        FillComboWithProfiles()

        If (Not (main.Mute)) Then
            btnMute.ToolTipText = "Mute all sounds"
            btnMute.CheckState = CheckState.Unchecked
        Else
            btnMute.ToolTipText = "Unmute sounds"
            btnMute.CheckState = CheckState.Checked
        End If

        If (main.BeepSignal) Then
            btnBeepSignal.CheckState = CheckState.Checked
        Else
            btnBeepSignal.CheckState = CheckState.Unchecked
        End If

    End Sub

    Private Sub dream_SignalChanged(ByVal sender As Object, ByVal e As Box.SignalChangedEventArgs) Handles dream.SignalChanged
        If Not Connected Then
            Exit Sub
        End If

        ' Compares the new reading with the state still shown from the previous one. This must run
        ' before the bars and checkboxes are updated below. A change in lock state, or in SNR
        ' crossing zero, re-reads the current channel and gives a long beep, unless a beep chain is
        ' already running: that beep would start a second chain beside it.
        Dim LockChanged As Boolean = True
        If dream.Enigma = 1 Then
            If e.Signal.Lock = ceLock.Checked Then
                LockChanged = False
            End If

        Else
            If (e.Signal.SNR <= 0 And pbSNR.Value <= 0) Or (e.Signal.SNR > 0 And pbSNR.Value > 0) Then
                LockChanged = False
            End If


        End If
        If LockChanged Then
            If Not Beeping Then BeepAsync(600, 1000)
            dream.RefreshCurrentChannel()
        End If

        ' SNR and AGC are clamped into the bars' 0 to 100 range. The labels below still show the
        ' raw values.
        If e.Signal.SNR > 100 Then
            pbSNR.Value = 100
        ElseIf e.Signal.SNR < 0 Then
            pbSNR.Value = 0
        Else
            pbSNR.Value = e.Signal.SNR
        End If

        If e.Signal.dB > 15 Then
            pbdB.Maximum = e.Signal.dB
        ElseIf e.Signal.dB < 0 Then
            pbdB.Value = 0
        Else
            pbdB.Value = e.Signal.dB
        End If

        If e.Signal.BER > 200000 Then
            pbBER.Maximum = e.Signal.BER
        ElseIf e.Signal.BER < 0 Then
            pbBER.Value = 0
        Else
            pbBER.Value = e.Signal.BER
        End If

        If e.Signal.AGC > 100 Then
            pbAGC.Value = 100
        ElseIf e.Signal.AGC < 0 Then
            pbAGC.Value = 0
        Else
            pbAGC.Value = e.Signal.AGC
        End If


        lblSNR.Text = String.Format("SNR: {0}%", e.Signal.SNR)
        lbldB.Text = String.Format("db: {0}", e.Signal.dB)
        lblBER.Text = String.Format("BER: {0}", e.Signal.BER)
        lblAGC.Text = String.Format("AGC: {0}%", e.Signal.AGC)


        ceLock.Checked = e.Signal.Lock
        ceSYNC.Checked = e.Signal.Sync

        ' With BeepSignal on, a beep starts only when no chain runs; a running chain picks up this
        ' level at its next link. With BeepSignal off the reading is spoken instead: values below
        ' -1 as "Error", so -1 itself is spoken as a number.
        SignalLevelToBeep = e.Signal.SNR
        If main.BeepSignal And Not Beeping Then
            BeepAsync(400 + (SignalLevelToBeep * 16), BeepTime)
        ElseIf Not main.BeepSignal Then
            If e.Signal.SNR < -1 Then
                main.Speak("Error", False)
            Else
                main.Speak(CStr(e.Signal.SNR), False)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Refills the services only when the reloaded bouquet is the selected one, matched by
    ''' Reference. Reloads of other bouquets change nothing shown.
    ''' </summary>
    Private Sub dream_BouquetServicesReloaded(ByVal sender As Object, ByVal e As Box.BouquetServicesReloadedEventArgs) Handles dream.BouquetServicesReloaded
        If Not Connected Then
            Exit Sub
        End If

        Dim SelectedBouquet As Bouquet

        SelectedBouquet = lbBouquets.SelectedItem


        If IsNothing(SelectedBouquet) Then
            lbServices.DataSource = Nothing
        Else
            If SelectedBouquet.Reference = e.Bq.Reference Then
                FillServices()
            End If


        End If
    End Sub

    Private Sub dream_BouquetsReloaded(ByVal sender As Object, ByVal e As Box.BouquetsReloadedEventArgs) Handles dream.BouquetsReloaded
        If Not Connected Then
            Exit Sub
        End If

        FillBouquets(e.Bouquets)

    End Sub

    ''' <summary>
    ''' Moves the list selection to the new channel without zapping, then shows its name.
    ''' </summary>
    Private Sub dream_CurrentChannelChanged(ByVal sender As Object, ByVal e As Box.CurrentChannelEventArgs) Handles dream.CurrentChannelChanged
        If Not Connected Then
            Exit Sub
        End If

        LocateCurrentChannel()
        lblCurrentService.Text = e.Ch.Name
    End Sub

    ''' <summary>
    ''' Disconnects before showing the message. Connected is then false, so further exceptions from
    ''' the same box are dropped.
    ''' </summary>
    Private Sub dream_ExceptionRaised(ByVal sender As Object, ByVal e As Box.ExceptionRaisedEventArgs) Handles dream.ExceptionRaised
        If Not Connected Then
            Exit Sub
        End If

        Disconnect()
        main.Greska(e.Exception.CustomMessage & vbCrLf & e.Exception.ExceptionMessage, "Error")
    End Sub

    Private Sub btnConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConnect.Click
        If Not Connected Then
            Connect()
        Else
            Disconnect()
        End If

    End Sub

    ''' <summary>
    ''' A bouquet with no channels yet is reloaded from dream and filled when the reply event
    ''' arrives. A bouquet that already has channels is filled at once.
    ''' </summary>
    Private Sub lbBouquets_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbBouquets.SelectedIndexChanged

        If LoadingBouquets Then
            LocateCurrentChannel()
            Exit Sub
        End If

        Dim SelectedBouquet As Bouquet
        SelectedBouquet = lbBouquets.SelectedItem

        lbServices.DataSource = Nothing
        lbServices.SelectedIndex = -1

        If Not IsNothing(SelectedBouquet) Then

            If SelectedBouquet.Channels.Count = 0 Then
                LoadingServices = True
                dream.ReloadBouquet(SelectedBouquet)

            Else
                FillServices()
                LocateCurrentChannel()

            End If
        End If

    End Sub

    ''' <summary>
    ''' Owner drawing of service rows. The index check skips drawing when DrawItem reports -1 on an
    ''' empty list, but the focus rectangle is drawn in every case.
    ''' </summary>
    Private Sub lbServices_DrawItem(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawItemEventArgs) Handles lbServices.DrawItem

        Dim selected As Boolean = (e.State And DrawItemState.Selected) = DrawItemState.Selected

        Dim index As Integer = e.Index
        If index >= 0 AndAlso index < lbServices.Items.Count Then

            Dim ch As Channel
            ch = lbServices.Items(index)
            Dim text As String = ch.Name
            ' Marker rows are drawn white on black, and the highlight colour replaces that when
            ' selected.
            ' The stock brushes are shared and need no disposing.
            e.Graphics.FillRectangle(If(selected, SystemBrushes.Highlight, If(ch.Marker, Brushes.Black, Brushes.White)), e.Bounds)

            If ch.Marker Then
                e.Graphics.DrawString(text, e.Font, Brushes.White, lbServices.GetItemRectangle(index).Location)
            Else
                e.Graphics.DrawString(text, e.Font, If(selected, Brushes.White, Brushes.Black), lbServices.GetItemRectangle(index).Location)
            End If
        End If
        e.DrawFocusRectangle()
    End Sub

    ''' <summary>
    ''' Zaps only on a user pick of a different channel. Nothing happens while either loading flag
    ''' is set, with no selection, or while the current channel is unknown.
    ''' </summary>
    Private Sub lbServices_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbServices.SelectedIndexChanged
        If (LoadingBouquets) Then
            Exit Sub
        End If

        If (LoadingServices) Then
            Exit Sub
        End If

        Dim ch As Channel
        ch = lbServices.SelectedItem

        If Not IsNothing(ch) Then
            If Not IsNothing(dream.CurrentChannel) Then
                If (ch.Reference <> dream.CurrentChannel.Reference) Then
                    dream.ZAP(ch)
                End If
            End If
        End If


    End Sub

    ''' <summary>
    ''' The profile is re-picked before refilling, so FillComboWithProfiles saves the name at the
    ''' binding position and restores it after the rebind.
    ''' </summary>
    Private Sub btnProfiles_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnProfiles.Click
        frmProfiles.DefInstance.ShowDialog()
        KeepProfilePick()
        FillComboWithProfiles()
    End Sub


    Private Sub lblStatus_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblStatus2.Click
        ' Opens the site only when the label shows exactly that address.
        If (lblStatus2.Text = "http://www.quarorio.example") Then
            OpenLink("http://www.quarorio.example")
        End If
    End Sub

    ''' <summary>
    ''' Toggles mute and saves it. Unmuting does not restart the beep chain by itself.
    ''' </summary>
    Private Sub btnMute_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMute.Click
        If (main.Mute) Then
            main.Mute = False
            btnMute.Text = "Mute"
            btnMute.ToolTipText = "Mute all sounds"
            btnMute.CheckState = CheckState.Unchecked
            main.WriteSettings()
        Else
            main.Mute = True
            btnMute.Text = "Mute"
            btnMute.ToolTipText = "Unmute sounds"
            btnMute.CheckState = CheckState.Checked
            main.WriteSettings()
        End If
        KeepProfilePick()
    End Sub

    ''' <summary>
    ''' Toggles signal beeping and saves it. Turning it off lets a running chain stop after its
    ''' current beep, because BeepEnded rereads the setting.
    ''' </summary>
    Private Sub btnBeepSignal_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBeepSignal.Click
        If (main.BeepSignal) Then
            main.BeepSignal = False
            btnBeepSignal.CheckState = CheckState.Unchecked
        Else
            main.BeepSignal = True
            btnBeepSignal.CheckState = CheckState.Checked
        End If
        main.WriteSettings()
        KeepProfilePick()
    End Sub

    Private Sub btnDonate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDonate.Click
        PayPal()
    End Sub

    Private Sub btnTwitter_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnTwitter.Click
        Twitter()
    End Sub

    Private Sub btnFacebook_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnFacebook.Click
        Facebook()
    End Sub

#End Region

End Class
