Imports MySettings = PelreVel._0_betaP.My.MySettings

''' <summary>
''' Each test runs the program's forms or its class_EngineSerialPort against a TIU started by
''' StandIn, then checks the files that TIU keeps in tiu.Dir and the program's dealer log and
''' settings.
''' </summary>
Public Class EngineTests

    'What the engine held before: every byte different from the erased &HFF
    Private Shared Function OldEngineMemory() As Byte()
        ' Being &H100000 bytes it has the 1 MB size the TIU defaults to, so the TIU loads it as
        ' engine.bin instead of starting erased; n Mod 251 stays between 0 and 250.
        Dim memory(&HFFFFF) As Byte
        For n As Integer = 0 To memory.Length - 1
            memory(n) = CByte(n Mod 251)
        Next n
        Return memory
    End Function

    Private Shared Function LogLine() As String()
        ' The log is named after the dealer number that PrepareSettings sets, and each field of a
        ' line is separated by a tab.
        Return File.ReadAllLines(Path.Combine(Application.StartupPath, "4242.txt")).Last.Split(vbTab(0))
    End Function

    Private Shared Sub PrepareSettings(ByVal tiu As StandIn)
        MySettings.Default.ComPort = tiu.Port
        MySettings.Default.DealerNumber = "4242"
        ' The tests expect "42" afterwards, in the settings and at the end of the serial number,
        ' so one send moves this on by one.
        MySettings.Default.LastSerialNumber = "41"
    End Sub

    ''' <summary>
    ''' The port is opened directly, without a form, and each test closes it itself.
    ''' </summary>
    Private Shared Function OpenPort(ByVal tiu As StandIn) As class_EngineSerialPort
        Dim port As New class_EngineSerialPort
        port.m_comPort.PortName = tiu.Port
        port.m_comPort.Open()
        Return port
    End Function

    <Fact>
    Public Sub SendsTheSerialNumberDataToTheEngine()
        Dim old() As Byte = OldEngineMemory()
        ' --locked makes the TIU answer "locked" to everything but H9, Y1, J and P, so the form
        ' must send the P password before it can finish.
        Using tiu As New StandIn("--locked", old)
            PrepareSettings(tiu)
            Dim form As New frmSendingMfgDataToEngine
            form.Show()
            EnterData(form)
            ' Stopping here lets the test hold the log open with FileShare.None while the form
            ' makes its next write.
            TickUntil(form, frmSendingMfgDataToEngine.STATE_MACHINE.APPEND_TO_FILE_STATE)
            'A log write that fails once is made again, not lost
            Using File.Open(Path.Combine(Application.StartupPath, "4242.txt"), FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)
                Tick(form)
            End Using
            TickUntil(form, frmSendingMfgDataToEngine.STATE_MACHINE.COMPLETE_STATE)
            CloseDone(form)

            Dim memory() As Byte = tiu.ReadFile("engine.bin")
            ' Dealer number, today as yyMMdd, the 7-digit entry and the next serial count make 19
            ' characters, which are padded with spaces to 32.
            Dim serialNumber As String = "4242" & Now.ToString("yyMMdd") & "1234567" & "42"
            Assert.Equal(serialNumber.PadLeft(32), System.Text.Encoding.ASCII.GetString(memory, &H1DD2 + 96, 32))
            ' Together with the next check, this proves that only &H1DD2 to &H1ED7 (262 bytes)
            ' changed.
            Assert.True(old.Take(&H1DD2).SequenceEqual(memory.Take(&H1DD2)))
            Assert.True(old.Skip(&H1ED8).SequenceEqual(memory.Skip(&H1ED8)))
            Assert.Equal({"42", "4242", "1234567", serialNumber}, LogLine.Take(4))
            Assert.Equal("42", MySettings.Default.LastSerialNumber)
        End Using
    End Sub

    <Fact>
    Public Sub SendsTheSerialNumberDataAndTheSoundFileToTheEngine()
        Dim sound(&HFFFFF) As Byte
        Dim fileName As String = Path.GetTempFileName()
        For n As Integer = 0 To sound.Length - 1
            ' n Mod 13 is never &HFF, so data lies in sectors &H0, &H4000 and &H6000 (up to
            ' &H60FF) and &H50000, and every other sector stays blank.
            sound(n) = If(n < &H1000 OrElse (n >= &H4000 AndAlso n < &H6100) OrElse (n >= &H52000 AndAlso n < &H52100), CByte(n Mod 13), &HFF)
        Next n
        sound(&H191F) = &H4     'HO
        File.WriteAllBytes(fileName, sound)
        ' Only an HO engine accepts the p parameter commands, which the last checks depend on.
        Using tiu As New StandIn("--type HO", OldEngineMemory())
            PrepareSettings(tiu)
            MySettings.Default.DealerVersion = True
            Dim form As New frmSendingMfgDataToEngineWithSound
            form.Show()
            EnterData(form)
            form.dlgOpenSoundFile.FileName = fileName
            ' Setting the private state with the dialog's FileName preset starts the machine at
            ' loading that file.
            SetField(form, "m_PresentState", frmSendingMfgDataToEngineWithSound.STATE_MACHINE.LOAD_FILE_STATE)
            TickUntil(form, frmSendingMfgDataToEngineWithSound.STATE_MACHINE.COMPLETE_STATE)
            ' The form's hex chars, two a byte, are turned back into the 1 MB image it actually
            ' sent, including its own patches.
            Dim image() As Byte = HexToBytes(CType(GetField(form, "m_MELMEZASoundFileAccess"), class_MELMEZASoundFile).m_dataCharSet, &H100000)
            CloseDone(form)
            MySettings.Default.DealerVersion = False

            Assert.True(image.SequenceEqual(tiu.ReadFile("engine.bin")))
            'The engine's own odometer and chrono data, and the dealer's loader data, are in the image
            Assert.Equal(OldEngineMemory.Skip(&H1F00).Take(8).Concat(OldEngineMemory.Skip(&H1F10).Take(8)), image.Skip(&H1F00).Take(8).Concat(image.Skip(&H1F10).Take(8)))
            ' The dealer number is padded to six places and followed by yyMMdd.
            Assert.Equal("  4242" & Now.ToString("yyMMdd"), System.Text.Encoding.ASCII.GetString(image, &H1F20, 12))
            ' The four bytes at &H1F30 hold the sum of every other byte, most significant first,
            ' so a sum of &H12ABCD is stored as 00 12 AB CD.
            Assert.Equal((image.Take(&H1F30).Sum(Function(b) CLng(b)) + image.Skip(&H1F34).Sum(Function(b) CLng(b))).ToString("X8"), BitConverter.ToString(image, &H1F30, 4).Replace("-", ""))
            ' Each p command sets one byte, so the 256 bytes come from 128 at &H4000 followed by
            ' 128 at &H6000.
            Assert.Equal(image.Skip(&H4000).Take(128).Concat(image.Skip(&H6000).Take(128)), tiu.ReadFile("ho-parameters.bin"))
            ' The TIU writes trolley only for F1, and this header has no trolley bit.
            Assert.Equal("loco", File.ReadAllText(Path.Combine(tiu.Dir, "engine-mode.txt")))
            Assert.Equal("42", LogLine()(0))
        End Using
    End Sub

    <Fact>
    Public Sub AnUnexpectedOrMissingAnswerThrows()
        ' With no options the only engine is 5, so y9 gets "no engine" and H9 gets no reply at
        ' all.
        Using tiu As New StandIn("")
            Dim port As class_EngineSerialPort = OpenPort(tiu)
            Assert.Throws(Of ApplicationException)(Sub() port.SendAndResponseLine("y9", " okay"))
            Assert.Throws(Of TimeoutException)(Sub() port.SendAndResponseLine("H9", " okay"))
            port.m_comPort.Close()
        End Using
    End Sub

    <Fact>
    Public Sub CountsTheEnginesOnTheTrack()
        Using tiu As New StandIn("--engines 12,7")
            Dim port As class_EngineSerialPort = OpenPort(tiu)
            Dim address As String = Nothing
            ' The E reply lists "12 7", which gives a count of 2 and the first address.
            Assert.Equal(2, port.CheckForExistingEngines(address))
            Assert.Equal("12", address)
            port.m_comPort.Close()
        End Using
    End Sub

    <Fact>
    Public Sub SkipsABlankSectorAndVerifiesAWrittenOne()
        Using tiu As New StandIn("--memory 2")
            Dim port As class_EngineSerialPort = OpenPort(tiu)
            Dim charAddress, maxCount As Integer
            port.SendAndResponseLine("y5", " okay")
            port.EngineMemorySize()
            Assert.Equal("Skipped", port.SendWriteSectorCommand(3, port.m_byteCharArray, charAddress, maxCount))
            ' With 2 MB, sector starts are &H0, &H2000, &H4000, &H6000, so sector 3 spans &H6000
            ' to &H7FFF; doubled for hex chars, that is &HC000 and &H4000.
            Assert.Equal({&HC000, &H4000}, {charAddress, maxCount})

            port.m_byteCharArray(&HC000) = AscW("0"c)
            ' The TIU programs by ANDing, which only clears bits, so the sector must be erased
            ' first.
            port.EraseAndVerifySector(3)
            ' Lf turns on fast programming, and the TIU refuses S without it.
            port.SendAndResponseLine("Lf", " okay")
            Assert.Equal("Success", port.SendWriteSectorCommand(3, port.m_byteCharArray, charAddress, maxCount))
            ' The TIU reads exactly &H4000 chars and then answers "S3 done".
            port.m_comPort.Write(port.m_byteCharArray, charAddress, maxCount)
            port.CheckWriteSectorResponse()
            port.VerifyWriteSector(3, port.m_byteCharArray)
            ' After this change the array no longer matches what the engine holds.
            port.m_byteCharArray(&HC001) = AscW("E"c)
            Assert.Throws(Of ApplicationException)(Sub() port.VerifyWriteSector(3, port.m_byteCharArray))
            port.m_comPort.Close()
        End Using
    End Sub

End Class
