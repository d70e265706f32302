' Collects customer and engine manufacturing details on a form, restores them from My.Settings on
' load and copies them back when OK is pressed, where required fields are also checked before the
' instructions panel and start button are revealed. Starting the search sets m_PresentState to the
' first state and enables tmrStateMachine. MergeMfgData packs the fields into fixed-width text
' blocks and writes each character as two ASCII hex digits into
' m_MELMEZASoundFileAccess.m_dataCharSet. WriteMfgData appends a tab-separated record to a
' per-dealer file and then advances LastSerialNumber. ErrorBox either cancels the state machine or
' resets its retry state.
Partial Public Class frmSendingMfgDataToEngineWithSound
    Inherits System.Windows.Forms.Form

#Region "lnkDetails_LinkClicked - hides/unhides the clbStatus CheckedListBox"

    ''' <summary>
    ''' Each click flips clbStatus between shown and hidden; nothing else changes.
    ''' </summary>
    Private Sub lnkDetails_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkDetails.LinkClicked

        If clbStatus.Visible = True Then
            clbStatus.Visible = False
        Else
            clbStatus.Visible = True
        End If

    End Sub

#End Region


#Region "ErrorBox - displays message box warning of error"

    ''' <summary>
    ''' The message shows the form title, the current state name and the status text. With retry,
    ''' Cancel moves to CANCEL_STATE, and any other answer clears m_errorMsg and resets
    ''' m_stateRetryCount to RETRY_COUNT, leaving m_PresentState as it was.
    ''' </summary>
    Private Sub ErrorBox(ByVal errorMessage As String, Optional ByVal retryButton As Boolean = True)

        System.Media.SystemSounds.Asterisk.Play()
        If retryButton = True Then
            ' Any answer other than Cancel counts as a retry.
            If MsgBox("An Error has occured during " & vbNewLine & _
                      lblTitle.Text & vbNewLine & vbNewLine & _
                      "Logged as Error in" & vbNewLine & m_PresentState.ToString & _
                      vbNewLine & lblStatus.Text & vbNewLine & errorMessage, MsgBoxStyle.RetryCancel Or MsgBoxStyle.Exclamation) = MsgBoxResult.Cancel Then
                m_PresentState = STATE_MACHINE.CANCEL_STATE

            Else
                m_errorMsg = ""
                m_stateRetryCount = RETRY_COUNT
            End If
        Else
            ' This box has only an OK button, so dismissing it returns Ok and the state becomes
            ' CANCEL_STATE.
            If MsgBox("An Error has occured during " & vbNewLine & _
                      lblTitle.Text & vbNewLine & vbNewLine & _
                      "Logged as Error in" & vbNewLine & m_PresentState.ToString & _
                      vbNewLine & lblStatus.Text & vbNewLine & errorMessage, MsgBoxStyle.Exclamation) = MsgBoxResult.Ok Then
                m_PresentState = STATE_MACHINE.CANCEL_STATE
            End If
        End If

    End Sub

#End Region


#Region "btnCancelDataEntry_Click - closes form"

    Private Sub btnCancelDataEntry_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancelDataEntry.Click

        Me.Close()

    End Sub

#End Region


