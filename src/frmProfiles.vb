''' <summary>
''' The profile manager: lists main.dsProfiles' profiles and adds, saves (with rename) and deletes
''' them through main's profile functions, whose checks and messages judge the input.
''' </summary>
Public Class frmProfiles

#Region "Declarations"
    Private Shared m_vb6FormDefInstance As frmProfiles
    Private Shared m_InitializingDefInstance As Boolean

    Public Shared Property DefInstance() As frmProfiles
        Get
            ' Creates a new form when none exists or the previous one was closed and disposed.
            If m_vb6FormDefInstance Is Nothing OrElse m_vb6FormDefInstance.IsDisposed Then
                m_InitializingDefInstance = True
                m_vb6FormDefInstance = New frmProfiles()
                m_InitializingDefInstance = False
            End If
            ' Assigning to the property name inside its own Get sets the value the getter returns,
            ' so the cached form is handed back.
            DefInstance = m_vb6FormDefInstance
        End Get
        Set(ByVal Value As frmProfiles)
            m_vb6FormDefInstance = Value
        End Set
    End Property
#End Region

#Region "Profile subs"
    ''' <summary>Refills the list and selects the named profile, if it is there.</summary>
    Private Sub FillProfiles(ByVal SelectName As String)
        lbProfiles.Items.Clear()
        For Each r As DataRow In main.dsProfiles.Tables("Profiles").Rows
            lbProfiles.Items.Add(r.Item("Name").ToString)
        Next
        ' IndexOf gives -1 for a name that is not in the list, which leaves nothing selected
        ' (FillProfiles("") always does this). Setting a real index raises SelectedIndexChanged,
        ' which reloads the edit fields from that profile.
        lbProfiles.SelectedIndex = lbProfiles.Items.IndexOf(SelectName)
    End Sub

    Private Function BoxFromFields() As Box
        Dim b As New Box
        b.Name = txtName.Text
        b.Host = txtAddress.Text
        b.Port = nudPort.Value
        b.Username = txtUsername.Text
        b.Password = txtPassword.Text
        ' The Enigma 1 button gives 1, and every other state of the buttons gives 2.
        b.Enigma = If(rbEnigma1.Checked, 1, 2)
        Return b
    End Function
#End Region

#Region "Event Handlers"
    Private Sub frmProfiles_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        FillProfiles("")
        ' FillProfiles("") selected nothing, so the first profile is chosen here to fill the
        ' fields. With no profiles, the fields keep their designer values.
        If lbProfiles.Items.Count > 0 Then lbProfiles.SelectedIndex = 0
    End Sub

    Private Sub lbProfiles_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbProfiles.SelectedIndexChanged
        ' At index -1 (nothing selected, for example after Items.Clear), the fields are not
        ' touched.
        If lbProfiles.SelectedIndex < 0 Then Exit Sub

        ' The list's Text is the selected item, which FillProfiles filled with the profile name.
        Dim b As Box = main.BoxByProfileName(lbProfiles.Text)
        txtName.Text = b.Name
        txtAddress.Text = b.Host
        nudPort.Value = b.Port
        txtUsername.Text = b.Username
        txtPassword.Text = b.Password
        rbEnigma1.Checked = (b.Enigma = 1)
        rbEnigma2.Checked = (b.Enigma = 2)
    End Sub

    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdd.Click
        Dim b As Box = BoxFromFields()
        ' The list is refilled only when AddProfile succeeds, and then the new profile is selected
        ' by its name.
        If main.AddProfile(b) Then FillProfiles(b.Name)
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        If lbProfiles.SelectedIndex < 0 Then Exit Sub

        Dim b As Box = BoxFromFields()
        ' The selected name is passed as the old name, so an edited Name field renames that
        ' profile, and the refill then selects it under its new name.
        If main.SaveProfile(b, lbProfiles.Text) Then FillProfiles(b.Name)
    End Sub

    Private Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelete.Click
        If lbProfiles.SelectedIndex < 0 Then Exit Sub

        ' After a delete nothing is selected, so the fields still show the deleted profile until
        ' another one is picked.
        If main.DelProfile(lbProfiles.Text) Then FillProfiles("")
    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub
#End Region

End Class
