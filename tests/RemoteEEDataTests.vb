Imports MySettings = PelreVel._0_betaP.My.MySettings

Public Class RemoteEEDataTests

    <Fact>
    Public Sub SendsTheEEDataToTheRemote()
        Dim data(2047) As Byte
        Dim fileName As String = Path.GetTempFileName()
        ' A fixed seed gives the same 2048 bytes on every run.
        Call New Random(7).NextBytes(data)
        File.WriteAllBytes(fileName, data)
        ' --remote makes the TIU answer J with a download request and then take each line as a
        ' record.
        Using tiu As New StandIn("--remote")
            MySettings.Default.ComPort = tiu.Port
            Dim form As New frmSendingEEDataToRemote
            form.Show()
            form.dlgOpenEEDataFile.FileName = fileName
            SetField(form, "m_PresentState", frmSendingEEDataToRemote.STATE_MACHINE.LOAD_FILE_STATE)
            TickUntil(form, frmSendingEEDataToRemote.STATE_MACHINE.COMPLETE_STATE)
            ' The TIU saves only on the end record, which can come after COMPLETE_STATE, so the
            ' test waits up to 50 × 100 ms.
            For n As Integer = 1 To 50
                If File.Exists(Path.Combine(tiu.Dir, "remote-ee.bin")) Then Exit For
                Threading.Thread.Sleep(100)
            Next n
            CloseDone(form)
            Assert.Equal(data, tiu.ReadFile("remote-ee.bin"))
        End Using
    End Sub

    <Fact>
    Public Sub ConvertFileMakesAddressedRecordsWithChecksumsAndAnEndRecord()
        Dim data(31) As Byte
        Dim fileName As String = Path.GetTempFileName()
        Dim eeFile As New class_EERemoteFile
        data(16) = &HAB
        data(31) = &H1
        File.WriteAllBytes(fileName, data)
        eeFile.ConvertFile(fileName)
        ' Checksum is the low nibble of the address bytes plus the data: &H10 + &HAB + &H01 = &HBC
        ' gives "C"; the end record holds only the address, &H0020 (32 bytes), and a "0".
        Assert.Equal({"0000" & New String("0"c, 32) & "0", "0010AB" & New String("0"c, 28) & "01C", "00200"}, eeFile.m_dataRecords)
    End Sub

    <Fact>
    Public Sub AnEmptyFileIsRefused()
        ' A fresh temp file is empty.
        Assert.Throws(Of ApplicationException)(Sub() Call New class_EERemoteFile().ConvertFile(Path.GetTempFileName()))
    End Sub

End Class
