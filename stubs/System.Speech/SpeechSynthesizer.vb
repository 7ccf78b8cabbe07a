' Stand-in for System.Speech's SpeechSynthesizer, which has no Mono implementation: only the members
' that ESM2 calls. The text goes to Debian's espeak-ng with the rate and volume, and SpeakCompleted
' is raised when it is done, also when espeak-ng could not run.
Namespace System.Speech.Synthesis
    Public Class SpeakCompletedEventArgs
        Inherits Global.System.EventArgs
    End Class

    Public Class SpeechSynthesizer
        ''' <summary>-10 (slowest) to 10 (fastest); 0 is espeak-ng's own 175 words a minute.</summary>
        Public Property Rate As Integer
        ''' <summary>0 to 100; 100 is espeak-ng's own amplitude.</summary>
        Public Property Volume As Integer = 100

        Public Event SpeakCompleted As Global.System.EventHandler(Of SpeakCompletedEventArgs)

        Public Sub SpeakAsync(ByVal textToSpeak As String)
            Dim t As New Global.System.Threading.Thread(Sub() Speak(textToSpeak, Rate, Volume))
            t.IsBackground = True
            t.Start()
        End Sub

        Private Sub Speak(ByVal text As String, ByVal speakRate As Integer, ByVal speakVolume As Integer)
            Try
                Dim psi As New Global.System.Diagnostics.ProcessStartInfo("espeak-ng", String.Format("-s {0} -a {1} --stdin", 175 + speakRate * 15, speakVolume))
                psi.UseShellExecute = False
                psi.RedirectStandardInput = True
                psi.RedirectStandardError = True
                Using p As Global.System.Diagnostics.Process = Global.System.Diagnostics.Process.Start(psi)
                    p.StandardInput.WriteLine(text)
                    p.StandardInput.Close()
                    p.StandardError.ReadToEnd()
                    p.WaitForExit()
                End Using
            Catch ex As Global.System.Exception
                ' espeak-ng is missing or failed: the reading is skipped, and the next one may run.
            End Try
            RaiseEvent SpeakCompleted(Me, New SpeakCompletedEventArgs())
        End Sub
    End Class
End Namespace