#Region "btnOKDataEntry_Click - does data validation"

    ''' <summary>
    ''' Each failed rule appends a line to errMsg. Only lengths are checked, not whether the
    ''' characters are digits. The phone number is trimmed first, but zip and product number are
    ''' not, so spaces count toward their lengths.
    ''' </summary>
    Private Sub btnOKDataEntry_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOKDataEntry.Click

        Dim errMsg As String

        errMsg = Nothing

        If txtCustomerName.Text.Trim = "" Then
            errMsg = errMsg & "Customer Name is required." & vbCrLf
        End If

        If txtPhoneNumber.Text.Trim.Length <> 10 Then
            errMsg = errMsg & "Telephone Number must be full 10 digits." & vbCrLf
        End If

        If txtZip.Text.Length <> 5 Then
            errMsg = errMsg & "Zip Code must be full 5 digits." & vbCrLf
        End If

        If txtMELMEZAProductNumber.Text.Length <> 7 Then
            errMsg = errMsg & "MELMEZA Product Number must be full 7 digits." & vbCrLf
        End If

        If txtEngineName.Text.Trim = "" Then
            errMsg = errMsg & "Engine Name is required." & vbCrLf
        End If

        ' In a VB string comparison, Nothing equals an empty string, so this is true only when no
        ' rule appended a message.
        If errMsg = Nothing Then
            pnlCustomerData.Visible = False
            pnlInstructions.Visible = True
            btnCancel.Visible = True
            btnStartTIUSearch.Visible = True
        Else
            MsgBox("Errors within the required fields." & vbCrLf & vbCrLf & errMsg, MsgBoxStyle.Exclamation)
        End If

        ' These assignments run whether or not validation passed, so rejected entries are still
        ' restored by the next Load.
        My.Settings.MfgDataCustomerName = txtCustomerName.Text.ToString
        My.Settings.MfgDataAddress1 = txtAddress1.Text.ToString
        My.Settings.MfgDataAddress2 = txtAddress2.Text.ToString
        My.Settings.MfgDataCity = txtCity.Text.ToString
        My.Settings.MfgDataState = txtState.Text.ToString
        My.Settings.MfgDataZip = txtZip.Text.ToString
        My.Settings.MfgDataEmail = txtEmail.Text.ToString
        My.Settings.MfgDataTelephone = txtPhoneNumber.Text.ToString
        My.Settings.MfgDataCabNumber = txtEngineCabNumber.Text.ToString
        My.Settings.MfgDataRoadName = txtEngineRoadName.Text.ToString
        My.Settings.MfgDataEngineName = txtEngineName.Text.ToString
        My.Settings.MfgDataMELMEZAProductNumber = txtMELMEZAProductNumber.Text.ToString
        My.Settings.MfgDataPCBRevisionData = txtPCBRevData.Text.ToString
        My.Settings.MfgDataSoundFilename = txtSoundFilename.Text.ToString
        My.Settings.MfgDataDspCodeFilename = txtDSPFilename.Text.ToString

    End Sub

#End Region


#Region "MergeMfgData - merges the mfg data into the mfg data arrays"

    ''' <summary>
    ''' The record is three 32-character blocks (cab, road, engine name), a 32-character serial
    ''' block, a 6-character yymmdd date, three more 32-character blocks (DSP, PCB, sound) and a
    ''' 32-character customer block. That totals 262 characters, or 524 hex bytes from &amp;H3BA4
    ''' through &amp;H3DAF. PadLeft never truncates, so any field longer than its width makes the
    ''' record longer and pushes later bytes further along.
    ''' </summary>
    Private Sub MergeMfgData()
        Dim newData As String
        Dim mfgData As String
        Dim addr As Integer
        Dim cnt As Integer
        Dim nibble As Byte
        Dim charByte As Byte

        Try
            'engine cab number, road name and engine name are all char data
            mfgData = txtEngineCabNumber.Text.PadLeft(32, " "c)
            mfgData = mfgData & txtEngineRoadName.Text.PadLeft(32, " "c)
            mfgData = mfgData & txtEngineName.Text.PadLeft(32, " "c)

            'serial number: dealer number, date, product number and the next serial number
            newData = My.Settings.DealerNumber.PadLeft(6, " "c)
            ' Mid from position 3 for 2 characters takes the last two digits of a four-digit year.
            newData = newData & Mid(Now.Year.ToString, 3, 2).PadLeft(2, "0"c)
            newData = newData & Now.Month.ToString.PadLeft(2, "0"c)
            newData = newData & Now.Day.ToString.PadLeft(2, "0"c)
            newData = newData & txtMELMEZAProductNumber.Text.PadLeft(7, "0"c)
            ' Val gives 0 for an empty or non-numeric setting, so the first serial is "1". Str
            ' puts a leading space before non-negative numbers, which Trim removes.
            newData = newData & Str(Val(My.Settings.LastSerialNumber.Trim) + 1).Trim
            mfgData = mfgData & newData.PadLeft(32, " "c)

            mfgData = mfgData & Mid(Now.Year.ToString, 3, 2).PadLeft(2, "0"c)
            mfgData = mfgData & Now.Month.ToString.PadLeft(2, "0"c)
            mfgData = mfgData & Now.Day.ToString.PadLeft(2, "0"c)

            mfgData = mfgData & txtDSPFilename.Text.PadLeft(32, " "c)
            mfgData = mfgData & txtPCBRevData.Text.PadLeft(32, " "c)
            mfgData = mfgData & txtSoundFilename.Text.PadLeft(32, " "c)

            newData = txtMELMEZAProductNumber.Text.PadLeft(7, "0"c)
            newData = newData & txtPhoneNumber.Text.PadLeft(10, "0"c)
            ' The name is padded to at least 32 characters and then cut to 15, so short names end
            ' in spaces and long ones lose their tail. With a 7-digit product and a 10-digit phone
            ' number, this makes exactly 32 characters, so the outer PadLeft adds nothing.
            newData = newData & txtCustomerName.Text.Trim.PadRight(32, " "c).Substring(0, 15)     'chopped down from 32 to 15 bytes
            mfgData = mfgData & newData.PadLeft(32, " "c)

            addr = &H3BA4

            'merge in the data, two hex characters per char
            For cnt = 0 To mfgData.Length - 1
                ' Convert.ToByte throws for characters above 255, and the Catch below turns that
                ' into an ApplicationException.
                charByte = Convert.ToByte(AscW(mfgData.Chars(cnt)))

                ' Nibbles 0 to 9 map to codes 48 to 57 ("0" to "9"), and 10 to 15 map to 65 to 70
                ' ("A" to "F"). For example, "A" (&H41) is stored as 52 then 49, and a space
                ' (&H20) as 50 then 48.
                nibble = (charByte And &HF0) >> 4
                m_MELMEZASoundFileAccess.m_dataCharSet(addr) = IIf(nibble >= 10, nibble + 55, nibble + 48)
                addr = addr + 1
                nibble = charByte And &HF
                m_MELMEZASoundFileAccess.m_dataCharSet(addr) = IIf(nibble >= 10, nibble + 55, nibble + 48)
                addr = addr + 1
            Next

        Catch ex As Exception
            ' Only the original message text is kept; the original exception is not attached as an
            ' inner exception.
            Throw New ApplicationException("System Error #1" & vbCrLf & ex.Message)
        End Try

    End Sub

