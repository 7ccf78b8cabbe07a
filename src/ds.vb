''' <summary>
''' The settings DataSet that ReadSettings and WriteSettings keep as SignalMeter_Profiles.xml beside
''' the exe: one Settings row with the sound toggles, and one Profiles row for each receiver.
''' </summary>
Public Class ds
    Inherits DataSet

    Public Sub New()
        DataSetName = "ds"

        Dim Settings As DataTable = Tables.Add("Settings")
        Settings.Columns.Add("SpeakRate", GetType(Integer))
        Settings.Columns.Add("SpeakVolume", GetType(Integer))
        Settings.Columns.Add("BeepSignal", GetType(Boolean))
        Settings.Columns.Add("Mute", GetType(Boolean))

        Dim Profiles As DataTable = Tables.Add("Profiles")
        Profiles.Columns.Add("Name", GetType(String))
        Profiles.Columns.Add("Address", GetType(String))
        Profiles.Columns.Add("Port", GetType(Integer))
        Profiles.Columns.Add("Username", GetType(String))
        Profiles.Columns.Add("Password", GetType(String))
        Profiles.Columns.Add("Enigma1", GetType(Boolean))
    End Sub
End Class
