''' <summary>
''' Remote control keys that BoxCommand.RCCommand sends. The value goes into the receiver's URL as a
''' number, so each member is the receiver's key code (the Linux input code).
''' </summary>
Public Class Links
    Public Enum RCCommandCode
        VolumeDown = 114
        VolumeUp = 115
    End Enum
End Class