#End Region


#Region "WriteMfgData - appends mfg data to a file on disk"

    ''' <summary>
    ''' The next serial is computed with the same formula as MergeMfgData, so both carry the same
    ''' number as long as LastSerialNumber is unchanged between the two calls. Unlike the padded
    ''' device block, text fields here are trimmed and the date is written as yyyy/mm/dd.
    ''' </summary>
    Private Sub WriteMfgData()

        Dim fileName As String
        Dim stringData As String

        Try
            ' The first column is the bare next serial number, followed by the dealer and product
            ' numbers.
            stringData = Str(Val(My.Settings.LastSerialNumber.Trim) + 1).Trim & vbTab
            stringData = stringData & My.Settings.DealerNumber & vbTab
            stringData = stringData & txtMELMEZAProductNumber.Text & vbTab
            ' This column joins the dealer number, yymmdd, the product number and the serial with
            ' no separators or padding. The padded block in MergeMfgData is right-aligned, so its
            ' padding only adds leading spaces.
            stringData = stringData & My.Settings.DealerNumber

            stringData = stringData & Mid(Now.Year.ToString, 3, 2)
            stringData = stringData & Now.Month.ToString.PadLeft(2, "0"c)
            stringData = stringData & Now.Day.ToString.PadLeft(2, "0"c)
            stringData = stringData & txtMELMEZAProductNumber.Text

            stringData = stringData & Str(Val(My.Settings.LastSerialNumber.Trim) + 1).Trim & vbTab

            stringData = stringData & txtEngineCabNumber.Text.Trim & vbTab
            stringData = stringData & txtEngineRoadName.Text.Trim & vbTab
            stringData = stringData & txtEngineName.Text.Trim & vbTab
            stringData = stringData & txtPCBRevData.Text.Trim & vbTab
            stringData = stringData & txtSoundFilename.Text.Trim & vbTab

            ' Str of a four-digit year is trimmed to four characters; month and day are padded to
            ' two digits.
            stringData = stringData & Str(Now.Year).Trim & "/" & Str(Now.Month).Trim.PadLeft(2, "0"c) & _
                                    "/" & Str(Now.Day).Trim.PadLeft(2, "0"c) & vbTab

            stringData = stringData & txtDSPFilename.Text.Trim & vbTab
            stringData = stringData & txtCustomerName.Text.Trim & vbTab
            stringData = stringData & txtAddress1.Text.Trim & vbTab
            stringData = stringData & txtAddress2.Text.Trim & vbTab
            stringData = stringData & txtCity.Text.Trim & vbTab
            stringData = stringData & txtState.Text.Trim & vbTab
            stringData = stringData & txtZip.Text.Trim & vbTab
            stringData = stringData & txtPhoneNumber.Text.Trim & vbTab
            stringData = stringData & txtEmail.Text.Trim
            stringData = stringData & vbCrLf

            fileName = Application.StartupPath() & "\" & My.Settings.DealerNumber & ".txt"
            ' Append mode creates the file if it is missing. Because the serial increment comes
            ' after this call, a failed write leaves LastSerialNumber unchanged.
            My.Computer.FileSystem.WriteAllText(fileName, stringData, True)

            'increment the serial number

            My.Settings.LastSerialNumber = Str(Val(My.Settings.LastSerialNumber) + 1).Trim

        Catch ex As Exception
            Throw New ApplicationException("System Error #1" & vbCrLf & ex.Message)

        End Try

    End Sub

#End Region


    ''' <summary>
    ''' Processing begins at SELECT_FILE_STATE only once the timer is enabled.
    ''' </summary>
    Private Sub btnStartTIUSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStartTIUSearch.Click

        m_PresentState = STATE_MACHINE.SELECT_FILE_STATE
        tmrStateMachine.Enabled = True

    End Sub

    ''' <summary>
    ''' Fills every field from the values that btnOKDataEntry_Click stored.
    ''' </summary>
    Private Sub frmSendingMfgDataToEngineWithSound_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        txtCustomerName.Text = My.Settings.MfgDataCustomerName
        txtAddress1.Text = My.Settings.MfgDataAddress1
        txtAddress2.Text = My.Settings.MfgDataAddress2
        txtCity.Text = My.Settings.MfgDataCity
        txtState.Text = My.Settings.MfgDataState
        txtZip.Text = My.Settings.MfgDataZip
        txtEmail.Text = My.Settings.MfgDataEmail
        txtPhoneNumber.Text = My.Settings.MfgDataTelephone
        txtEngineCabNumber.Text = My.Settings.MfgDataCabNumber
        txtEngineRoadName.Text = My.Settings.MfgDataRoadName
        txtEngineName.Text = My.Settings.MfgDataEngineName
        txtMELMEZAProductNumber.Text = My.Settings.MfgDataMELMEZAProductNumber
        txtPCBRevData.Text = My.Settings.MfgDataPCBRevisionData
        txtSoundFilename.Text = My.Settings.MfgDataSoundFilename
        txtDSPFilename.Text = My.Settings.MfgDataDspCodeFilename

    End Sub

    ''' <summary>
    ''' Members have no explicit values, so they count up from 0 in declaration order, with
    ''' SELECT_FILE_STATE as 0. ErrorBox shows the member name through ToString.
    ''' </summary>
    Public Enum STATE_MACHINE
        SELECT_FILE_STATE
        LOAD_FILE_STATE
        PREP_FOR_GET_PORTS_STATE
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
        TRANSFER_MFG_DATA_STATE
        DEALER_INSERT_LOADER_INFO_STATE
        TRANSFER_ODOMETER_DATA_STATE
        TRANSFER_CHRONOMETER_DATA_STATE
        MERGE_NEW_MFG_DATA_STATE
        CALCULATE_CHECKSUM_STATE
        SET_FAST_PROGRAMMING_MODE_STATE
        PREP_FOR_ERASE_AND_WRITE_SECTOR_STATE
        ERASE_SECTOR_STATE
        BEGIN_WRITE_SECTOR_STATE
        WRITE_SECTOR_DATA_STATE
        CHECK_WRITE_SECTOR_RESPONSE_STATE
        VERIFY_SECTOR_STATE
        COMPLETE_ERASE_AND_WRITE_SECTOR_STATE
        WRITE_HO_EE_PARAM_STATE
        SET_NORMAL_PROGRAMMING_MODE_STATE
        ERASE_PARAMETER_SECTORS_STATE
        FACTORY_RESET_STATE
        SET_WORKING_ADDRESS_AGAIN_STATE
        SET_SCS_MODE_AGAIN_STATE
        SET_VOLUME_LOW_STATE
        SET_VOLUME_HIGH_STATE
        SET_DIRECTION_FWD_STATE
        SET_DIRECTION_REV_STATE
        SET_DIRECTION_FWD_AGAIN_STATE
        SET_VOLUME_HIGH_AGAIN_STATE
        SET_HORN_OFF_STATE
        SET_BELL_OFF_STATE
        SET_TIU_SCAN_ENABLE_STATE
        APPEND_TO_FILE_STATE
        COMPLETE_STATE
        CANCEL_STATE

    End Enum

End Class
