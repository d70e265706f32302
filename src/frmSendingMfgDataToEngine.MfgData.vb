' Collects customer and engine details, checks them, and prepares a manufacturing data block that
' is written into the engine memory image and logged to a per-dealer text file. The Load handler
' fills the fields from My.Settings and the OK handler saves them back, so entries persist between
' sessions. Once validation passes, the instruction panel and search button appear; the search
' button sets m_PresentState to PREP_FOR_GET_PORTS_STATE and enables tmrStateMachine. MergeMfgData
' encodes the fields as hex text into m_EngineSerialPortAccess.m_byteCharArray. WriteMfgData logs
' the same serial and then advances My.Settings.LastSerialNumber, so the merge must run before the
' write for both to carry one serial number.
Partial Public Class frmSendingMfgDataToEngine
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Steps of the send sequence. Values count up from zero in declaration order, so
    ''' GET_PORTS_STATE is 1 and CANCEL_STATE, the last, is 36.
    ''' </summary>
    Enum STATE_MACHINE

        PREP_FOR_GET_PORTS_STATE = 0

        GET_PORTS_STATE

        OPEN_PORT_STATE

        SEARCH_FOR_TIU_STATE

        GET_PASSWORD_STATE

        SCAN_DISABLE_STATE

        CLEAR_CONSIST_STATE

        CHECK_FOR_ENGINES_STATE

        SET_WORKING_ADDRESS_STATE

        SET_SCS_MODE_STATE

        SET_THROTTLE_STATE

        SET_VOLUME_STATE

        SET_LIGHTS_STATE

        SET_QUALITY_STATE

        GET_ENGINE_TYPE_STATE

        LONG_ADDRESS_SUPPORT_STATE

        ENGINE_MEMORY_SIZE_STATE

        PREP_FOR_READ_DATA_STATE

        READ_DATA_STATE

        FINAL_READ_DATA_STATE

        MERGE_NEW_MFG_DATA_STATE

        SET_FAST_PROGRAMMING_MODE_STATE

        PREP_FOR_ERASE_AND_WRITE_SECTOR_STATE

        ERASE_SECTOR_STATE

        BEGIN_WRITE_SECTOR_STATE

        WRITE_SECTOR_DATA_STATE

        CHECK_WRITE_SECTOR_RESPONSE_STATE

        VERIFY_SECTOR_STATE

        COMPLETE_ERASE_AND_WRITE_SECTOR_STATE

        SET_NORMAL_PROGRAMMING_MODE_STATE

        SET_VOLUME_HIGH_STATE

        SET_HORN_OFF_STATE

        SET_BELL_OFF_STATE

        SET_TIU_SCAN_ENABLE_STATE

        APPEND_TO_FILE_STATE

        COMPLETE_STATE

        CANCEL_STATE

    End Enum

    ''' <summary>
    ''' Text of the current failure. ErrorBox clears it when the user chooses Retry.
    ''' </summary>
    Dim m_errorMsg As String

    ''' <summary>
    ''' Retries left for the current step. ErrorBox sets it back to 3 when the user chooses Retry.
    ''' </summary>
    Dim m_stateRetryCount As Integer

    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents clbStatus As System.Windows.Forms.CheckedListBox
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents pnlInstructions As System.Windows.Forms.Panel
    Friend WithEvents tmrStateMachine As System.Windows.Forms.Timer
    Friend WithEvents txtDSPFilename As System.Windows.Forms.TextBox
    Friend WithEvents txtSoundFilename As System.Windows.Forms.TextBox
    Friend WithEvents txtEngineCabNumber As System.Windows.Forms.TextBox
    Friend WithEvents txtPCBRevData As System.Windows.Forms.TextBox
    Friend WithEvents txtEngineName As System.Windows.Forms.TextBox
    Friend WithEvents txtEngineRoadName As System.Windows.Forms.TextBox
    Friend WithEvents pnlCustomerData As System.Windows.Forms.Panel
    Friend WithEvents txtCustomerName As System.Windows.Forms.TextBox
    Friend WithEvents txtPhoneNumber As System.Windows.Forms.MaskedTextBox
    Friend WithEvents txtZip As System.Windows.Forms.MaskedTextBox

    ''' <summary>
    ''' Each click flips the status list between shown and hidden.
    ''' </summary>
    Private Sub lnkDetails_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkDetails.LinkClicked

        If clbStatus.Visible Then

            clbStatus.Visible = False

        Else

            clbStatus.Visible = True

        End If

    End Sub

    ''' <summary>
    ''' Reports a failure and then either leaves the state unchanged for another attempt or moves it
    ''' to CANCEL_STATE. The message includes the title, the current state name and the status label
    ''' text, so it shows which step failed.
    ''' </summary>
    Private Sub ErrorBox(ByVal errorMessage As String, Optional ByVal retryButton As Boolean = True)

        System.Media.SystemSounds.Asterisk.Play()

        If retryButton Then

            ' Cancel ends the sequence. Retry keeps m_PresentState as it is, so the same step runs
            ' again with a fresh count of 3.
            If MsgBox("An Error has occured during " & vbNewLine & Me.lblTitle.Text & vbNewLine & vbNewLine & "Logged as Error in" & vbNewLine & Me.m_PresentState.ToString & vbNewLine & Me.lblStatus.Text & vbNewLine & errorMessage, MsgBoxStyle.RetryCancel + MsgBoxStyle.Exclamation) = MsgBoxResult.Cancel Then

                Me.m_PresentState = STATE_MACHINE.CANCEL_STATE

            Else

                Me.m_errorMsg = ""

                Me.m_stateRetryCount = 3

            End If

        Else
            ' An OK-only box returns Ok when it is dismissed, so without a retry button the state
            ' always moves to CANCEL_STATE.
            If MsgBox("An Error has occured during " & vbNewLine & Me.lblTitle.Text & vbNewLine & vbNewLine & "Logged as Error in" & vbNewLine & Me.m_PresentState.ToString & vbNewLine & Me.lblStatus.Text & vbNewLine & errorMessage, MsgBoxStyle.Exclamation) = MsgBoxResult.Ok Then

                Me.m_PresentState = STATE_MACHINE.CANCEL_STATE

            End If

        End If

    End Sub

    Private Sub btnCancelDataEntry_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancelDataEntry.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Gathers every failed check into temp so that one message lists them all, rather than
    ''' stopping at the first.
    ''' </summary>
    Private Sub btnOKDataEntry_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOKDataEntry.Click

        Dim temp As String = Nothing

        If Me.txtCustomerName.Text.Trim = "" Then

            temp &= "Customer Name is required." & vbNewLine

        End If


        If Me.txtPhoneNumber.Text.Trim.Length <> 10 Then

            temp &= "Telephone Number must be full 10 digits." & vbNewLine

        End If

        ' The zip length is checked without Trim, so trailing spaces count toward the 5
        ' characters.
        If Me.txtZip.Text.Length <> 5 Then

            temp &= "Zip Code must be full 5 digits." & vbNewLine

        End If

        If Me.txtMELMEZAProductNumber.Text.Length <> 7 Then

            temp &= "MELMEZA Product Number must be full 7 digits." & vbNewLine

        End If

        If Me.txtEngineName.Text.Trim = "" Then

            temp &= "Engine Name is required." & vbNewLine

        End If

        ' Appending to Nothing yields a string, so temp stays Nothing only if every check passed.
        If temp = Nothing Then

            Me.pnlCustomerData.Visible = False

            Me.pnlInstructions.Visible = True

            Me.btnCancel.Visible = True

            Me.btnStartTIUSearch.Visible = True

        Else

            MsgBox("Errors within the required fields." & vbNewLine & vbNewLine & temp, MsgBoxStyle.Exclamation)

        End If

        ' These saves run whether or not validation passed, so rejected entries still reappear on
        ' the next Load.
        My.Settings.MfgDataCustomerName = Me.txtCustomerName.Text.ToString

        My.Settings.MfgDataAddress1 = Me.txtAddress1.Text.ToString

        My.Settings.MfgDataAddress2 = Me.txtAddress2.Text.ToString

        My.Settings.MfgDataCity = Me.txtCity.Text.ToString

        My.Settings.MfgDataState = Me.txtState.Text.ToString

        My.Settings.MfgDataZip = Me.txtZip.Text.ToString

        My.Settings.MfgDataEmail = Me.txtEmail.Text.ToString

        My.Settings.MfgDataTelephone = Me.txtPhoneNumber.Text.ToString

        My.Settings.MfgDataCabNumber = Me.txtEngineCabNumber.Text.ToString

        My.Settings.MfgDataRoadName = Me.txtEngineRoadName.Text.ToString

        My.Settings.MfgDataEngineName = Me.txtEngineName.Text.ToString

        My.Settings.MfgDataMELMEZAProductNumber = Me.txtMELMEZAProductNumber.Text.ToString

        My.Settings.MfgDataPCBRevisionData = Me.txtPCBRevData.Text.ToString

        My.Settings.MfgDataSoundFilename = Me.txtSoundFilename.Text.ToString

        My.Settings.MfgDataDspCodeFilename = Me.txtDSPFilename.Text.ToString

    End Sub

    ''' <summary>
    ''' This method merges the MFG data entered by the user
    ''' into the Memory that is read from the engine.
    ''' </summary>
    Private Sub MergeMfgData()


        Try

            Dim charByte As Byte

            ' Builds a fixed layout of right-aligned 32-character fields plus one 6-character
            ' date. PadLeft never truncates, so the layout holds only while each entry fits its
            ' width; a longer entry shifts every later field.
            Dim tempMfgData As String = Me.txtEngineCabNumber.Text.PadLeft(32, " ")

            tempMfgData &= Me.txtEngineRoadName.Text.PadLeft(32, " ")

            tempMfgData &= Me.txtEngineName.Text.PadLeft(32, " ")

            ' The serial is the dealer number in 6 columns, then YYMMDD, then the product number
            ' in 7 digits, then the next serial count. For example, dealer "123" becomes "   123"
            ' and product "45" becomes "0000045".
            Dim sernum As String = My.Settings.DealerNumber.PadLeft(6, " ")

            ' Mid from position 3 of a four-digit year keeps its last two digits.
            sernum &= Mid(Now.Year.ToString, 3, 2).PadLeft(2, "0")

            sernum &= Now.Month.ToString.PadLeft(2, "0")

            sernum &= Now.Day.ToString.PadLeft(2, "0")

            sernum &= Me.txtMELMEZAProductNumber.Text.PadLeft(7, "0")

            ' Val of an empty or non-numeric setting gives 0, so the count starts at "1". Str adds
            ' a leading space, which Trim removes; a stored "41" yields "42".
            sernum &= Str(Val(My.Settings.LastSerialNumber.Trim) + 1).Trim

            tempMfgData &= sernum.PadLeft(32, " ")

            tempMfgData &= Mid(Now.Year.ToString, 3, 2).PadLeft(2, "0")

            tempMfgData &= Now.Month.ToString.PadLeft(2, "0")

            tempMfgData &= Now.Day.ToString.PadLeft(2, "0")

            tempMfgData &= Me.txtDSPFilename.Text.PadLeft(32, " ")

            tempMfgData &= Me.txtPCBRevData.Text.PadLeft(32, " ")

            tempMfgData &= Me.txtSoundFilename.Text.PadLeft(32, " ")

            sernum = Me.txtMELMEZAProductNumber.Text.PadLeft(7, "0")

            sernum &= Me.txtPhoneNumber.Text.PadLeft(10, "0")

            ' The 7 product digits, 10 phone characters and 15 name characters add up to exactly
            ' 32. PadRight(32) guarantees that Substring(0, 15) has enough characters even for a
            ' short or empty name.
            sernum &= Me.txtCustomerName.Text.Trim.PadRight(32, " ").Substring(0, 15)

            ' Convert the temp string to bytes.

            tempMfgData &= sernum.PadLeft(32, " ")

            Dim nibble As Byte

            ' Each character takes two bytes from this address upward. The nominal layout is 262
            ' characters, so it fills 524 bytes.
            Dim nextAddress As Integer = &H3BA4

            Dim cnt As Integer = 0

            ' A character above code 255 makes Convert.ToByte throw, and the Catch below reports
            ' it.
            For cnt = 0 To tempMfgData.Length - 1

                ' First convert the character ot ASCII.

                charByte = Convert.ToByte(AscW(tempMfgData.Chars(cnt)))

                ' Then separate into two nibbles, Hi and Low.

                nibble = (charByte And &HF0) >> 4

                ' A nibble from 0 to 9 becomes "0" to "9" through +48, and 10 to 15 becomes "A" to
                ' "F" through +55. For example, "A" is &H41 and is written as the two bytes "4"
                ' and "1".
                m_EngineSerialPortAccess.m_byteCharArray(nextAddress) = IIf(nibble >= 10, nibble + 55, nibble + 48)

                nextAddress += 1

                nibble = charByte And &HF

                m_EngineSerialPortAccess.m_byteCharArray(nextAddress) = IIf(nibble >= 10, nibble + 55, nibble + 48)

                nextAddress += 1

            Next

        Catch ex As Exception

            ' Any failure, including an index beyond the array, is rethrown with the same "System
            ' Error #1" text that WriteMfgData uses.
            Throw New ApplicationException("System Error #1" & vbNewLine & ex.Message)

        End Try


    End Sub


    ''' <summary>
    ''' Appends one tab-separated record for the engine to the dealer's log file, then advances the
    ''' stored serial count.
    ''' </summary>
    Private Sub WriteMfgData()

        Dim fname As String
        Dim tempMfgData As String
        Try

            ' The first column holds the bare serial count. A later column repeats it inside the
            ' full composite serial.
            tempMfgData = Str(Val(My.Settings.LastSerialNumber.Trim) + 1).Trim() + vbTab

            tempMfgData = tempMfgData + My.Settings.DealerNumber + vbTab

            tempMfgData = tempMfgData + Me.txtMELMEZAProductNumber.Text + vbTab

            ' Here the dealer number is not padded. The engine's serial is right-aligned in 32
            ' characters, so its padding only adds leading spaces and this composite matches it.
            tempMfgData = tempMfgData + My.Settings.DealerNumber

            tempMfgData = tempMfgData + Mid(Now.Year.ToString, 3, 2)

            tempMfgData = tempMfgData + Now.Month.ToString.PadLeft(2, "0")

            tempMfgData = tempMfgData + Now.Day.ToString.PadLeft(2, "0")

            tempMfgData = tempMfgData + Me.txtMELMEZAProductNumber.Text

            tempMfgData = tempMfgData + Str(Val(My.Settings.LastSerialNumber.Trim) + 1).Trim() + vbTab

            tempMfgData = tempMfgData + Me.txtEngineCabNumber.Text.Trim() + vbTab

            tempMfgData = tempMfgData + Me.txtEngineRoadName.Text.Trim() + vbTab

            tempMfgData = tempMfgData + Me.txtEngineName.Text.Trim() + vbTab

            tempMfgData = tempMfgData + Me.txtPCBRevData.Text.Trim() + vbTab

            tempMfgData = tempMfgData + Me.txtSoundFilename.Text.Trim() + vbTab

            ' Str puts a leading space before a positive number, hence Trim.
            tempMfgData = tempMfgData + Str(Now.Year).Trim() + "/" + Str(Now.Month).Trim().PadLeft(2, "0") + "/" + Str(Now.Day).Trim().PadLeft(2, "0") + vbTab

            tempMfgData = tempMfgData + Me.txtDSPFilename.Text.Trim() + vbTab

            tempMfgData = tempMfgData + Me.txtCustomerName.Text.Trim() + vbTab

            tempMfgData = tempMfgData + Me.txtAddress1.Text.Trim() + vbTab

            tempMfgData = tempMfgData + Me.txtAddress2.Text.Trim() + vbTab

            tempMfgData = tempMfgData + Me.txtCity.Text.Trim() + vbTab

            tempMfgData = tempMfgData + Me.txtState.Text.Trim() + vbTab

            tempMfgData = tempMfgData + Me.txtZip.Text.Trim() + vbTab

            tempMfgData = tempMfgData + Me.txtPhoneNumber.Text.Trim() + vbTab

            tempMfgData = tempMfgData + Me.txtEmail.Text.Trim()

            tempMfgData = tempMfgData + vbNewLine

            ' writes to files

            fname = Application.StartupPath + "\" + My.Settings.DealerNumber + ".txt"

            ' The True argument appends, so each engine adds one line to the file, which is
            ' created on first use.
            My.Computer.FileSystem.WriteAllText(fname, tempMfgData, True)

            ' The count moves forward only after the write succeeds. If the write throws, the next
            ' engine reuses the same serial.
            My.Settings.LastSerialNumber = Str(Val(My.Settings.LastSerialNumber) + 1).Trim()

        Catch ex As Exception

            Throw New ApplicationException("System Error #1" & vbNewLine & ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Starts the sequence at its first state. Enabling tmrStateMachine is what begins the timed
    ''' steps.
    ''' </summary>
    Private Sub btnStartTIUSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStartTIUSearch.Click

        Me.m_PresentState = STATE_MACHINE.PREP_FOR_GET_PORTS_STATE

        Me.tmrStateMachine.Enabled = True

    End Sub

    ''' <summary>
    ''' Restores the fields that the OK handler saved, so repeated runs keep the previous entries.
    ''' </summary>
    Private Sub frmSendingMfgDataToEngine_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Me.txtCustomerName.Text = My.Settings.MfgDataCustomerName

        Me.txtAddress1.Text = My.Settings.MfgDataAddress1

        Me.txtAddress2.Text = My.Settings.MfgDataAddress2

        Me.txtCity.Text = My.Settings.MfgDataCity

        Me.txtState.Text = My.Settings.MfgDataState

        Me.txtZip.Text = My.Settings.MfgDataZip

        Me.txtEmail.Text = My.Settings.MfgDataEmail

        Me.txtPhoneNumber.Text = My.Settings.MfgDataTelephone

        Me.txtEngineCabNumber.Text = My.Settings.MfgDataCabNumber

        Me.txtEngineRoadName.Text = My.Settings.MfgDataRoadName

        Me.txtEngineName.Text = My.Settings.MfgDataEngineName

        Me.txtMELMEZAProductNumber.Text = My.Settings.MfgDataMELMEZAProductNumber

        Me.txtPCBRevData.Text = My.Settings.MfgDataPCBRevisionData

        Me.txtSoundFilename.Text = My.Settings.MfgDataSoundFilename

        Me.txtDSPFilename.Text = My.Settings.MfgDataDspCodeFilename

    End Sub


End Class
