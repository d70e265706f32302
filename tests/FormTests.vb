Imports MySettings = PelreVel._0_betaP.My.MySettings

Public Class FormTests

    <Theory>
    <InlineData(GetType(frmSendingMfgDataToEngine))>
    <InlineData(GetType(frmSendingMfgDataToEngineWithSound))>
    Public Sub OkWithGoodEntriesShowsStartAndSavesWhatTheFormRestores(ByVal formType As Type)
        ' The same checks run for both manufacturing forms.
        Dim form As Form = Activator.CreateInstance(formType)
        form.Show()
        EnterData(form)
        CType(Control(form, "btnOKDataEntry"), Button).PerformClick()
        Assert.True(Control(form, "btnStartTIUSearch").Visible)
        Assert.False(Control(form, "pnlCustomerData").Visible)
        CloseDone(form)

        ' Closing the form stored the entries in the settings.
        Assert.Equal("Ann Walker", MySettings.Default.MfgDataCustomerName)
        ' A new instance must show every entry again, read back from the settings.
        form = Activator.CreateInstance(formType)
        form.Show()
        For Each entry As KeyValuePair(Of String, String) In Entries
            Assert.Equal(entry.Value, Control(form, entry.Key).Text)
        Next entry
        CloseDone(form)
    End Sub

    <Fact>
    Public Sub AChoiceTurnsTheChoicesOffUntilItsFormCloses()
        ' The default instance is used, the one whose choices the forms turn back on.
        Dim main As mdiLoaderParent = PelreVel._0_betaP.My.MyProject.Forms.mdiLoaderParent
        Dim choices() As ToolStripMenuItem = {main.mnuSendMfgData, main.mnuSendMfgDataWithSound, main.mnuSendEEData}
        main.Show()
        ' Opening a choice turns all three choices off and shows its form as the parent's only MDI
        ' child.
        main.mnuSendEEData.PerformClick()
        Assert.All(choices, Sub(choice) Assert.False(choice.Enabled))
        Assert.IsType(Of frmSendingEEDataToRemote)(main.MdiChildren.Single)
        ' Closing that child must turn all three choices back on.
        CloseDone(main.MdiChildren.Single)
        Assert.All(choices, Sub(choice) Assert.True(choice.Enabled))
        main.Close()
    End Sub

    <Fact>
    Public Sub SettingsNeverAssignedAreSavedAndReadBackWithTheirDefaults()
        ' Only the customer name is assigned, yet after a save the others still read back as
        ' "Auto" and "100000".
        Dim settings As New MySettings With {.MfgDataCustomerName = "Ann Walker"}
        settings.Save()
        settings = New MySettings
        Assert.Equal("Auto", settings.ComPort)
        Assert.Equal("100000", settings.DealerNumber)
    End Sub

End Class
