' A Windows form walks the user through sending EE data to a Remote with a timer-driven state
' machine. The user picks a file, which is passed to ConvertFile. The form then cycles through
' serial ports until a TIU answers, waits for the Remote's download command, and sends the records
' one block at a time, checking each acknowledgement. Each tick runs a single state, and that
' state sets m_PresentState for the next tick. The tick handler and ErrorBox share the state, the
' retry counter and the accumulated error text. The start button enters the machine, and
' CANCEL_STATE or FormClosing ends it.
Option Explicit On
Imports System.IO

Public Class frmSendingEEDataToRemote

    Public Const ADDRESS_SIZE = 4
    Public Const DATA_SIZE = 32
    Public Const CHECKSUM_SIZE = 1

    ''' <summary>
    ''' Number of consecutive failures allowed in one state before ErrorBox appears. With 3, the
    ''' first two failures only add to m_errorMsg, and the third drops the count to 0 and shows the
    ''' dialog.
    ''' </summary>
    Private Const RETRY_COUNT As Integer = 3
    ''' <summary>
    ''' Collects the message from each failed attempt in the current state, so the dialog lists them
    ''' all. It is cleared on success and when the user picks Retry.
    ''' </summary>
    Private m_errorMsg As String = ""
    Private m_stateRetryCount As Integer = RETRY_COUNT

    Public Enum STATE_MACHINE
        SELECT_FILE_STATE
        LOAD_FILE_STATE
        PREP_FOR_GET_PORTS_STATE
        GET_PORTS_STATE
        OPEN_PORT_STATE
        SEARCH_FOR_TIU_STATE
        CHECK_FOR_DOWNLOAD_STATE
        PREP_FOR_SEND_DATA_STATE
        SEND_DATA_STATE
        WAIT_FOR_ACK_NACK_STATE
        COMPLETE_STATE
        CANCEL_STATE
    End Enum
    ''' <summary>
    ''' Read on every timer tick to choose which step runs. The form starts at file selection.
    ''' </summary>
    Private m_PresentState As STATE_MACHINE = STATE_MACHINE.SELECT_FILE_STATE

    ''' <summary>
    ''' Serial wrapper whose m_comPort this form opens, renames and closes directly.
    ''' </summary>
    Private m_TIURemoteEEDataSerialPortAccess As New class_TIURemoteEEDataSerialPort
    ''' <summary>
    ''' Holds m_dataRecords after ConvertFile. Its length sets the progress bar ranges and tells the
    ''' send loop where to stop.
    ''' </summary>
    Private m_EERemoteFileAccess As New class_EERemoteFile

    ''' <summary>
    ''' Only closes the form. The confirmation prompt and port cleanup happen in FormClosing.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' The prompt is skipped once the machine has reached CANCEL_STATE, which happens after
    ''' completion or an error Cancel, so those closes go through silently. No is the default
    ''' button, and answering No keeps the form open.
    ''' </summary>
    Private Sub frmSendingEEDataToRemote_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If m_PresentState <> STATE_MACHINE.CANCEL_STATE Then
            If MsgBox("Are you sure you want to stop" & vbCrLf & "Sending then EE Data to the Remote?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2) = MsgBoxResult.No Then
                e.Cancel = True
                Exit Sub
            End If
        End If

        ' The port is closed first so it is freed before the parent's menu choices are re-enabled
        ' and the timer stops.
        If m_TIURemoteEEDataSerialPortAccess.m_comPort.IsOpen Then
            m_TIURemoteEEDataSerialPortAccess.m_comPort.Close()
        End If

        mdiLoaderParent.EnableChoices(True)
        tmrStateMachine.Enabled = False
    End Sub


    ''' <summary>
    ''' The Static locals keep their values between ticks. PbCount holds the next record index,
    ''' selectedPortIndex holds the port being tried, and SearchCount numbers the search attempts.
    ''' </summary>
    Private Sub tmrStateMachine_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrStateMachine.Tick
        Static PbCount As Integer = 0
        Static selectedPortIndex As Integer = -1
        Static SearchCount As Integer = 0

        ' The timer is stopped while a state runs, so a modal dialog or a slow serial call cannot
        ' let another tick re-enter. It is restarted at the end, except in CANCEL_STATE, which
        ' exits early.
        tmrStateMachine.Enabled = False

        Me.Cursor = Cursors.AppStarting
        
        Select Case m_PresentState
                Case STATE_MACHINE.SELECT_FILE_STATE
                    Try
                        dlgOpenEEDataFile.InitialDirectory = Application.StartupPath & "\My MELMEZA Files"
                        If dlgOpenEEDataFile.ShowDialog() = Windows.Forms.DialogResult.OK Then
                            m_PresentState = STATE_MACHINE.LOAD_FILE_STATE
                        Else
                            m_PresentState = STATE_MACHINE.CANCEL_STATE
                        End If
                    Catch ex As Exception
                        m_PresentState = STATE_MACHINE.CANCEL_STATE
                    End Try

                ' If conversion fails, the state becomes CANCEL, but the panel and label updates
                ' below still run. The next tick then closes the form.
                Case STATE_MACHINE.LOAD_FILE_STATE
                    Try
                        m_EERemoteFileAccess.ConvertFile(dlgOpenEEDataFile.FileName)
                        m_PresentState = STATE_MACHINE.GET_PORTS_STATE
                    Catch ex As Exception
                        MsgBox("Remote EE Data File Error.   Try again or call for support." & vbCrLf & vbCrLf & dlgOpenEEDataFile.FileName & vbCrLf & ex.Message, MsgBoxStyle.Critical)
                        m_PresentState = STATE_MACHINE.CANCEL_STATE
                    End Try

                    btnStartTIUSearch.Visible = False
                    pnlInstructions.Visible = True
                    grpStatusBox.Visible = True
                    btnCancel.Visible = True

                    SearchCount = 0
                    ' Long paths are shortened to "..." plus their last 47 characters so they fit
                    ' the label.
                    If dlgOpenEEDataFile.FileName.Length < 47 Then
                        lblFileLoaded.Text = dlgOpenEEDataFile.FileName
                    Else
                        lblFileLoaded.Text = "..." & Strings.Right(dlgOpenEEDataFile.FileName.ToString, 47)
                    End If

                Case STATE_MACHINE.GET_PORTS_STATE
                    If My.Computer.Ports.SerialPortNames.Count = 0 Then
                        MsgBox("Critical Error. Unable to continue." & vbCrLf & "No serial ports are detected on this computer.", MsgBoxStyle.Critical)
                        m_PresentState = STATE_MACHINE.CANCEL_STATE
                    Else
                        ' On the first visit the last port is chosen. Each later visit steps one
                        ' lower and wraps back to the last after index 0. With three ports the
                        ' order is 2, 1, 0, 2, and so on. The range check also covers a port list
                        ' that has shrunk since the last visit.
                        If selectedPortIndex = -1 Then
                            'Start at the last port listed, Easier for User to understand which port is being tried.
                            selectedPortIndex = My.Computer.Ports.SerialPortNames.Count - 1
                        Else
                            selectedPortIndex -= 1
                            If selectedPortIndex < 0 Or selectedPortIndex >= My.Computer.Ports.SerialPortNames.Count Then
                                selectedPortIndex = My.Computer.Ports.SerialPortNames.Count - 1
                            End If
                        End If
                        m_PresentState = STATE_MACHINE.OPEN_PORT_STATE
                    End If

                Case STATE_MACHINE.OPEN_PORT_STATE
                    Dim portName As String
                    ' When the setting is anything but "Auto", the configured port is used on
                    ' every pass, so the index cycling has no effect.
                    If My.Settings.ComPort = "Auto" Then
                        portName = My.Computer.Ports.SerialPortNames(selectedPortIndex)
                    Else
                        portName = My.Settings.ComPort
                    End If

                    Try
                        ' The port is closed before its name is changed, since the name cannot be
                        ' set on an open port. It is then reopened at 9600 baud.
                        If m_TIURemoteEEDataSerialPortAccess.m_comPort.IsOpen Then
                            m_TIURemoteEEDataSerialPortAccess.m_comPort.Close()
                        End If
                        m_TIURemoteEEDataSerialPortAccess.m_comPort.PortName = portName
                        m_TIURemoteEEDataSerialPortAccess.m_comPort.BaudRate = 9600
                        m_TIURemoteEEDataSerialPortAccess.m_comPort.Open()
                        m_PresentState = STATE_MACHINE.SEARCH_FOR_TIU_STATE

                    Catch ex As Exception
                        ' OK goes back to try the next port in the cycle, and Cancel ends the
                        ' session.
                        If MsgBox("WARNING: Unable to search for TIU on " & portName & vbCrLf & ex.Message & vbCrLf & vbCrLf & "Another running program may be using this port.", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkCancel Or MsgBoxStyle.Question) = MsgBoxResult.Ok Then
                            m_PresentState = STATE_MACHINE.GET_PORTS_STATE
                        Else
                            m_PresentState = STATE_MACHINE.CANCEL_STATE
                        End If

                    End Try

                Case STATE_MACHINE.SEARCH_FOR_TIU_STATE
                    ' PadRight grows the string " " to SearchCount characters with dots. At a
                    ' count of 4 the suffix is " ..." and at 0 or 1 it is just the space.
                    lblStatus.Text = "Searching for TIU on " & m_TIURemoteEEDataSerialPortAccess.m_comPort.PortName.ToString() & " ".PadRight(SearchCount, ".")
                    SearchCount += 1
                    ' The count passes 50 on every 51st attempt, which shows the warning and
                    ' starts the count again.
                    If SearchCount > 50 Then
                        MsgBox("WARNING: The program is having a hard time finding a TIU connected." & vbCrLf & _
                               "Confirm that all the connections are correct and cycle power on the TIU.", MsgBoxStyle.Exclamation)
                        SearchCount = 0
                    End If


                    clbStatus.Items.Insert(0, lblStatus.Text)
                    Update()

                    ' Any exception here moves straight on to the next port without using the
                    ' retry counter.
                    Try
                        m_TIURemoteEEDataSerialPortAccess.CheckForTIUReady()
                        m_errorMsg = ""
                        m_stateRetryCount = RETRY_COUNT
                        m_PresentState = STATE_MACHINE.CHECK_FOR_DOWNLOAD_STATE
                    Catch ex As Exception
                        m_PresentState = STATE_MACHINE.GET_PORTS_STATE
                    End Try

                Case STATE_MACHINE.CHECK_FOR_DOWNLOAD_STATE
                    lblStatus.Text = "Waiting for download command from Remote using TIU on " & m_TIURemoteEEDataSerialPortAccess.m_comPort.PortName.ToString()
                    clbStatus.Items.Insert(0, lblStatus.Text)
                    Update()

                    ' A failure leaves the state unchanged, so the check repeats on the next tick.
                    ' The retry count only decides when ErrorBox is shown.
                    Try
                        m_TIURemoteEEDataSerialPortAccess.CheckForDownloadResponse()
                        m_errorMsg = ""
                        m_stateRetryCount = RETRY_COUNT
                        m_PresentState = STATE_MACHINE.PREP_FOR_SEND_DATA_STATE
                    Catch ex As Exception
                        m_errorMsg &= vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                        m_stateRetryCount -= 1
                        If m_stateRetryCount <= 0 Then
                            ErrorBox(m_errorMsg)
                        End If
                    End Try

                Case STATE_MACHINE.PREP_FOR_SEND_DATA_STATE
                    ' The 10 ms interval lets one block go out per tick.
                    tmrStateMachine.Interval = 10 ' Sending the data at the fastest rate.

                    pnlInstructions.Visible = False
                    pnlStatus.Visible = False
                    pnlProgramming.Visible = True

                    If dlgOpenEEDataFile.FileName.Length < 65 Then
                        lblFileName.Text = dlgOpenEEDataFile.FileName
                    Else
                        lblFileName.Text = "..." & Strings.Right(dlgOpenEEDataFile.FileName.ToString, 65)
                    End If

                    lblStartTime.Text = "Started at: " & TimeOfDay.ToShortTimeString

                    ' The progress bar ranges and the initial label are set only when sending
                    ' starts from record 0.
                    If PbCount = 0 Then
                        pbSendData.Minimum = 0
                        pbSendData.Maximum = m_EERemoteFileAccess.m_dataRecords.Length
                        pbSendDataTotal.Minimum = 0
                        pbSendDataTotal.Maximum = m_EERemoteFileAccess.m_dataRecords.Length

                        lblStatus.Text = "Sending the EE Data to the Remote using TIU on " & m_TIURemoteEEDataSerialPortAccess.m_comPort.PortName.ToString() & "  (" & PbCount.ToString.Trim.PadLeft(4, "0") & ")"
                    End If
                    m_errorMsg = ""
                    m_stateRetryCount = RETRY_COUNT

                    m_PresentState = STATE_MACHINE.SEND_DATA_STATE

                Case STATE_MACHINE.SEND_DATA_STATE
                    ' The label shows PbCount times 16 in hex, padded to four digits. PbCount 5
                    ' gives 80, which is shown as "0050".
                    lblStatus.Text = "Sending the EE Data to the Remote using TIU on " & m_TIURemoteEEDataSerialPortAccess.m_comPort.PortName.ToString() & "  (" & Hex(PbCount * 16).ToString.Trim.PadLeft(4, "0") & ")"
                    Update()

                    Try
                        ' Each block is sent and the reply awaited in the same tick. Only "A"
                        ' advances PbCount. Any other reply resends the same block on the next
                        ' tick. Because no exception is raised in that case, the retry counter is
                        ' reset as well.
                        m_TIURemoteEEDataSerialPortAccess.SendNextDataBlock(PbCount, m_EERemoteFileAccess.m_dataRecords)

                        Dim ack_nackResult As Char
                        ack_nackResult = m_TIURemoteEEDataSerialPortAccess.WaitForAckNack()
                        If ack_nackResult = "A" Then
                            pbSendDataTotal.Value = PbCount
                            ' This bar wraps around. With Maximum 100 and PbCount 12 it shows (120
                            ' Mod 100) = 20.
                            pbSendData.Value = (PbCount * 10) Mod pbSendData.Maximum
                            ' Percent complete is the value divided by the range, times 100. At 50
                            ' of 200 records it reads "25% Complete".
                            lblProgress.Text = (CInt(((pbSendDataTotal.Value - pbSendDataTotal.Minimum) / (pbSendDataTotal.Maximum - pbSendDataTotal.Minimum) * 100))).ToString & "% Complete"
                            PbCount += 1
                            ' The final record is sent without waiting for an acknowledgement.
                            ' With 100 records, the ack for index 98 makes PbCount 99, so 99 + 1 =
                            ' 100 triggers sending index 99. PbCount is then reset so a later run
                            ' starts at 0.
                            If (PbCount + 1) = pbSendData.Maximum Then
                                m_TIURemoteEEDataSerialPortAccess.SendNextDataBlock(PbCount, m_EERemoteFileAccess.m_dataRecords)
                                PbCount = 0
                                m_PresentState = STATE_MACHINE.COMPLETE_STATE
                            End If
                        End If

                        ' A tick that ends without an exception resets the failure tracking,
                        ' whether the reply was an ack or not.
                        m_errorMsg = ""
                        m_stateRetryCount = RETRY_COUNT
                    Catch ex As Exception
                        m_errorMsg &= vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                        m_stateRetryCount -= 1
                        If m_stateRetryCount <= 0 Then
                            ErrorBox(m_errorMsg)
                        End If
                    End Try

                ' After announcing success, the state moves to CANCEL, so the close on the next
                ' tick skips the confirmation prompt.
                Case STATE_MACHINE.COMPLETE_STATE
                    lblStatus.Text = "Completed Sending EE Data to the Remote using TIU on " & m_TIURemoteEEDataSerialPortAccess.m_comPort.PortName.ToString()
                    clbStatus.Items.Insert(0, lblStatus.Text)
                    Update()

                    System.Media.SystemSounds.Exclamation.Play()
                    MsgBox("Sending EE Data to the Remote Complete!", MsgBoxStyle.Information)

                    m_PresentState = STATE_MACHINE.CANCEL_STATE

                ' Returns without re-enabling the timer. FormClosing disables it as well.
                Case STATE_MACHINE.CANCEL_STATE
                    Me.Close()
                    Exit Sub

        End Select


        tmrStateMachine.Enabled = True
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Toggles the list that records each status line, newest first.
    ''' </summary>
    Private Sub lnkDetails_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkDetails.LinkClicked
        If clbStatus.Visible Then
            clbStatus.Visible = False
        Else
            clbStatus.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' With the retry button, Cancel ends the session. Retry clears the error text and restores
    ''' RETRY_COUNT, so the same state gets three more attempts. Without it, the box offers only OK,
    ''' which ends the session.
    ''' </summary>
    Private Sub ErrorBox(ByVal errorMessage As String, Optional ByVal retryButton As Boolean = True)
        System.Media.SystemSounds.Asterisk.Play()
        If retryButton Then
            If MsgBox("An Error has occured during " & vbCrLf & lblTitle.Text & vbCrLf & vbCrLf & "Logged as Error in" & vbCrLf & m_PresentState.ToString & vbCrLf & lblStatus.Text & vbCrLf & errorMessage, MsgBoxStyle.RetryCancel Or MsgBoxStyle.Exclamation) = MsgBoxResult.Cancel Then
                m_PresentState = STATE_MACHINE.CANCEL_STATE
            Else
                m_errorMsg = ""
                m_stateRetryCount = RETRY_COUNT
            End If
        Else
            If MsgBox("An Error has occured during " & vbCrLf & lblTitle.Text & vbCrLf & vbCrLf & "Logged as Error in" & vbCrLf & m_PresentState.ToString & vbCrLf & lblStatus.Text & vbCrLf & errorMessage, MsgBoxStyle.Exclamation) = MsgBoxResult.Ok Then
                m_PresentState = STATE_MACHINE.CANCEL_STATE
            End If
        End If
    End Sub


    ''' <summary>
    ''' The cable warning must be accepted before the machine starts. The first tick after that
    ''' opens the file dialog.
    ''' </summary>
    Private Sub btnStartTIUSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStartTIUSearch.Click
        If MsgBox("Make sure the Remote tether cable is plugged into the TIU Remote Jack." & vbCrLf & "Plugging the Remote tether cable into the AIU jack will cause damage to the TIU/Remote.", MsgBoxStyle.OkCancel Or MsgBoxStyle.Exclamation Or MsgBoxStyle.Question, "WARNING") = MsgBoxResult.Ok Then
            m_PresentState = STATE_MACHINE.SELECT_FILE_STATE
            tmrStateMachine.Enabled = True
        End If
    End Sub

End Class
