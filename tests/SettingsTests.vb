Imports Microsoft.Win32

''' <summary>Settings file, profiles, main.vb's checks, and the licence and profile dialogs.</summary>
Public Class SettingsTests
    Implements IDisposable

    ''' <summary>
    ''' Created per instance; xUnit makes a new instance for each test, so Texts holds only that
    ''' test's messages.
    ''' </summary>
    Private ReadOnly Boxes As New MessageBoxCloser
    Private ReadOnly SettingsFile As String = IO.Path.Combine(Application.StartupPath, "SignalMeter_Profiles.xml")

    Public Sub New()
        ' Each test starts as a first run: no settings file, an empty DataSet.
        IO.File.Delete(SettingsFile)
        ReadSettingsAnew()
    End Sub

    ''' <summary>Reads the settings file as a new start does.</summary>
    Private Sub ReadSettingsAnew()
        ' The DataSet and both flags are reset before ReadSettings, so every value seen afterwards
        ' comes from the file and not from an earlier test.
        main.dsProfiles = New ds
        main.Mute = False
        main.BeepSignal = False
        main.ReadSettings()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Boxes.Dispose()
    End Sub

    ''' <summary>
    ''' The constructor's read already wrote the defaults; the flags are written, then read back
    ''' into fresh state, along with the default profile's host, port 80, Enigma 2 and speak rate 1.
    ''' </summary>
    <Fact>
    Public Sub FirstRunWritesDefaultsAndLaterRunReadsThemBack()
        Dim profiles As DataTable = main.dsProfiles.Tables("Profiles")
        Assert.True(IO.File.Exists(SettingsFile))
        Assert.Equal("Profile 1", profiles.Rows(0).Item("Name"))
        Assert.Equal("", main.BoxByProfileName("Profile 1").Password)

        main.Mute = True
        main.BeepSignal = True
        main.WriteSettings()

        ReadSettingsAnew()
        Assert.True(main.Mute)
        Assert.True(main.BeepSignal)
        Assert.Equal(1, main.SpeakRate)
        Dim b As Box = main.BoxByProfileName("Profile 1")
        Assert.Equal("192.168.1.2", b.Host)
        Assert.Equal(80, b.Port)
        Assert.Equal(2, b.Enigma)
    End Sub

    <Fact>
    Public Sub ProfileIsAddedRenamedAndDeletedWithItsPasswordEncrypted()
        Assert.True(main.AddProfile("Sat", "127.0.0.1", "root", "s3cret!", 8080, True))
        Dim b As Box = main.BoxByProfileName("Sat")
        Assert.Equal("s3cret!", b.Password)
        Assert.Equal(1, b.Enigma)
        ' The password reads back in plain text from the Box, but the file on disk holds no plain
        ' copy of it.
        Assert.DoesNotContain("s3cret!", IO.File.ReadAllText(SettingsFile))

        b.Name = "Sat renamed"
        b.Password = "other"
        Assert.True(main.SaveProfile(b, "Sat"))
        ReadSettingsAnew()
        Assert.Equal("other", main.BoxByProfileName("Sat renamed").Password)
        ' A name that is not found yields a Box whose Name is Nothing, not Nothing itself.
        Assert.Null(main.BoxByProfileName("Sat").Name)

        Assert.True(main.DelProfile("Sat renamed"))
        Assert.Equal(1, main.dsProfiles.Tables("Profiles").Rows.Count)
        Assert.DoesNotContain("Sat renamed", IO.File.ReadAllText(SettingsFile))
    End Sub

    ''' <summary>
    ''' Messages are read right after the calls without waiting: the closer's timer ticks inside
    ''' each modal box's loop, so a text is stored before its call returns.
    ''' </summary>
    <Fact>
    Public Sub BadInputIsRejectedWithMainsMessages()
        Dim results As New List(Of Boolean)
        results.Add(main.AddProfile("", "h", "u", "p", 80, False))
        results.Add(main.AddProfile("A", "", "u", "p", 80, False))
        results.Add(main.AddProfile("A", "h", "", "p", 80, False))
        results.Add(main.AddProfile("A", "h", "u", "p", 0, False))
        results.Add(main.AddProfile("A", "h", "u", "p", 65001, False))
        results.Add(main.AddProfile("Profile 1", "h", "u", "p", 80, False))
        results.Add(main.AddProfile("A", "h", "u", "p", 80, False))
        results.Add(main.SaveProfile("A", "h", "u", "p", 80, False, "Profile 1"))
        results.Add(main.DelProfile("missing"))
        ' Nine calls and eight failures, each with one message; only the seventh succeeds, so
        ' renaming Profile 1 to A then fails on the duplicate.
        Assert.Equal({False, False, False, False, False, False, True, False, False}, results)
        Assert.Equal({"Profile name cannot be empty!", "Hostname cannot be empty!", "Username cannot be empty!",
                      "Port cannot be empty!", "Invalid port value!", "Profile Profile 1 already exists!",
                      "Profile with name ""A"" already exists!", "Profile missing does not exists! Unable to delete it."}, Boxes.Texts)
    End Sub

    ''' <summary>
    ''' The dialog opens on Profile 1; Add uses the Enigma 1 button, Save renames the selected
    ''' profile to Box 3 and keeps its password, and Delete removes Box 3.
    ''' </summary>
    <Fact>
    Public Sub ProfilesDialogAddsEditsDeletesAndRefusesAnEmptyName()
        Dim f As frmProfiles = frmProfiles.DefInstance
        f.Show()
        Try
            Assert.Equal("Profile 1", f.lbProfiles.Text)
            Assert.Equal("192.168.1.2", f.txtAddress.Text)

            f.txtName.Text = "Box 2"
            f.txtAddress.Text = "127.0.0.1"
            f.nudPort.Value = 8001
            f.txtPassword.Text = "pw"
            f.rbEnigma1.Checked = True
            f.btnAdd.PerformClick()
            Assert.Equal("Box 2", f.lbProfiles.Text)
            Assert.Equal(1, main.BoxByProfileName("Box 2").Enigma)

            f.txtName.Text = "Box 3"
            f.btnSave.PerformClick()
            Assert.Equal({"Profile 1", "Box 3"}, f.lbProfiles.Items.Cast(Of String))
            Assert.Equal("pw", main.BoxByProfileName("Box 3").Password)

            f.txtName.Text = ""
            Assert.Empty(Boxes.Texts)
            f.btnAdd.PerformClick()
            Assert.Equal({"Profile name cannot be empty!"}, Boxes.Texts)

            f.btnDelete.PerformClick()
            Assert.Equal({"Profile 1"}, f.lbProfiles.Items.Cast(Of String))
        Finally
            f.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Any value already in the registry is removed here and restored in the Finally block; decline
    ''' disposes the dialog and stores nothing, so DefInstance is fetched again before Agree stores
    ''' True.
    ''' </summary>
    <Fact>
    Public Sub LicenceDialogStoresAgreementAndDeclineLeavesItUnset()
        Const Key As String = "Software\Quarorio\ESM2"
        Dim before As Object = Nothing
        Dim had As Boolean = main.fncReadRegistry(Key, "LicenseAgreed", before, Registry.CurrentUser)
        Try
            If had Then Registry.CurrentUser.OpenSubKey(Key, True).DeleteValue("LicenseAgreed")

            main.Agreed = False
            Dim f As frmLicense = frmLicense.DefInstance
            f.Show()
            f.btnDecline.PerformClick()
            Assert.False(main.Agreed)
            Assert.True(f.IsDisposed)
            Assert.False(main.fncReadRegistry(Key, "LicenseAgreed", Nothing, Registry.CurrentUser))

            f = frmLicense.DefInstance
            f.Show()
            f.btnAgree.PerformClick()
            Assert.True(main.Agreed)
            Dim stored As Boolean = False
            Assert.True(main.fncReadRegistry(Key, "LicenseAgreed", stored, Registry.CurrentUser))
            Assert.True(stored)
        Finally
            If had Then
                main.fncWriteRegistry(Key, "LicenseAgreed", CStr(before), Registry.CurrentUser)
            Else
                Registry.CurrentUser.OpenSubKey(Key, True).DeleteValue("LicenseAgreed", False)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' The constructor left both flags False, so one click on each turns it on, and the new values
    ''' are already in the file when read back.
    ''' </summary>
    <Fact>
    Public Sub SoundTogglesAreSaved()
        Dim f As frmSignalMeter = frmSignalMeter.DefInstance
        f.Show()
        Try
            f.btnBeepSignal.PerformClick()
            f.btnMute.PerformClick()
        Finally
            f.Close()
        End Try
        ReadSettingsAnew()
        Assert.True(main.BeepSignal)
        Assert.True(main.Mute)
    End Sub

    ''' <summary>
    ''' BROWSER names a script that logs each URL it gets, so four clicks must produce four log
    ''' lines.
    ''' </summary>
    <Fact>
    Public Sub LinksOpenInTheBrowser()
        Dim log As String = IO.Path.GetTempFileName()
        Dim browser As String = log & ".sh"
        WriteScript(browser, "echo ""$1"" >> """ & log & """")
        Environment.SetEnvironmentVariable("BROWSER", browser)
        Dim f As frmSignalMeter = frmSignalMeter.DefInstance
        f.Show()
        Try
            f.btnDonate.PerformClick()
            f.btnFacebook.PerformClick()
            f.btnTwitter.PerformClick()
            f.lblStatus2.PerformClick()
            Assert.True(WaitFor(Function() IO.File.ReadAllLines(log).Length = 4))
            Dim opened As String() = IO.File.ReadAllLines(log)
            Assert.Contains(opened, Function(l) l.StartsWith("https://www.paypal.com/cgi-bin/webscr?cmd=_donations"))
            Assert.Contains("http://www.facebook.com/pages/Quarorio-Developer-Site/100000000000000", opened)
            Assert.Contains("http://twitter.com/quarorio", opened)
            Assert.Contains("http://www.quarorio.example", opened)
        Finally
            f.Close()
            Environment.SetEnvironmentVariable("BROWSER", Nothing)
            IO.File.Delete(browser)
            IO.File.Delete(log)
        End Try
    End Sub
End Class
