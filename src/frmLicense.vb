''' <summary>
''' Lazily keeps a single shared license dialog, and its buttons record the user's choice in
''' main.Agreed before closing the form.
''' </summary>
Public Class frmLicense

#Region "Declarations"
    Private Shared m_vb6FormDefInstance As frmLicense
    Private Shared m_InitializingDefInstance As Boolean

    Public Shared Property DefInstance() As frmLicense
        Get
            ' A closed form is disposed and cannot be shown again, so the next access after a
            ' close builds a fresh dialog.
            If m_vb6FormDefInstance Is Nothing OrElse m_vb6FormDefInstance.IsDisposed Then
                ' This flag is True only while the constructor runs inside this getter.
                m_InitializingDefInstance = True
                m_vb6FormDefInstance = New frmLicense()
                m_InitializingDefInstance = False
            End If
            DefInstance = m_vb6FormDefInstance
        End Get
        Set(ByVal Value As frmLicense)
            m_vb6FormDefInstance = Value
        End Set
    End Property
#End Region

#Region "Event Handlers"
    ''' <summary>
    ''' Agreeing is stored under HKCU, so the next start skips this dialog.
    ''' </summary>
    Private Sub btnAgree_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAgree.Click
        main.Agreed = True
        main.fncWriteRegistry("Software\Quarorio\ESM2", "LicenseAgreed", "True", Microsoft.Win32.Registry.CurrentUser)
        Me.Close()
    End Sub

    Private Sub btnDecline_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDecline.Click
        ' Declining writes nothing to the registry; main.Agreed alone holds the refusal.
        main.Agreed = False
        Me.Close()
    End Sub
#End Region

End Class
