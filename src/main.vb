Imports Microsoft.Win32
Imports System.Threading
Imports System.Speech.Synthesis

Module main
    Private Delegate Function CheckVersionDelegate() As Boolean
    Private Delegate Function UpdateVersionDelegate() As Boolean

    ''' <summary>
    ''' Set by Speak and cleared only by mspeaker_SpeakCompleted. While it is True, Speak drops any
    ''' non-forced call instead of queuing it.
    ''' </summary>
    Private mBeeping As Boolean

    Private mSpeaking As Boolean
    ''' <summary>
    ''' WithEvents lets mspeaker_SpeakCompleted below handle the synthesizer's completion event.
    ''' </summary>
    Private WithEvents mspeaker As New SpeechSynthesizer

    Const VersionXmlURL As String = "http://www.quarorio.example/ESM2/esm2.xml"
    Const VersionExeURL As String = "http://www.quarorio.example/ESM2/SignalMeter.exe"

    ''' <summary>
    ''' These sound settings are loaded by ReadSettings and saved by WriteSettings into the first
    ''' row of the Settings table.
    ''' </summary>
    Public Mute As Boolean
    Public SpeakRate As Integer
    Public SpeakVolume As Integer
    Public BeepSignal As Boolean

    ''' <summary>
    ''' Holds the Settings table, of which only the first row is used, and the Profiles table. It is
    ''' the in-memory copy of SignalMeter_Profiles.xml, and AddProfile, DelProfile and SaveProfile
    ''' each write it back before returning True.
    ''' </summary>
    Public dsProfiles As New ds
    ''' <summary>
    ''' Filled from the registry in Main. While it stays False, the program ends before the main
    ''' window is shown.
    ''' </summary>
    Public Agreed As Boolean

    Public LogFile As String = IO.Path.Combine(Application.StartupPath, "signalmeter.txt")

    ''' <summary>
    ''' Holds the handle of a running version check. CheckVersionEnded sets it back to Nothing, as
    ''' UpdateVersionEnded does for UpdateVersionResult.
    ''' </summary>
    Private CheckVersionResult As IAsyncResult
    Private delCheckVersion As CheckVersionDelegate = AddressOf fncCheckNewVersion
    Private UpdateVersionResult As IAsyncResult
    Private delUpdateVersion As UpdateVersionDelegate = AddressOf fncUpdateVersion

    ''' <summary>
    ''' Runs anAction on the thread that owns the first open form. From another thread the call is
    ''' posted with BeginInvoke, and this method returns without waiting. On that form's thread, or
    ''' when no form is open yet, it runs at once on the caller's thread.
    ''' </summary>
    Public Sub InvokeAction(Of T)(ByVal anAction As Action(Of T), ByVal Arg As T)
        If Application.OpenForms.Count > 0 Then
            If Application.OpenForms(0).InvokeRequired Then
                Application.OpenForms(0).BeginInvoke(anAction, Arg)
            Else
                anAction.Invoke(Arg)
            End If
        Else
            anAction.Invoke(Arg)
        End If
    End Sub

    ''' <summary>
    ''' Same dispatch as InvokeAction, for a parameterless MethodInvoker.
    ''' </summary>
    Public Sub InvokeMethod(ByVal aMethod As MethodInvoker)
        If Application.OpenForms.Count > 0 Then
            If Application.OpenForms(0).InvokeRequired Then
                Application.OpenForms(0).BeginInvoke(aMethod)
            Else
                aMethod.Invoke()
            End If
        Else
            aMethod.Invoke()
        End If
    End Sub

    ''' <summary>
    ''' Greska, Upozorenje and Pitanje are modal message-box shortcuts that differ only in icon and
    ''' buttons. Pitanje returns DialogResult.Yes or DialogResult.No.
    ''' </summary>
    Public Sub Greska(ByVal Tekst As String, Optional ByVal Title As String = "Error")
        MessageBox.Show(Tekst, Title, MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub
    Public Sub Upozorenje(ByVal Tekst As String, Optional ByVal Title As String = "Warning")
        MessageBox.Show(Tekst, Title, MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Sub
    Public Function Pitanje(ByVal Tekst As String, Optional ByVal Title As String = "Warning") As DialogResult
        Return MessageBox.Show(Tekst, Title, MessageBoxButtons.YesNo, MessageBoxIcon.Question)
    End Function

    ''' <summary>
    ''' Mid turns 0.5 into text using the current culture, so character 2 is the separator: "0.5"
    ''' gives "." and "0,5" gives ",".
    ''' </summary>
    Public Function DecimalSeparator() As String
        Dim Separator As String

        Separator = Mid(0.5, 2, 1)

        Return Separator
    End Function

    Public Sub Speak(ByVal tekst As String, Optional ByVal Forced As Boolean = False)
        ' Mute is tested before Forced, so nothing is spoken while muted, even on a forced call.
        If Mute Then Exit Sub
        ' A forced call starts another SpeakAsync even while earlier speech is still running.
        If mSpeaking And Forced = False Then Exit Sub

        mSpeaking = True
        ' Rate and Volume are copied on each call, so changes to SpeakRate or SpeakVolume apply to
        ' the next utterance. SpeechSynthesizer accepts Rate from -10 to 10 and Volume from 0 to
        ' 100.
        mspeaker.Rate = SpeakRate
        mspeaker.Volume = SpeakVolume
        mspeaker.SpeakAsync(tekst)
    End Sub

    Public Sub ReadSettings()
        ' The defaults are set first, so a missing file or an empty Settings table still leaves
        ' known values.
        Mute = False
        SpeakRate = 1
        SpeakVolume = 100
        BeepSignal = False

        Dim ExePath As String = Application.StartupPath()
        Dim SettingsFile As String = IO.Path.Combine(ExePath, "SignalMeter_Profiles.xml")
        If IO.File.Exists(SettingsFile) Then
            Try
                dsProfiles.ReadXml(SettingsFile)

                ' Only the first Settings row is read. Its values are converted by late binding,
                ' so a missing or wrongly typed column ends in the Catch below.
                If dsProfiles.Tables("Settings").Rows.Count > 0 Then
                    Dim r As DataRow = dsProfiles.Tables("Settings").Rows(0)

                    SpeakRate = r.Item("SpeakRate")
                    SpeakVolume = r.Item("SpeakVolume")
                    BeepSignal = r.Item("BeepSignal")
                    Mute = r.Item("Mute")
                End If

            Catch ex As Exception
                ' The defaults are restored because the Try may have assigned some settings before
                ' it failed.
                Mute = False
                SpeakRate = 1
                SpeakVolume = 100
                BeepSignal = False

                Greska("Failed to read application settings from " & SettingsFile & "!" & vbCrLf & ex.Message)
            End Try
        Else
            ' With no settings file, a Settings row holding the defaults is created and a default
            ' profile is added.
            Dim r As DataRow

            If dsProfiles.Tables("Settings").Rows.Count = 0 Then
                r = dsProfiles.Tables("Settings").NewRow
            Else
                r = dsProfiles.Tables("Settings").Rows(0)
            End If

            r.Item("SpeakRate") = SpeakRate
            r.Item("SpeakVolume") = SpeakVolume
            r.Item("BeepSignal") = BeepSignal
            r.Item("Mute") = Mute

            If dsProfiles.Tables("Settings").Rows.Count = 0 Then dsProfiles.Tables("Settings").Rows.Add(r)
            dsProfiles.AcceptChanges()
            ' AddProfile saves the file itself on success, and WriteSettings then saves the same
            ' data again. If AddProfile returns False, nothing is written, and the next start
            ' comes through this branch once more.
            If AddProfile("Profile 1", "192.168.1.2", "root", Nothing, 80, False) Then
                WriteSettings()
            End If

        End If
    End Sub

    ''' <summary>
    ''' Copies the current sound settings into the first Settings row, creating that row when the
    ''' table is empty. It then writes the whole dataset, profiles included, to
    ''' SignalMeter_Profiles.xml beside the executable. Errors are shown in a message box, not
    ''' thrown.
    ''' </summary>
    Public Sub WriteSettings()
        Dim ExePath As String = Application.StartupPath
        Dim SettingsFile As String = IO.Path.Combine(ExePath, "SignalMeter_Profiles.xml")

        Try
            Dim r As DataRow

            If dsProfiles.Tables("Settings").Rows.Count = 0 Then
                r = dsProfiles.Tables("Settings").NewRow
            Else
                r = dsProfiles.Tables("Settings").Rows(0)
            End If

            r.Item("SpeakRate") = SpeakRate
            r.Item("SpeakVolume") = SpeakVolume
            r.Item("BeepSignal") = BeepSignal
            r.Item("Mute") = Mute

            If dsProfiles.Tables("Settings").Rows.Count = 0 Then dsProfiles.Tables("Settings").Rows.Add(r)
            dsProfiles.AcceptChanges()
            dsProfiles.WriteXml(SettingsFile)
        Catch ex As Exception
            Greska("Failed to write application settings to " & SettingsFile & "!" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Searches linearly for an exact Name match and decrypts the stored password into the result.
    ''' With no match, the new Box is returned with its fields unset.
    ''' </summary>
    Public Function BoxByProfileName(ByVal ProfileName As String) As Box
        Dim b As New Box
        For i As Integer = 0 To dsProfiles.Tables("Profiles").Rows.Count - 1
            Dim r As DataRow = dsProfiles.Tables("Profiles").Rows(i)
            If r.Item("Name").ToString = ProfileName Then
                b.Name = r.Item("Name")
                b.Host = r.Item("Address")
                b.Port = r.Item("Port")
                b.Username = r.Item("Username")
                b.Password = Encryption.fncDecrypt(r.Item("Password"))
                ' True maps to Enigma 1 and False to 2. AddProfile and SaveProfile store the
                ' reverse mapping, turning Enigma = 1 into True.
                Select Case r.Item("Enigma1")
                    Case True
                        b.Enigma = 1
                    Case Else
                        b.Enigma = 2
                End Select
                Exit For
            End If
        Next
        Return b
    End Function

    ''' <summary>
    ''' Rejects a duplicate name, then validates the values, then appends a row with an encrypted
    ''' password and saves the file. Each failure shows a message box and returns False instead of
    ''' throwing.
    ''' </summary>
    Public Function AddProfile(ByVal b As Box) As Boolean
        Try
            For i As Integer = 0 To dsProfiles.Tables("Profiles").Rows.Count - 1
                Dim r As DataRow = dsProfiles.Tables("Profiles").Rows(i)
                If r.Item("Name") = b.Name Then
                    Greska(String.Format("Profile {0} already exists!", b.Name), "Error")
                    Return False
                End If
            Next

            If Not VerifyBoxValues(b) Then Return False

            Dim nr As DataRow = dsProfiles.Tables("Profiles").NewRow
            nr.Item("Name") = b.Name
            nr.Item("Address") = b.Host
            nr.Item("Username") = b.Username
            nr.Item("Password") = Encryption.fncEncrypt(b.Password)
            nr.Item("Port") = b.Port
            ' Only Enigma 1 is stored as True. Any other value, such as 2, is stored as False and
            ' reads back through BoxByProfileName as 2.
            nr.Item("Enigma1") = (b.Enigma = 1)

            dsProfiles.Tables("Profiles").Rows.Add(nr)
            dsProfiles.AcceptChanges()
            WriteSettings()

            Return True
        Catch ex As Exception
            Greska(String.Format("Failed to add profile {0}!" & vbCrLf & ex.Message, b.Name), "Error")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same steps as the Box overload, with the fields passed separately. ReadSettings uses it to
    ''' create the default profile on port 80.
    ''' </summary>
    Public Function AddProfile(ByVal Name As String, ByVal Host As String, ByVal Username As String, ByVal Password As String, ByVal Port As Integer, ByVal Enigma1 As Boolean) As Boolean
        Try
            For i As Integer = 0 To dsProfiles.Tables("Profiles").Rows.Count - 1
                Dim r As DataRow = dsProfiles.Tables("Profiles").Rows(i)
                If r.Item("Name") = Name Then
                    Greska(String.Format("Profile {0} already exists!", Name), "Error")
                    Return False
                End If
            Next

            If Not VerifyBoxValues(Name, Host, Username, Password, Port, Enigma1) Then Return False

            Dim nr As DataRow = dsProfiles.Tables("Profiles").NewRow
            nr.Item("Name") = Name
            nr.Item("Address") = Host
            nr.Item("Username") = Username
            nr.Item("Password") = Encryption.fncEncrypt(Password)
            nr.Item("Port") = Port
            nr.Item("Enigma1") = Enigma1

            dsProfiles.Tables("Profiles").Rows.Add(nr)
            dsProfiles.AcceptChanges()
            WriteSettings()

            Return True
        Catch ex As Exception
            Greska(String.Format("Failed to add profile {0}!" & vbCrLf & ex.Message, Name), "Error")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes the first row whose Name matches and saves the file. Returning straight after Remove
    ''' keeps the loop from running on over the shrunken Rows collection.
    ''' </summary>
    Public Function DelProfile(ByVal Name As String) As Boolean
        Try
            For i As Integer = 0 To dsProfiles.Tables("Profiles").Rows.Count - 1
                Dim r As DataRow = dsProfiles.Tables("Profiles").Rows(i)
                If r.Item("Name") = Name Then
                    dsProfiles.Tables("Profiles").Rows.Remove(r)
                    dsProfiles.AcceptChanges()
                    WriteSettings()
                    Return True
                End If
            Next

            ' Reached only when no row matched Name.
            Greska(String.Format("Profile {0} does not exists! Unable to delete it.", Name), "Error")
            Return False
        Catch ex As Exception
            Greska(String.Format("Failed to delete profile {0}!" & vbCrLf & ex.Message, Name), "Error")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Edits, and possibly renames, the profile stored under OldName in place. The duplicate check
    ''' runs only when the name changes, so saving without a rename does not clash with the
    ''' profile's own row.
    ''' </summary>
    Public Function SaveProfile(ByVal b As Box, ByVal OldName As String) As Boolean
        Try
            If OldName <> b.Name Then
                For i As Integer = 0 To dsProfiles.Tables("Profiles").Rows.Count - 1
                    Dim r As DataRow = dsProfiles.Tables("Profiles").Rows(i)
                    If r.Item("Name") = b.Name Then
                        Greska(String.Format("Profile with name ""{0}"" already exists!", b.Name), "Error")
                        Return False
                    End If
                Next
            End If

            ' Validation runs only after OldName is found, so a missing old profile is reported
            ' even when the new values are also invalid.
            For i As Integer = 0 To dsProfiles.Tables("Profiles").Rows.Count - 1
                Dim r As DataRow = dsProfiles.Tables("Profiles").Rows(i)
                If r.Item("Name") = OldName Then
                    If Not VerifyBoxValues(b) Then Return False

                    ' nr is the same row as r, so the profile keeps its position in the table.
                    Dim nr As DataRow = dsProfiles.Tables("Profiles").Rows(i)
                    nr.Item("Name") = b.Name
                    nr.Item("Address") = b.Host
                    nr.Item("Username") = b.Username
                    ' The password is encrypted again on each save, so b.Password must hold the
                    ' plain text, as BoxByProfileName returns it.
                    nr.Item("Password") = Encryption.fncEncrypt(b.Password)
                    nr.Item("Port") = b.Port
                    nr.Item("Enigma1") = (b.Enigma = 1)
                    dsProfiles.AcceptChanges()
                    WriteSettings()

                    Return True
                End If
            Next

            Greska(String.Format("Old profile {0} does not exists!", OldName), "Error")
            Return False
        Catch ex As Exception
            Greska(String.Format("Failed to save profile {0}!" & vbCrLf & ex.Message, b.Name), "Error")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Field-by-field twin of the Box overload above, with the same checks in the same order.
    ''' </summary>
    Public Function SaveProfile(ByVal Name As String, ByVal Host As String, ByVal Username As String, ByVal Password As String, ByVal Port As Integer, ByVal Enigma1 As Boolean, ByVal OldName As String) As Boolean
        Try
            If OldName <> Name Then
                For i As Integer = 0 To dsProfiles.Tables("Profiles").Rows.Count - 1
                    Dim r As DataRow = dsProfiles.Tables("Profiles").Rows(i)
                    If r.Item("Name") = Name Then
                        Greska(String.Format("Profile with name ""{0}"" already exists!", Name), "Error")
                        Return False
                    End If
                Next
            End If

            For i As Integer = 0 To dsProfiles.Tables("Profiles").Rows.Count - 1
                Dim r As DataRow = dsProfiles.Tables("Profiles").Rows(i)
                If r.Item("Name") = OldName Then
                    If Not VerifyBoxValues(Name, Host, Username, Password, Port, Enigma1) Then Return False

                    Dim nr As DataRow = dsProfiles.Tables("Profiles").Rows(i)
                    nr.Item("Name") = Name
                    nr.Item("Address") = Host
                    nr.Item("Username") = Username
                    nr.Item("Password") = Encryption.fncEncrypt(Password)
                    nr.Item("Port") = Port
                    nr.Item("Enigma1") = Enigma1
                    dsProfiles.AcceptChanges()
                    WriteSettings()

                    Return True
                End If
            Next

            Greska(String.Format("Old profile {0} does not exists!", OldName), "Error")
            Return False
        Catch ex As Exception
            Greska(String.Format("Failed to save profile {0}!" & vbCrLf & ex.Message, Name), "Error")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks run in order and stop at the first failure, so one call reports at most one problem.
    ''' Password and Enigma are not checked. Port must lie between 26 and 65000: 25 fails, 80 passes
    ''' and 65001 fails.
    ''' </summary>
    Public Function VerifyBoxValues(ByVal b As Box) As Boolean
        If IsNothing(b.Name) OrElse b.Name.Length = 0 Then
            Greska("Profile name cannot be empty!", "Error")
            Return False
        End If

        If IsNothing(b.Host) OrElse b.Host.Length = 0 Then
            Greska("Hostname cannot be empty!", "Error")
            Return False
        End If

        If IsNothing(b.Username) OrElse b.Username.Length = 0 Then
            Greska("Username cannot be empty!", "Error")
            Return False
        End If

        ' A port of 0 gets its own message before the range test.
        If IsNothing(b.Port) OrElse b.Port = 0 Then
            Greska("Port cannot be empty!", "Error")
            Return False
        End If

        If b.Port < 26 Or b.Port > 65000 Then
            Greska("Invalid port value!", "Error")
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Same rules as the Box overload. Password and Enigma1 are accepted but not checked.
    ''' </summary>
    Public Function VerifyBoxValues(ByVal Name As String, ByVal Host As String, ByVal Username As String, ByVal Password As String, ByVal Port As Integer, ByVal Enigma1 As Boolean) As Boolean
        If IsNothing(Name) OrElse Name.Length = 0 Then
            Greska("Profile name cannot be empty!", "Error")
            Return False
        End If

        If IsNothing(Host) OrElse Host.Length = 0 Then
            Greska("Hostname cannot be empty!", "Error")
            Return False
        End If

        If IsNothing(Username) OrElse Username.Length = 0 Then
            Greska("Username cannot be empty!", "Error")
            Return False
        End If

        If IsNothing(Port) OrElse Port = 0 Then
            Greska("Port cannot be empty!", "Error")
            Return False
        End If

        If Port < 26 Or Port > 65000 Then
            Greska("Invalid port value!", "Error")
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Writes a string value under ParentKey, which defaults to HKEY_LOCAL_MACHINE, creating any
    ''' missing subkeys one level at a time. It returns False on a registry error instead of
    ''' throwing.
    ''' </summary>
    Public Function fncWriteRegistry(ByVal Kljuc As String, ByVal Postavka As String, ByVal Vrijednost As String, Optional ByVal ParentKey As Microsoft.Win32.RegistryKey = Nothing) As Boolean
        Dim Ur As Microsoft.Win32.RegistryKey
        Dim i As Integer

        ' TrimEnd removes every trailing backslash, so "Software\A\" becomes "Software\A".
        If Kljuc.EndsWith("\") Then Kljuc = Kljuc.TrimEnd(New Char() {"\"})
        ' The path needs at least two levels. A single name such as "Software" returns False
        ' without writing anything.
        If Not Kljuc.Contains("\") Then Return False
        If IsNothing(ParentKey) Then ParentKey = Microsoft.Win32.Registry.LocalMachine

        Ur = Nothing

        ' For "Software\A\B" the loop opens or creates Software, then A under it, then B under A.
        ' Each level becomes the parent of the next, so Ur ends as the deepest key.
        For i = 0 To Kljuc.Split(New Char() {"\"}).Length - 1
            Try
                ' Each segment is opened writable because the last one receives SetValue.
                Ur = ParentKey.OpenSubKey(Kljuc.Split(New Char() {"\"})(i), True)
            Catch ex As Exception
                Return False
            End Try

            If IsNothing(Ur) Then
                Try
                    Ur = ParentKey.CreateSubKey(Kljuc.Split(New Char() {"\"})(i))
                Catch ex As Exception
                    Return False
                End Try
            End If
            ParentKey = Ur
        Next

        Try
            ' A String passed to SetValue is stored as a REG_SZ value.
            Ur.SetValue(Postavka, Vrijednost)
            Ur.Close()
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Opens Kljuc read-only and returns a boxed True only when Postavka exists with a value; the
    ''' value itself comes back through the ByRef Vrijednost. A missing key leaves Vrijednost
    ''' unchanged, while a missing value sets it to Nothing.
    ''' </summary>
    Public Function fncReadRegistry(ByVal Kljuc As String, ByVal Postavka As String, Optional ByRef Vrijednost As Object = Nothing, Optional ByVal ParentKey As Microsoft.Win32.RegistryKey = Nothing) As Object
        Dim Ur As Microsoft.Win32.RegistryKey

        If IsNothing(ParentKey) Then ParentKey = Microsoft.Win32.Registry.LocalMachine

        Try
            Ur = ParentKey.OpenSubKey(Kljuc, False)
        Catch ex As Exception
            Return False
        End Try

        If Not IsNothing(Ur) Then
            Try
                Vrijednost = Ur.GetValue(Postavka)
            Catch ex As Exception
                ' The key is closed on the error path as well as the normal one.
                Ur.Close()
                Return False
            End Try
            Ur.Close()

            If IsNothing(Vrijednost) Then
                Return False
            Else
                Return True
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Writes or appends FileContent and returns True, using the system's default ANSI encoding
    ''' when none is passed. On error it shows a message unless Quiet is set, then reaches End
    ''' Function and returns False.
    ''' </summary>
    Public Function fncWriteFile(ByVal FileContent As String, ByVal FullName As String, Optional ByVal Append As Boolean = False, Optional ByVal enc As System.Text.Encoding = Nothing, Optional ByVal Quiet As Boolean = False) As Boolean
        Dim sw As IO.StreamWriter = Nothing

        Try
            If IsNothing(enc) Then enc = System.Text.Encoding.Default
            sw = New IO.StreamWriter(FullName, Append, enc)
            sw.Write(FileContent)
            Return True
        Catch ex As Exception
            If Not Quiet Then Greska("Writing file " & FullName & " failed!" & vbCrLf & ex.Message)
        Finally
            ' Close and Dispose are each wrapped in a Try because sw is still Nothing when the
            ' StreamWriter constructor fails.
            Try
                sw.Close()
            Catch ex As Exception
            End Try
            Try
                sw.Dispose()
            Catch ex As Exception
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Runs when queued speech completes, reopening Speak to non-forced calls.
    ''' </summary>
    Private Sub mspeaker_SpeakCompleted(sender As Object, e As System.Speech.Synthesis.SpeakCompletedEventArgs) Handles mspeaker.SpeakCompleted
        mSpeaking = False
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread through CheckNewVersionAsync. It first removes a .bak left by a
    ''' previous update, then downloads the version XML and compares its version with this build's
    ''' ProductVersion. True means a newer version is published.
    ''' </summary>
    Private Function fncCheckNewVersion() As Boolean
        Dim VerzijaAplikacije As New Version(Application.ProductVersion)

        ' Deleting the .bak is best effort: a failure is ignored, and the next start tries again.
        If IO.File.Exists(Application.ExecutablePath & ".bak") Then
            Try
                IO.File.Delete(Application.ExecutablePath & ".bak")
            Catch ex As Exception
            End Try
        End If

        ' Makes up to three attempts, each with a 5-second timeout. Any exception, including a
        ' malformed document or version string, moves on to the next attempt, and the third
        ' failure returns False.
        For WebRetry As Integer = 1 To 3
            Try
                Dim result As String
                Dim req As System.Net.HttpWebRequest = System.Net.HttpWebRequest.Create(VersionXmlURL)
                req.ContentType = "text/xml"
                req.Timeout = 5000

                Dim resp As System.Net.HttpWebResponse = req.GetResponse
                Dim enc As System.Text.Encoding = System.Text.Encoding.UTF8
                Dim sr As New System.IO.StreamReader(resp.GetResponseStream, enc)
                result = sr.ReadToEnd
                sr.Close()
                sr.Dispose()
                resp.Close()
                result = ResponseParser.SanitizeXmlString(result)

                Dim doc As System.Xml.XmlDocument = New System.Xml.XmlDocument()
                ' The cleaned text is parsed from a StringReader, so parsing happens after the
                ' HTTP response has been closed.
                doc.Load(New IO.StringReader(result))

                Dim node As System.Xml.XmlNodeList = doc.GetElementsByTagName("Version")

                ' Compared part by part, so 2.0.0.10 is newer than 2.0.0.9.
                If New Version(node(0).InnerText.Replace(",", ".").Trim) > VerzijaAplikacije Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                If WebRetry = 3 Then
                    Return False
                End If
                Continue For
            End Try
        Next

        Return False
    End Function

    ''' <summary>
    ''' Completion callback of the check, run on the pool thread that did the work. AsyncState
    ''' carries the delegate given to BeginInvoke, and EndInvoke collects its Boolean. The
    ''' EndInvokeCalled test keeps EndInvoke from running twice on one result.
    ''' </summary>
    Private Sub CheckVersionEnded(ByVal result As IAsyncResult)
        Dim asyncResult As System.Runtime.Remoting.Messaging.AsyncResult = TryCast(result, System.Runtime.Remoting.Messaging.AsyncResult)
        Dim bCheck As Boolean

        If Not IsNothing(asyncResult) AndAlso Not asyncResult.EndInvokeCalled Then
            delCheckVersion = CType(result.AsyncState, CheckVersionDelegate)
            bCheck = delCheckVersion.EndInvoke(result)
        End If

        CheckVersionResult = Nothing

        ' The question is asked from this background thread, and a Yes starts the download as a
        ' second asynchronous call.
        If bCheck Then
            If MessageBox.Show("New version of the application is available." & vbCrLf & "Would you like to update?", "Update application", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                UpdateVersionAsync()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Passing delCheckVersion as the state object lets CheckVersionEnded get it back for
    ''' EndInvoke.
    ''' </summary>
    Private Sub CheckNewVersionAsync()
        Dim callback As New AsyncCallback(AddressOf CheckVersionEnded)

        CheckVersionResult = delCheckVersion.BeginInvoke(callback, delCheckVersion)
    End Sub
    ''' <summary>
    ''' Removes a stale .new file, downloads the executable into memory and writes it as .new. It
    ''' then moves the running executable to .bak and moves .new into its place. Each step shows its
    ''' error and returns False, and fncCheckNewVersion deletes the .bak on a later start.
    ''' </summary>
    Private Function fncUpdateVersion() As Boolean
        If IO.File.Exists(Application.ExecutablePath & ".new") Then
            Try
                IO.File.Delete(Application.ExecutablePath & ".new")
            Catch ex As Exception
                Greska(ex.Message)

                Return False
            End Try
        End If
        Try
            Dim req As System.Net.HttpWebRequest = System.Net.HttpWebRequest.Create(VersionExeURL)
            Dim webResponse As System.Net.HttpWebResponse = req.GetResponse()
            Dim stream = webResponse.GetResponseStream()
            ' A body of unknown length (chunked) is read into a buffer that doubles as it fills.
            Dim data As Byte() = New Byte(If(webResponse.ContentLength < 0, 65535, CInt(webResponse.ContentLength))) {}
            Dim length As Integer = data.Length
            Dim i As Integer = 0

            While length > 0
                Dim m = stream.Read(data, i, length)
                If m = 0 Then
                    Exit While
                End If
                i += m
                length -= m
                ' With no length announced, filling 65536 bytes grows the buffer to 131072, and
                ' length becomes 131072 - 65536 = 65536 bytes of free space.
                If length = 0 And webResponse.ContentLength < 0 Then
                    ReDim Preserve data(data.Length * 2 - 1)
                    length = data.Length - i
                End If
            End While
            ' A download cut short of its announced length is not installed.
            If webResponse.ContentLength >= 0 And i <> webResponse.ContentLength Then Throw New IO.EndOfStreamException()

            Try
                Dim fStream As IO.FileStream = New System.IO.FileStream(Application.ExecutablePath & ".new", IO.FileMode.Create, IO.FileAccess.Write)
                ' Only the i bytes actually received are written, not the unused end of the
                ' buffer.
                fStream.Write(data, 0, i)
                stream.Close()
                fStream.Close()
            Catch ex As Exception
                Greska("Error writing new version to disk!" & vbCrLf & ex.Message)

                Return False
            End Try

            webResponse.Close()
        Catch ex As Exception
            Greska("Error downloading new version!" & vbCrLf & ex.Message)

            Return False
        End Try
        If IO.File.Exists(Application.ExecutablePath & ".bak") Then
            Try
                IO.File.Delete(Application.ExecutablePath & ".bak")
            Catch ex As Exception
                Greska(ex.Message)

                Return False
            End Try
        End If
        Try
            ' Moving the current executable aside frees its path for the downloaded file.
            IO.File.Move(Application.ExecutablePath, Application.ExecutablePath & ".bak")
        Catch ex As Exception
            Greska(ex.Message)

            Return False
        End Try
        Try
            IO.File.Move(Application.ExecutablePath & ".new", Application.ExecutablePath)
        Catch ex As Exception
            Greska(ex.Message)

            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Same EndInvoke pattern as CheckVersionEnded. On success, the user can start the new
    ''' executable and end this process.
    ''' </summary>
    Private Sub UpdateVersionEnded(ByVal result As IAsyncResult)
        Dim asyncResult As System.Runtime.Remoting.Messaging.AsyncResult = TryCast(result, System.Runtime.Remoting.Messaging.AsyncResult)
        Dim bCheck As Boolean

        If Not IsNothing(asyncResult) AndAlso Not asyncResult.EndInvokeCalled Then
            delUpdateVersion = CType(result.AsyncState, UpdateVersionDelegate)
            bCheck = delUpdateVersion.EndInvoke(result)
        End If

        UpdateVersionResult = Nothing

        If bCheck Then
            If MessageBox.Show("Update completed." & vbCrLf & "Would you like to restart application?", "Update finished", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                ' The new process starts from the same path, which now holds the downloaded file.
                Process.Start(Application.ExecutablePath)
                Application.Exit()
            End If
        End If
    End Sub
    Private Sub UpdateVersionAsync()
        Dim callback As New AsyncCallback(AddressOf UpdateVersionEnded)

        UpdateVersionResult = delUpdateVersion.BeginInvoke(callback, delUpdateVersion)
    End Sub

    Public Sub InitStyle()
        ' Visual styles must be enabled before any form is created, so Main calls this before the
        ' license dialog and the main window.
        Application.EnableVisualStyles()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Settings load first, and the license flag is then read from HKEY_CURRENT_USER. The license
    ''' dialog appears only while the flag is not set, and the update check starts in the background
    ''' just before the main window's message loop begins.
    ''' </summary>
    <STAThread()>
    Sub Main()
        ReadSettings()
        InitStyle()
        ' Agreed is passed ByRef as an Object, so the value read is converted back into it. With
        ' no key, it keeps False.
        fncReadRegistry("Software\Quarorio\ESM2", "LicenseAgreed", Agreed, Microsoft.Win32.Registry.CurrentUser)
        If Agreed = False Then frmLicense.DefInstance.ShowDialog()
        ' Checked again after the dialog: if Agreed is still False, the program ends without
        ' showing the main window.
        If Agreed = False Then Exit Sub

        CheckNewVersionAsync()

        Application.Run(frmSignalMeter.DefInstance)
    End Sub
End Module
