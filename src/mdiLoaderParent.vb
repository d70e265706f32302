Public Class mdiLoaderParent

    ''' <summary>
    ''' Turns the choices on or off. A choice turns them off when it opens its form, and each form
    ''' turns them back on when it closes.
    ''' </summary>
    Public Sub EnableChoices(ByVal enable As Boolean)
        mnuSendMfgData.Enabled = enable
        mnuSendMfgDataWithSound.Enabled = enable
        mnuSendEEData.Enabled = enable
    End Sub

    Private Sub OpenChoice(ByVal choice As Form)
        EnableChoices(False)
        choice.MdiParent = Me
        choice.Show()
    End Sub

    Private Sub mnuSendMfgData_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSendMfgData.Click
        OpenChoice(New frmSendingMfgDataToEngine)
    End Sub

    Private Sub mnuSendMfgDataWithSound_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSendMfgDataWithSound.Click
        OpenChoice(New frmSendingMfgDataToEngineWithSound)
    End Sub

    Private Sub mnuSendEEData_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSendEEData.Click
        OpenChoice(New frmSendingEEDataToRemote)
    End Sub

End Class
