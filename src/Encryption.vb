Imports System.Security.Cryptography

''' <summary>
''' Encrypts the profile passwords kept in SignalMeter_Profiles.xml with AES, stored as Base64 text.
''' An empty or missing password is stored empty.
''' </summary>
Module Encryption
    Private ReadOnly Key As Byte() = System.Text.Encoding.ASCII.GetBytes("Quarorio-ESM2-SignalMeter-Key-32")
    Private ReadOnly IV As Byte() = System.Text.Encoding.ASCII.GetBytes("ESM2-Profile-IV!")

    Public Function fncEncrypt(ByVal Text As String) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        Using aes As Aes = Aes.Create(), enc As ICryptoTransform = aes.CreateEncryptor(Key, IV)
            Dim data As Byte() = System.Text.Encoding.UTF8.GetBytes(Text)
            Return Convert.ToBase64String(enc.TransformFinalBlock(data, 0, data.Length))
        End Using
    End Function

    Public Function fncDecrypt(ByVal Text As String) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        Using aes As Aes = Aes.Create(), dec As ICryptoTransform = aes.CreateDecryptor(Key, IV)
            Dim data As Byte() = Convert.FromBase64String(Text)
            Return System.Text.Encoding.UTF8.GetString(dec.TransformFinalBlock(data, 0, data.Length))
        End Using
    End Function
End Module
