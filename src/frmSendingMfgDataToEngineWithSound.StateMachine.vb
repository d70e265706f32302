' Drives the whole job of loading a sound file into one engine on the track through a TIU on a
' serial port, one timer tick at a time. The job runs in this order: choose and convert the file,
' find the port and TIU, check the engine's count, type, addressing and memory, and move
' manufacturing, odometer and chrono data. It then erases, writes and verifies each flash sector,
' resets and exercises the engine, and logs the serial number. Each tick runs one case of
' m_PresentState and sets the next one; in most states a failed step leaves the state alone so the
' next tick repeats it. Progress between ticks is carried by the form fields m_PresentState,
' m_errorMsg and m_stateRetryCount, and by Static locals in the handler. m_MELMEZASoundFileAccess
' holds the file buffer m_dataCharSet and m_EngineSerialPortAccess holds the open port; their
' result fields are read by later states, so the states must run in the order shown.
Option Explicit On
Imports System.IO.Ports
Imports System.IO


Partial Public Class frmSendingMfgDataToEngineWithSound
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Each Select case does one step of the job and names the step for the next tick. Most cases
    ''' share one retry pattern, explained at the first catch block in SCAN_DISABLE_STATE. Two
    ''' exceptions are the port-search states, which move to another port on failure, and the
    ''' per-sector states, which also use SectorRetryCount.
    ''' </summary>
    Private Sub tmrStateMachine_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrStateMachine.Tick
        'State Machine strobe
        'this sub controls the process of the application

        Static PortScanIndex As Integer = -1
        ' Counts SEARCH_FOR_TIU_STATE ticks since the last PREP_FOR_GET_PORTS_STATE or the last
        ' warning, and also sets how many dots the status line shows.
        Static TIUSearchCount As Integer = 0

        Dim EnginesFound As Integer
        Dim ParamData As String

        ' Highest sector index to program, set in PREP_FOR_ERASE_AND_WRITE_SECTOR_STATE from the
        ' engine's memory size; sectors 0 through this value inclusive are each erased, written
        ' and verified.
        Static SectorsToProgram As Integer = 0
        Static CurrentSector As Integer = 0
        ' Passes left for the current sector. It is restored to 3 when programming starts and each
        ' time CurrentSector moves on; failed response checks and failed verifies both draw on it.
        Static SectorRetryCount As Integer = 3
        ' After BEGIN_WRITE_SECTOR_STATE this is the end position, exclusive, of the current
        ' sector's data in m_dataCharSet. It is reset to 0 only in PREP_FOR_GET_PORTS_STATE.
        Static MaxCount As Integer = 0
        ' Position in m_dataCharSet of the next block to send. It carries on from sector to sector
        ' without being rewound, and is reset to 0 only in PREP_FOR_GET_PORTS_STATE, which every
        ' run passes through before programming.
        Static CharAddress As Integer = 0
        ' Index, from 0 to 255, of the next HO EE parameter to send. It is set back to 0 after the
        ' last one, so a later run on this form starts from the first parameter again.
        Static ParamDataSet As Integer = 0
        ' Base offset in m_dataCharSet of the half of the HO parameter table that ParamDataSet
        ' falls in.
        Dim ParameterSector As Integer


        Dim PortName As String
        Dim Res As String
        ' Reading returned by CheckQuality; 95 or more is needed to go on.
        Dim QualityResult As Integer
        ' Outcome text of SendWriteSectorCommand. Only "Success" and "Skipped" change the state.
        Dim RetStr As String


        ' Turning the timer off first keeps this handler from being entered again while it blocks
        ' on the serial port or on a modal MsgBox. It is turned back on only at the bottom, after
        ' the next state has been chosen.
        tmrStateMachine.Enabled = False
        ' This pointer stays for the whole tick unless a long step switches to WaitCursor. The
        ' default pointer returns only at the end of the tick, so states that leave by Exit Sub
        ' never restore it.
        Me.Cursor = Cursors.AppStarting

        Select Case m_PresentState

            ' Entry point of a run, and also the state reached again when the file does not match
            ' the engine's type or memory. Cancel in the dialog, or any error while showing it,
            ' ends the form through CANCEL_STATE.
            Case STATE_MACHINE.SELECT_FILE_STATE
                Try
                    dlgOpenSoundFile.InitialDirectory = Application.StartupPath & "\My MELMEZA Files"
                    If dlgOpenSoundFile.ShowDialog = Windows.Forms.DialogResult.OK Then
                        m_PresentState = STATE_MACHINE.LOAD_FILE_STATE
                    Else
                        m_PresentState = STATE_MACHINE.CANCEL_STATE
                    End If
                Catch ex As Exception
                    m_PresentState = STATE_MACHINE.CANCEL_STATE
                End Try



            Case STATE_MACHINE.LOAD_FILE_STATE
                Try
                    ' ConvertFile has to succeed before any label is filled, because
                    ' m_fileEngineType and m_fileMemorySize are read just below and are compared
                    ' with the engine's answers later. Any exception shows the path and message,
                    ' then cancels.
                    m_MELMEZASoundFileAccess.ConvertFile(dlgOpenSoundFile.FileName)
                    ' Paths shorter than 47 characters are shown whole; longer ones show "..." and
                    ' then the last 47 characters, so a 60-character path becomes a 50-character
                    ' label.
                    If dlgOpenSoundFile.FileName.Length < 47 Then
                        lblFileLoaded.Text = dlgOpenSoundFile.FileName
                    Else
                        lblFileLoaded.Text = "..." & Strings.Right(dlgOpenSoundFile.FileName.ToString, 47)
                    End If
                    lblFileType.Text = m_MELMEZASoundFileAccess.m_fileEngineType
                    lblFileMemory.Text = m_MELMEZASoundFileAccess.m_fileMemorySize
                    pnlInstructions.Visible = True
                    grpStatusBox.Visible = True
                    ' The start button is hidden and Cancel shown while the run is under way.
                    btnStartTIUSearch.Visible = False
                    btnCancel.Visible = True

                    ' Going through PREP_FOR_GET_PORTS_STATE resets the per-run counters before
                    ' the port search starts.
                    m_PresentState = STATE_MACHINE.PREP_FOR_GET_PORTS_STATE
                Catch ex As Exception
                    MsgBox("Sound File Error.   Try again or call for support." & vbCrLf & vbCrLf & dlgOpenSoundFile.FileName & vbCrLf & ex.Message, MsgBoxStyle.Critical, "MELMEZA File Error")
                    m_PresentState = STATE_MACHINE.CANCEL_STATE
                End Try



            ' Resets the display and the per-run values before a port search. It runs after a file
            ' is loaded and again after a failed quality check, so CharAddress and MaxCount start
            ' at 0 for every programming pass. The engine labels show "??" until the engine is
            ' found again.
            Case STATE_MACHINE.PREP_FOR_GET_PORTS_STATE
                pnlCustomerData.Visible = False
                pnlStatus.Visible = False
                pnlProgramming.Visible = False
                grpStatusBox.Visible = True
                pnlInstructions.Visible = True
                btnCancel.Visible = True
                CharAddress = 0
                MaxCount = 0
                ' Cleared so that no address from an earlier pass can be sent;
                ' CHECK_FOR_ENGINES_STATE supplies it again.
                m_engineAddress = Nothing
                lblEngineAddress.Text = "??"
                lblEngineMemory.Text = "??"
                lblEngineState.Text = "Searching..."
                lblEngineType.Text = "??"
                lblPowerWarning.Visible = False

                'Show the next available serial number
                lblSerialNumber.Text = Str(Val(My.Settings.LastSerialNumber) + 1).Trim
                lblMELMEZAProductNumber.Text = txtMELMEZAProductNumber.Text

                ' The search counter starts over for each port search, so the warning in
                ' SEARCH_FOR_TIU_STATE counts from zero.
                TIUSearchCount = 0
                m_PresentState = STATE_MACHINE.GET_PORTS_STATE


            ' Picks the next port index to try, walking from the last name in SerialPortNames down
            ' to index 0 and then wrapping to the last again. With three ports the tries go to
            ' index 2, 1, 0, 2 and so on. The range check also recovers when ports have been
            ' removed since the last scan and the saved index is past the end.
            Case STATE_MACHINE.GET_PORTS_STATE
                If My.Computer.Ports.SerialPortNames.Count = 0 Then
                    ' If no port to check then end
                    MsgBox("Critical Error. Unable to continue." & vbCrLf & "No serial ports are detected on this computer.", MsgBoxStyle.Critical)
                    m_PresentState = STATE_MACHINE.CANCEL_STATE
                Else
                    'setup to check each port
                    If PortScanIndex = -1 Then
                        ' The first scan on this form starts at the last port in the list.
                        PortScanIndex = My.Computer.Ports.SerialPortNames.Count - 1
                    Else
                        PortScanIndex -= 1
                        If PortScanIndex < 0 Or PortScanIndex >= My.Computer.Ports.SerialPortNames.Count Then PortScanIndex = My.Computer.Ports.SerialPortNames.Count - 1
                    End If
                    m_PresentState = STATE_MACHINE.OPEN_PORT_STATE
                End If


            ' When the ComPort setting is "Auto", the port comes from the index chosen in
            ' GET_PORTS_STATE. Any other value is used directly as the port name and the index is
            ' ignored.
            Case STATE_MACHINE.OPEN_PORT_STATE
                'If auto, then look for next interface on available ports
                If My.Settings.ComPort = "Auto" Then
                    PortName = My.Computer.Ports.SerialPortNames.Item(PortScanIndex)
                Else
                    ' Set port to global setting
                    PortName = My.Settings.ComPort
                End If

                ' The port has to be closed before PortName can change, because SerialPort throws
                ' InvalidOperationException when the name is set on an open port. The TIU link is
                ' opened at 57600 baud.
                Try
                    ' Close the port before changing it
                    If m_EngineSerialPortAccess.m_comPort.IsOpen() Then
                        m_EngineSerialPortAccess.m_comPort.Close()
                    End If

                    ' Look for TIU on available Port
                    m_EngineSerialPortAccess.m_comPort.PortName = PortName
                    m_EngineSerialPortAccess.m_comPort.BaudRate = 57600
                    m_EngineSerialPortAccess.m_comPort.Open()
                    m_PresentState = STATE_MACHINE.SEARCH_FOR_TIU_STATE
                Catch ex As Exception
                    ' OK goes back to GET_PORTS_STATE, which tries the next port in Auto mode or
                    ' the same fixed port again otherwise. Cancel ends the form.
                    If MsgBox("WARNING: Unable to search for TIU on " & PortName & vbCrLf & ex.Message & vbCrLf & vbCrLf & "Another running program may be using this port.", MsgBoxStyle.Exclamation + MsgBoxStyle.OkCancel) = vbOK Then
                        m_PresentState = STATE_MACHINE.GET_PORTS_STATE
                    Else
                        m_PresentState = STATE_MACHINE.CANCEL_STATE
                    End If
                End Try


            ' Each tick sends one probe on the open port. "Success" goes on to SCAN_DISABLE_STATE
            ' and "Need Password" goes to GET_PASSWORD_STATE. Any other answer leaves the state
            ' alone, so the same port is probed on the next tick. An exception moves the search on
            ' to the next port.
            Case STATE_MACHINE.SEARCH_FOR_TIU_STATE
                'search for the TIU interface
                lblStatus.Text = "Searching for TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString & " ".PadRight(TIUSearchCount, ".")

                TIUSearchCount += 1

                ' The count is tested after it is raised, so the warning comes on the 51st probe
                ' without success. The count then restarts, so the warning repeats every 51 ticks
                ' while the search goes on.
                If TIUSearchCount > 50 Then
                    MsgBox("WARNING: The program is having a hard time finding a TIU connected." & vbCrLf & "Confirm that all the connections are correct and cycle power on the TIU.", MsgBoxStyle.Exclamation)
                    TIUSearchCount = 0
                End If

                ' Status lines are inserted at index 0, so the newest line is at the top of
                ' clbStatus. Me.Update repaints now, because the call that follows holds the UI
                ' thread.
                clbStatus.Items.Insert(0, lblStatus.Text)
                Me.Update()
                Try
                    Res = m_EngineSerialPortAccess.CheckForY1EchoAndResponse
                    If Res = "Success" Then
                        m_PresentState = STATE_MACHINE.SCAN_DISABLE_STATE
                    ElseIf Res = "Need Password" Then
                        m_PresentState = STATE_MACHINE.GET_PASSWORD_STATE
                    End If
                Catch ex As Exception
                    m_PresentState = STATE_MACHINE.GET_PORTS_STATE
                End Try


            ' The unlock is tried once per visit. On failure the search moves on to the next port
            ' rather than retrying here.
            Case STATE_MACHINE.GET_PASSWORD_STATE
                lblStatus.Text = "Unlocking the TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)
                Me.Update()
                Try
                    m_EngineSerialPortAccess.UnlockTIUWithPassword()
                    m_PresentState = STATE_MACHINE.SCAN_DISABLE_STATE
                Catch ex As Exception
                    m_PresentState = STATE_MACHINE.GET_PORTS_STATE
                End Try


            ' First step after a TIU has answered. The panels switch to the status view and the
            ' port is remembered.
            Case STATE_MACHINE.SCAN_DISABLE_STATE
                'Disable Scan on TIU
                pnlInstructions.Visible = False
                pnlStatus.Visible = True
                lblTIUFound.Text = "TIU FOUND ON " & m_EngineSerialPortAccess.m_comPort.PortName.ToString

                'Record com port locally
                My.Settings.ComPort = m_EngineSerialPortAccess.m_comPort.PortName.ToString

                lblStatus.Text = "Disabling Scan using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)
                Me.Update()

                'run the scan disable command
                Try
                    ' Sends X0 and expects the reply " okay". The state moves on only when
                    ' SendAndResponseLine returns without an exception.
                    m_EngineSerialPortAccess.SendAndResponseLine("X0", " okay")
                    ' A success clears the failure text and restores the retry budget, so the
                    ' budget counts only the failures of one state in a row.
                    m_errorMsg = ""
                    m_stateRetryCount = RETRY_COUNT

                    m_PresentState = STATE_MACHINE.CHECK_FOR_ENGINES_STATE
                Catch ex As Exception
                    ' This is the retry pattern used by most of the states below. A failure leaves
                    ' m_PresentState as it is, so the next tick runs the same step again. It also
                    ' adds the current count and message to m_errorMsg and uses up one try.
                    ' ErrorBox is called on the failure that brings the count to 0, with the
                    ' messages of every try that failed since the last success.
                    m_errorMsg &= vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount -= 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try


            ' Sends Ux with the same reply check and retry handling as the scan-disable step, then
            ' goes on to CHECK_FOR_ENGINES_STATE.
            Case STATE_MACHINE.CLEAR_CONSIST_STATE
                'By pass Ux command because It appears to stop echoing when the command is send to TIU
                lblStatus.Text = "Clear Consist for TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)
                Me.Update()

                'run the clear consist command
                Try
                    m_EngineSerialPortAccess.SendAndResponseLine("Ux", " okay")
                    m_errorMsg = ""
                    m_stateRetryCount = RETRY_COUNT

                    m_PresentState = STATE_MACHINE.CHECK_FOR_ENGINES_STATE
                Catch ex As Exception
                    m_errorMsg &= vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount -= 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try


            ' Exactly one engine must answer. Zero, or more than one, ends the run with a message,
            ' because the steps that follow send the single address found as the working address.
            Case STATE_MACHINE.CHECK_FOR_ENGINES_STATE
                lblStatus.Text = "Checking for Engine using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)
                Me.Update()

                'Get count by using the following.
                Try
                    ' The address read from m_engineAddress after this call is the one that the
                    ' later "y" commands send.
                    EnginesFound = m_EngineSerialPortAccess.CheckForExistingEngines(m_engineAddress)
                    If EnginesFound = 0 Then
                        MsgBox("Critical Error.  Unable to continue" & vbCrLf & vbCrLf & "No Engine was found on the track." & vbCrLf & "Place one engine on the track and retry." & vbCrLf & vbCrLf & "NOTE: Be sure the engine addess is NOT set to 0.", MsgBoxStyle.Exclamation)
                        m_PresentState = STATE_MACHINE.CANCEL_STATE
                    ElseIf EnginesFound > 1 Then
                        MsgBox("Critical Error.  Unable to continue" & vbCrLf & vbCrLf & "Multiple Engines (" & EnginesFound.ToString & ") were found on the track." & vbCrLf & "Place only one engine on the track and retry.", MsgBoxStyle.Exclamation)
                        m_PresentState = STATE_MACHINE.CANCEL_STATE
                    Else
                        m_errorMsg = ""
                        m_stateRetryCount = RETRY_COUNT

                        lblEngineState.Text = "Found"

                        ' The displayed address is one less than m_engineAddress when that is
                        ' above 1, and the same otherwise: 5 shows as 4, and 1 shows as 1. The "y"
                        ' commands still send m_engineAddress itself. IIf evaluates both branches
                        ' before it chooses one.
                        m_engineAddressDisplay = IIf(CInt(m_engineAddress) > 1, CInt(m_engineAddress) - 1, m_engineAddress).ToString
                        lblEngineAddress.Text = m_engineAddressDisplay

                        m_PresentState = STATE_MACHINE.SET_WORKING_ADDRESS_STATE
                    End If
                Catch ex As Exception
                    m_errorMsg &= vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount -= 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try


            ' Sends "y" followed by the raw address, not the display value, and expects " okay".
            Case STATE_MACHINE.SET_WORKING_ADDRESS_STATE
                'Set working address         
                lblStatus.Text = "Setting working engine address " & m_engineAddressDisplay & " using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)
                Me.Update()

                Try
                    m_EngineSerialPortAccess.SendAndResponseLine("y" & m_engineAddress, " okay")
                    m_errorMsg = ""
                    m_stateRetryCount = RETRY_COUNT

                    m_PresentState = STATE_MACHINE.SET_SCS_MODE_STATE
                Catch ex As Exception
                    m_errorMsg &= vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount -= 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try


            ' SetSCSMode is called with the shared retry pattern; on success the throttle step
            ' follows.
            Case STATE_MACHINE.SET_SCS_MODE_STATE
                'Enable SCS mode on TIU          
                lblStatus.Text = "Setting SCS mode of TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)
                Me.Update()

                Try
                    m_EngineSerialPortAccess.SetSCSMode()
                    m_errorMsg = ""
                    m_stateRetryCount = RETRY_COUNT

                    m_PresentState = STATE_MACHINE.SET_THROTTLE_STATE
                Catch ex As Exception
                    m_errorMsg &= vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount -= 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try


            ' Throttle, volume and lights are each set in their own state, so a failure repeats
            ' only that one command and counts only against its own retries.
            Case STATE_MACHINE.SET_THROTTLE_STATE
                'set the throttle to 0         
                lblStatus.Text = "Setting throttle off using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)
                Me.Update()

                Try
                    m_EngineSerialPortAccess.SendAndResponseLine("s0000", " okay")
                    m_errorMsg = ""
                    m_stateRetryCount = RETRY_COUNT

                    m_PresentState = STATE_MACHINE.SET_VOLUME_STATE
                Catch ex As Exception
                    m_errorMsg &= vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount -= 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try


            Case STATE_MACHINE.SET_VOLUME_STATE
                'set the volume to 0
                lblStatus.Text = "Setting volume off using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)
                Me.Update()

                Try
                    m_EngineSerialPortAccess.SendAndResponseLine("v0000", " okay")
                    m_errorMsg = ""
                    m_stateRetryCount = RETRY_COUNT

                    m_PresentState = STATE_MACHINE.SET_LIGHTS_STATE
                Catch ex As Exception
                    m_errorMsg &= vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount -= 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try


            Case STATE_MACHINE.SET_LIGHTS_STATE
                'set lights off
                lblStatus.Text = "Setting lights off using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)
                Me.Update()

                Try
                    m_EngineSerialPortAccess.SendAndResponseLine("aa0", " okay")
                    m_errorMsg = ""
                    m_stateRetryCount = RETRY_COUNT

                    m_PresentState = STATE_MACHINE.SET_QUALITY_STATE
                Catch ex As Exception
                    m_errorMsg &= vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount -= 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try


            ' A reading of 95 or more passes. A lower reading is not retried here. After the
            ' message the run goes back to PREP_FOR_GET_PORTS_STATE, which resets the labels and
            ' searches the ports again before testing again; a reading of 90, for example, leads
            ' to a new port search.
            Case STATE_MACHINE.SET_QUALITY_STATE

                lblStatus.Text = "Checking quality of connection using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)
                Me.Update()

                Try
                    QualityResult = m_EngineSerialPortAccess.CheckQuality
                    If QualityResult >= 95 Then
                        m_errorMsg = ""
                        m_stateRetryCount = RETRY_COUNT

                        m_PresentState = STATE_MACHINE.GET_ENGINE_TYPE_STATE
                    Else
                        MsgBox("Critical Error.  Unable to continue" & vbCrLf & vbCrLf & "Track Interface Quality level is too low. (" & QualityResult.ToString & ")" & vbCrLf & "Try to improve the Engine on the track and retry.", MsgBoxStyle.Exclamation)
                        m_errorMsg = ""
                        m_stateRetryCount = RETRY_COUNT
                        m_PresentState = STATE_MACHINE.PREP_FOR_GET_PORTS_STATE
                    End If
                Catch ex As Exception
                    m_errorMsg &= vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount -= 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try


            ' Compares the file's m_fileEngineType with the engine type read from the engine. A
            ' file of "HO" with an engine of "3V" or "5V" asks the user, and only Yes goes on.
            ' Matching types go on. Any other difference clears the file labels and returns to
            ' SELECT_FILE_STATE with the port still open.
            Case STATE_MACHINE.GET_ENGINE_TYPE_STATE
                'issue query and get response
                lblStatus.Text = "Getting Engine type using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)
                Me.Update()

                Try
                    m_EngineSerialPortAccess.GetEngineType()
                    m_errorMsg = ""
                    m_stateRetryCount = RETRY_COUNT

                    lblEngineType.Text = m_EngineSerialPortAccess.m_engineType

                    ' AndAlso keeps the question from being shown unless both type tests hold.
                    ' Answering No falls through to the ElseIf, where "HO" differs from "3V" or
                    ' "5V", so that case fails like any other mismatch.
                    If m_MELMEZASoundFileAccess.m_fileEngineType = "HO" And (m_EngineSerialPortAccess.m_engineType = "3V" Or m_EngineSerialPortAccess.m_engineType = "5V") AndAlso MsgBox("NOTE:  The selected Sound File type is HO." & vbCrLf & "The Engine type is 5v/3v/Std." & vbCrLf & vbCrLf & "Do you wish to continue?", MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2) = vbYes Then
                        ' Continue
                        m_PresentState = STATE_MACHINE.LONG_ADDRESS_SUPPORT_STATE
                    ElseIf m_MELMEZASoundFileAccess.m_fileEngineType <> m_EngineSerialPortAccess.m_engineType Then
                        MsgBox("Critical Error. Unable to continue." & vbCrLf & vbCrLf & "The selected Sound File type (" & m_MELMEZASoundFileAccess.m_fileEngineType & ") is not" & vbCrLf & "compatable with the Engine type (" & m_EngineSerialPortAccess.m_engineType & ")." & vbCrLf & vbCrLf & "Select a different File or Engine and try again.", MsgBoxStyle.Critical)
                        pnlStatus.Visible = False
                        pnlInstructions.Visible = True
                        lblFileLoaded.Text = ""
                        lblFileMemory.Text = "??"
                        lblFileType.Text = "??"
                        m_PresentState = STATE_MACHINE.SELECT_FILE_STATE
                    Else
                        m_PresentState = STATE_MACHINE.LONG_ADDRESS_SUPPORT_STATE
                    End If
                Catch ex As Exception
                    m_errorMsg &= vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount -= 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try


            ' A file of "2 MB" needs a TIU that supports long addressing; without that support the
            ' run is cancelled. Any other file size goes on whatever the flag says.
            Case STATE_MACHINE.LONG_ADDRESS_SUPPORT_STATE
                'issue query and get response
                lblStatus.Text = "Determine long address support with TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)
                Me.Update()

                Try
                    m_EngineSerialPortAccess.TIULongAddressSupport()
                    m_errorMsg = ""
                    m_stateRetryCount = RETRY_COUNT

                    If m_MELMEZASoundFileAccess.m_fileMemorySize = "2 MB" And m_EngineSerialPortAccess.m_TIUSupportsLongAddress = False Then
                        MsgBox("Critical Error. Unable to continue." & vbCrLf & vbCrLf & "This version of the TIU code does not support long addressing," & vbCrLf & "which is required for the selected Sound File size (" & m_MELMEZASoundFileAccess.m_fileMemorySize & ")." & vbCrLf & vbCrLf & "Download the latest TIU code version and try again.", MsgBoxStyle.Critical)
                        m_PresentState = STATE_MACHINE.CANCEL_STATE
                    Else
                        m_PresentState = STATE_MACHINE.ENGINE_MEMORY_SIZE_STATE
                    End If

                Catch ex As Exception
                    m_errorMsg &= vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount -= 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try


            ' Refuses a file larger than the engine's memory and sends the user back to choose
            ' another file.
            Case STATE_MACHINE.ENGINE_MEMORY_SIZE_STATE
                'issue query and get response
                lblStatus.Text = "Determine Engine memory size with TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)
                Me.Update()

                Try
                    m_EngineSerialPortAccess.EngineMemorySize()
                    m_errorMsg = ""
                    m_stateRetryCount = RETRY_COUNT

                    lblEngineMemory.Text = m_EngineSerialPortAccess.m_engineMemorySize

                    ' When both sides hold text such as "1 MB" and "2 MB", as the other tests in
                    ' this method assume, > compares them as text. "2 MB" > "1 MB" is true because
                    ' '2' sorts after '1', so a 2 MB file is refused on a 1 MB engine. Equal
                    ' sizes, or a 1 MB file on a 2 MB engine, go on.
                    If m_MELMEZASoundFileAccess.m_fileMemorySize > m_EngineSerialPortAccess.m_engineMemorySize Then
                        MsgBox("Critical Error. Unable to continue." & vbCrLf & vbCrLf & "The selected Sound File size (" & m_MELMEZASoundFileAccess.m_fileMemorySize & ") is not compatable " & vbCrLf & "with the Engine memory size (" & m_EngineSerialPortAccess.m_engineMemorySize & ")." & vbCrLf & vbCrLf & "Select a different File or Engine and try again.", MsgBoxStyle.Critical)
                        pnlStatus.Visible = False
                        pnlInstructions.Visible = True
                        lblFileLoaded.Text = ""
                        lblFileMemory.Text = "??"
                        lblFileType.Text = "??"
                        m_PresentState = STATE_MACHINE.SELECT_FILE_STATE
                    Else
                        m_PresentState = STATE_MACHINE.TRANSFER_MFG_DATA_STATE
                    End If
                Catch ex As Exception
                    m_errorMsg &= vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount -= 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try


            ' The dealer setting decides whether loader data is inserted before the odometer
            ' transfer. Both paths join at TRANSFER_ODOMETER_DATA_STATE.
            Case STATE_MACHINE.TRANSFER_MFG_DATA_STATE
                'This section will read sector 1 and sector 2 from the engine
                lblStatus.Text = "Transfer SN Data from Engine using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)
                Me.Update()

                Try
                    Me.Cursor = Cursors.WaitCursor
                    m_EngineSerialPortAccess.TransferMfgData(m_MELMEZASoundFileAccess.m_dataCharSet)
                    m_errorMsg = ""
                    m_stateRetryCount = RETRY_COUNT

                    If My.Settings.DealerVersion = True Then
                        m_PresentState = STATE_MACHINE.DEALER_INSERT_LOADER_INFO_STATE
                    Else
                        m_PresentState = STATE_MACHINE.TRANSFER_ODOMETER_DATA_STATE
                    End If

                Catch ex As Exception
                    m_errorMsg &= vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount -= 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try


            ' Reached only when My.Settings.DealerVersion is True. It passes the same
            ' m_dataCharSet buffer that is later written to the engine.
            Case STATE_MACHINE.DEALER_INSERT_LOADER_INFO_STATE
                lblStatus.Text = "Sending Loader Data to Engine using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)
                Me.Update()

                Try
                    m_EngineSerialPortAccess.InsertLoaderData(m_MELMEZASoundFileAccess.m_dataCharSet)
                    m_errorMsg = ""
                    m_stateRetryCount = RETRY_COUNT

                    m_PresentState = STATE_MACHINE.TRANSFER_ODOMETER_DATA_STATE
                Catch ex As Exception
                    m_errorMsg &= vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount -= 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try


            ' The odometer and chrono steps each hand over the m_dataCharSet buffer that
            ' programming later writes to the engine. They run in this fixed order, each with the
            ' shared retry pattern.
            Case STATE_MACHINE.TRANSFER_ODOMETER_DATA_STATE
                lblStatus.Text = "Transfer Odometer Data from Engine using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)
                Me.Update()

                Try
                    m_EngineSerialPortAccess.TransferOdometerData(m_MELMEZASoundFileAccess.m_dataCharSet)
                    m_errorMsg = ""
                    m_stateRetryCount = RETRY_COUNT

                    m_PresentState = STATE_MACHINE.TRANSFER_CHRONOMETER_DATA_STATE
                Catch ex As Exception
                    m_errorMsg &= vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount -= 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try


            Case STATE_MACHINE.TRANSFER_CHRONOMETER_DATA_STATE
                lblStatus.Text = "Transfer Chrono Data from Engine using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)
                Me.Update()

                Try
                    m_EngineSerialPortAccess.TransferChronoData(m_MELMEZASoundFileAccess.m_dataCharSet)
                    m_errorMsg = ""
                    m_stateRetryCount = RETRY_COUNT

                    m_PresentState = STATE_MACHINE.MERGE_NEW_MFG_DATA_STATE
                Catch ex As Exception
                    m_errorMsg &= vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount -= 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try


            ' MergeMfgData runs only after every data transfer from the engine has succeeded, and
            ' before the checksum step, so the checksum is calculated once the merge has finished.
            Case STATE_MACHINE.MERGE_NEW_MFG_DATA_STATE
                lblStatus.Text = "Merging the new SN Data to the existing Engine Sector Data"
                clbStatus.Items.Insert(0, lblStatus.Text)
                Me.Update()

                Try
                    MergeMfgData()
                    m_errorMsg = ""
                    m_stateRetryCount = RETRY_COUNT

                    m_PresentState = STATE_MACHINE.CALCULATE_CHECKSUM_STATE
                Catch ex As Exception
                    m_errorMsg &= vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount -= 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try


            ' The checksum is calculated over the same m_dataCharSet buffer before fast
            ' programming mode is set and any sector is erased.
            Case STATE_MACHINE.CALCULATE_CHECKSUM_STATE
                lblStatus.Text = "Calculate Checksum Data from Engine using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)
                Me.Update()

                Try
                    m_EngineSerialPortAccess.CalculateChecksumData(m_MELMEZASoundFileAccess.m_dataCharSet)
                    m_errorMsg = ""
                    m_stateRetryCount = RETRY_COUNT

                    m_PresentState = STATE_MACHINE.SET_FAST_PROGRAMMING_MODE_STATE
                Catch ex As Exception
                    m_errorMsg &= vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount -= 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try


            ' Lf is sent before any sector is erased, and Lc is sent in
            ' SET_NORMAL_PROGRAMMING_MODE_STATE after the last sector and any HO parameters. All
            ' erasing, writing and verifying of sectors happens between those two commands.
            Case STATE_MACHINE.SET_FAST_PROGRAMMING_MODE_STATE
                lblStatus.Text = "Change to fast programming mode for Engine using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)
                Me.Update()

                Try
                    m_EngineSerialPortAccess.SendAndResponseLine("Lf", " okay")
                    m_errorMsg = ""
                    m_stateRetryCount = RETRY_COUNT

                    m_PresentState = STATE_MACHINE.PREP_FOR_ERASE_AND_WRITE_SECTOR_STATE
                Catch ex As Exception
                    m_errorMsg &= vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount -= 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try


            ' Runs once per programming pass. It drops the tick interval to 1 ms so the
            ' block-by-block write goes as fast as the timer allows. It also switches to the
            ' programming panel and sets the sector range and the progress bars.
            Case STATE_MACHINE.PREP_FOR_ERASE_AND_WRITE_SECTOR_STATE
                tmrStateMachine.Interval = 1
                lblStatus.Text = "Sending the Sound File to the Engine using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                ' Same shortening as the loaded-file label, but with a 65-character limit.
                If dlgOpenSoundFile.FileName.Length < 65 Then
                    lblFileName.Text = dlgOpenSoundFile.FileName
                Else
                    lblFileName.Text = "..." & Strings.Right(dlgOpenSoundFile.FileName.ToString, 65)
                End If
                pnlInstructions.Visible = False
                pnlStatus.Visible = False
                pnlProgramming.Visible = True
                lblPowerWarning.Visible = True
                ' The time shown is 20 minutes for a "1 MB" engine and 40 minutes for any other
                ' size.
                lblLoadTime.Text = IIf(m_EngineSerialPortAccess.m_engineMemorySize = "1 MB", "20 MINUTES.", "40 MINUTES.").ToString

                ' CurrentSector starts at 0 on every run. SectorRetryCount is set to 3 again for
                ' each new sector.
                SectorsToProgram = IIf(m_EngineSerialPortAccess.m_engineMemorySize = "1 MB", m_EngineSerialPortAccess.m_numOfSectorsIn1MB, m_EngineSerialPortAccess.m_numOfSectorsIn2MB)
                'always starts at 0
                CurrentSector = 0

                pbSendDataTotal.Minimum = 0
                ' The total bar runs from 0 to m_maxCharAddress + 1, and lblProgress divides
                ' CharAddress by that range. With a maximum of 1,048,576 and CharAddress at
                ' 262,144, the label reads "25% Complete".
                pbSendDataTotal.Maximum = m_EngineSerialPortAccess.m_maxCharAddress + 1
                lblStartTime.Text = "Started at: " & TimeOfDay.ToShortTimeString

                ' Both retry budgets start full for the first sector.
                m_errorMsg = ""
                m_stateRetryCount = RETRY_COUNT
                SectorRetryCount = 3
                m_PresentState = STATE_MACHINE.ERASE_SECTOR_STATE


            ' Every sector starts here, including sectors being retried. A successful erase goes
            ' to BEGIN_WRITE_SECTOR_STATE. Failures here use the shared retry pattern, not
            ' SectorRetryCount.
            Case STATE_MACHINE.ERASE_SECTOR_STATE
                'erase sector data sequence
                lblStatus.Text = "Erasing Sector " & CurrentSector.ToString & " of " & SectorsToProgram.ToString & " from Engine using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)
                Me.Update()
                Try
                    Me.Cursor = Cursors.WaitCursor
                    m_EngineSerialPortAccess.EraseAndVerifySector(CurrentSector)
                    m_errorMsg = ""
                    m_stateRetryCount = RETRY_COUNT

                    m_PresentState = STATE_MACHINE.BEGIN_WRITE_SECTOR_STATE
                Catch ex As Exception
                    m_errorMsg &= vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount -= 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try


            Case STATE_MACHINE.BEGIN_WRITE_SECTOR_STATE
                ' The value in brackets is CharAddress / 2 in hex, padded to 5 digits; a
                ' CharAddress of &H12000 shows "09000". In VB, / gives a Double, which Hex rounds
                ' to a whole number.
                lblStatus.Text = "Writing Sector " & CurrentSector.ToString & " of " & SectorsToProgram.ToString & " to Engine using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString & "    (" & Hex(CharAddress / 2).Trim.PadLeft(5, "0") & ")"
                clbStatus.Items.Insert(0, lblStatus.Text)
                Me.Update()

                Try
                    'set in the write sector command include the current sector, build byte array from file, get max byte within sector
                    RetStr = m_EngineSerialPortAccess.SendWriteSectorCommand(CurrentSector, m_MELMEZASoundFileAccess.m_dataCharSet, CharAddress, MaxCount)

                    If RetStr = "Success" Then
                        'if not, command the engine to accept every byte of the 64k sector as it is stuffed
                        MaxCount = MaxCount + CharAddress  ' This adds (0x2000 or 0x1000 or 0x800 or 0x400 or 0x200 or 0x100 or 0x80)
                        pbSendData.Minimum = CharAddress
                        pbSendData.Maximum = MaxCount
                        m_errorMsg = ""
                        m_stateRetryCount = RETRY_COUNT
                        'move on to writing the actual data
                        m_PresentState = STATE_MACHINE.WRITE_SECTOR_DATA_STATE
                    ElseIf RetStr = "Skipped" Then
                        MaxCount = MaxCount + CharAddress  ' This adds (0x2000 or 0x1000 or 0x800 or 0x400 or 0x200 or 0x100 or 0x80)
                        pbSendData.Minimum = CharAddress
                        pbSendData.Maximum = MaxCount

                        ' Force CharAddress (starting point) to equal MaxCount in order to jump to the next Sector
                        CharAddress = MaxCount
                        pbSendDataTotal.Value = CharAddress
                        pbSendData.Value = CharAddress
                        lblProgress.Text = Convert.ToString(CInt(((CharAddress - pbSendDataTotal.Minimum) / (pbSendDataTotal.Maximum - pbSendDataTotal.Minimum)) * 100)) & "% Complete"
                        m_errorMsg = ""
                        m_stateRetryCount = RETRY_COUNT
                        'move on to completing sector and incrementing the Byte Counts
                        m_PresentState = STATE_MACHINE.COMPLETE_ERASE_AND_WRITE_SECTOR_STATE
                    End If

                Catch ex As Exception
                    m_errorMsg &= vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount -= 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try


            ' Sends one BLOCK_SIZE slice of m_dataCharSet, starting at CharAddress, on each 1 ms
            ' tick. A sector exactly 16 blocks long therefore takes 16 ticks. No reply is read
            ' here; the engine's answer is checked once, in CHECK_WRITE_SECTOR_RESPONSE_STATE,
            ' after the last block. This state has no retry counter.
            Case STATE_MACHINE.WRITE_SECTOR_DATA_STATE
                ' The label changes on every block but is not added to clbStatus, which keeps the
                ' list to one line per sector step.
                lblStatus.Text = "Writing Sector " & CurrentSector.ToString & " of " & SectorsToProgram.ToString & " to Engine using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString & "    (" & Hex(CharAddress / 2).Trim.PadLeft(5, "0") & ")"

                'write data to engine over serial port
                Try
                    m_EngineSerialPortAccess.m_comPort.Write(m_MELMEZASoundFileAccess.m_dataCharSet, CharAddress, BLOCK_SIZE)
                Catch ex As Exception
                    ErrorBox(ex.Message, True)
                    ' A block that was not sent is sent again on the next tick.
                    Exit Select
                End Try

                ' CharAddress moves on only after Write returns, so the bars and the end test
                ' below follow the blocks that were handed to the port.
                CharAddress += BLOCK_SIZE

                ' Update the Progress Bar (pbSendDataTotal) and Progress Percentage Label (lblProgress)
                pbSendDataTotal.Value = CharAddress
                pbSendData.Value = CharAddress
                ' Same percentage formula as in the skipped-sector path, worked in
                ' PREP_FOR_ERASE_AND_WRITE_SECTOR_STATE.
                lblProgress.Text = Convert.ToString(CInt(((CharAddress - pbSendDataTotal.Minimum) / (pbSendDataTotal.Maximum - pbSendDataTotal.Minimum)) * 100)) & "% Complete"

                'if max byte is reached then proceed to checking write response
                'otherwise, send the next chunk of file data
                If CharAddress >= MaxCount Then
                    m_errorMsg = ""
                    m_stateRetryCount = RETRY_COUNT
                    m_PresentState = STATE_MACHINE.CHECK_WRITE_SECTOR_RESPONSE_STATE
                End If


            ' Reads the engine's answer to the whole sector write. Unlike most states, a failure
            ' here adds nothing to m_errorMsg. Once m_stateRetryCount runs out, one sector pass is
            ' used up and the sector starts again at ERASE_SECTOR_STATE.
            Case STATE_MACHINE.CHECK_WRITE_SECTOR_RESPONSE_STATE
                Try
                    Me.Cursor = Cursors.WaitCursor
                    m_EngineSerialPortAccess.CheckWriteSectorResponse()
                    m_errorMsg = ""
                    m_stateRetryCount = RETRY_COUNT

                    m_PresentState = STATE_MACHINE.VERIFY_SECTOR_STATE
                    lblStatus.Text = "Verifing Sector " & CurrentSector.ToString & " of " & SectorsToProgram.ToString & " from Engine using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                    Me.Update()

                Catch ex As Exception
                    ' Clears the form's UseWaitCursor flag; the pointer itself is reset at the end
                    ' of the tick.
                    Me.UseWaitCursor = False
                    m_stateRetryCount -= 1
                    If m_stateRetryCount <= 0 Then
                        ' After three failed response checks, the whole sector is redone from the
                        ' erase step. SectorRetryCount allows three passes per sector. When it
                        ' reaches 2 the tick slows to 150 ms, when it reaches 1 the tick slows to
                        ' 250 ms, and when it reaches 0 ErrorBox is shown. The slower interval
                        ' stays until VERIFY_SECTOR_STATE sets it back to 1.
                        SectorRetryCount -= 1

                        If SectorRetryCount = 0 Then
                            ErrorBox(m_errorMsg, True)
                        Else
                            m_errorMsg = ""
                            m_stateRetryCount = RETRY_COUNT
                            If SectorRetryCount > 1 Then
                                tmrStateMachine.Interval = 150
                                lblRetryRate.Text = "Retrying sector " & CurrentSector.ToString & " of " & SectorsToProgram.ToString & " at slower rate."
                            Else
                                tmrStateMachine.Interval = 250
                                lblRetryRate.Text = "Retrying sector " & CurrentSector.ToString & " of " & SectorsToProgram.ToString & " at slowest rate."
                            End If
                            clbStatus.Items.Insert(0, lblRetryRate.Text)
                            m_PresentState = STATE_MACHINE.ERASE_SECTOR_STATE

                        End If
                    End If
                End Try


            ' Restores the 1 ms tick that a failed response check may have slowed, and clears the
            ' slower-rate notice.
            Case STATE_MACHINE.VERIFY_SECTOR_STATE
                'read the memory and do the checksum
                tmrStateMachine.Interval = 1
                lblRetryRate.Text = ""
                lblStatus.Text = "Verifing Sector " & CurrentSector.ToString & " of " & SectorsToProgram.ToString & " from Engine using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)
                Me.Update()

                Try
                    Me.Cursor = Cursors.WaitCursor
                    ' Reads the sector back from the engine and checks it against m_dataCharSet.
                    ' Success finishes the sector; failure falls into the handling below.
                    m_EngineSerialPortAccess.VerifyWriteSector(CurrentSector, m_MELMEZASoundFileAccess.m_dataCharSet)
                    m_errorMsg = ""
                    m_stateRetryCount = RETRY_COUNT

                    m_PresentState = STATE_MACHINE.COMPLETE_ERASE_AND_WRITE_SECTOR_STATE
                Catch ex As Exception
                    m_errorMsg &= vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount -= 1
                    If m_stateRetryCount <= 0 Then
                        ' Verify failures use the same per-sector SectorRetryCount budget as the
                        ' write response check. They restart the sector at the erase step but
                        ' leave the tick rate as it is.
                        SectorRetryCount -= 1

                        If SectorRetryCount = 0 Then
                            ErrorBox(m_errorMsg, True)
                        Else
                            m_errorMsg = ""
                            m_stateRetryCount = RETRY_COUNT

                            m_PresentState = STATE_MACHINE.ERASE_SECTOR_STATE
                        End If
                    End If
                End Try


            ' Because the test is CurrentSector > SectorsToProgram, every sector from 0 through
            ' SectorsToProgram is programmed. With SectorsToProgram = 15, sixteen sectors are
            ' written and the loop ends when CurrentSector reaches 16. HO engines then receive the
            ' EE parameters; all other types go straight to normal programming mode.
            Case STATE_MACHINE.COMPLETE_ERASE_AND_WRITE_SECTOR_STATE
                CurrentSector += 1
                If CurrentSector > SectorsToProgram Then
                    'Then move to either HO or normal command set to end
                    If m_EngineSerialPortAccess.m_engineType = "HO" Then
                        'if LionChief HO engine, then write the the additional EE parameters 
                        pbSendData.Minimum = 0
                        ' The bar's 0 to 255 range matches the ParamDataSet values sent in the
                        ' next state.
                        pbSendData.Maximum = 255
                        m_PresentState = STATE_MACHINE.WRITE_HO_EE_PARAM_STATE
                    Else
                        'for non HO engine then skip the ho specific EE program
                        m_PresentState = STATE_MACHINE.SET_NORMAL_PROGRAMMING_MODE_STATE
                    End If
                Else
                    'go back and erase and program the next sector
                    SectorRetryCount = 3
                    m_PresentState = STATE_MACHINE.ERASE_SECTOR_STATE
                End If


            ' Sends one parameter per tick, 256 in all, each built from two entries that sit next
            ' to each other in m_dataCharSet. A failed send does not advance ParamDataSet, so the
            ' same parameter is sent again on the next tick under the shared retry pattern.
            Case STATE_MACHINE.WRITE_HO_EE_PARAM_STATE
                'Write  Ho Engine EE Param Starting at parameter Set 1 of  View/2, Tune/0
                tmrStateMachine.Interval = 1
                lblStatus.Text = "Sending HO Engine EE data using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString & "   (" & Hex(ParamDataSet).Trim.PadLeft(2, "0") & ")"
                clbStatus.Items.Insert(0, lblStatus.Text)
                Me.Update()
                Try
                    'determine if in 1st or 2nd half of sector based on current index
                    ParameterSector = If(ParamDataSet > 127, &HC000, &H8000)

                    'Set Param Data
                    'Note formating identical to write engine, re-arranged to accomadate old msb/lsb design
                    ParamData = Chr(m_MELMEZASoundFileAccess.m_dataCharSet(ParameterSector + ((ParamDataSet And 127) * 2))).ToString & Chr(m_MELMEZASoundFileAccess.m_dataCharSet(ParameterSector + ((ParamDataSet And 127) * 2) + 1)).ToString

                    'send the param data via serial
                    m_EngineSerialPortAccess.WriteHOEngineEEParameters(ParamDataSet, ParamData)
                    ' The bar shows the set just sent, before the index moves on.
                    pbSendData.Value = ParamDataSet

                    'increment to the next block of param data
                    ParamDataSet += 1

                    'check to see if this is the last block of data
                    If ParamDataSet > 255 Then
                        ' Wrapping to 0 after set 255 ends the loop and leaves the counter ready
                        ' for a later run.
                        ParamDataSet = 0
                        m_errorMsg = ""
                        m_stateRetryCount = RETRY_COUNT
                        m_PresentState = STATE_MACHINE.SET_NORMAL_PROGRAMMING_MODE_STATE
                    Else
                        m_errorMsg = ""
                        m_stateRetryCount = RETRY_COUNT
                    End If
                Catch ex As Exception
                    m_errorMsg &= vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount -= 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try


            ' From here on the tick runs every 250 ms, since each remaining step is one command
            ' with a reply rather than a stream of blocks.
            Case STATE_MACHINE.SET_NORMAL_PROGRAMMING_MODE_STATE
                'set programming mode to normal
                tmrStateMachine.Interval = 250
                lblStatus.Text = "Change to normal programming mode for Engine using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)
                Me.Update()

                Try
                    m_EngineSerialPortAccess.SendAndResponseLine("Lc", " okay")
                    m_errorMsg = ""
                    m_stateRetryCount = RETRY_COUNT

                    m_PresentState = STATE_MACHINE.ERASE_PARAMETER_SECTORS_STATE
                Catch ex As Exception
                    m_errorMsg &= vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount -= 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try


            ' Which two sectors are erased depends on the engine's memory: 1 and 2 on a "1 MB"
            ' engine, 2 and 3 otherwise. Both erases share one try, so if the second fails the
            ' retry erases both again.
            Case STATE_MACHINE.ERASE_PARAMETER_SECTORS_STATE
                lblStatus.Text = "Erase Parameter Sectors from Engine using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)
                Me.Update()

                Try
                    Me.Cursor = Cursors.WaitCursor
                    If m_EngineSerialPortAccess.m_engineMemorySize = "1 MB" Then

                        m_EngineSerialPortAccess.EraseAndVerifySector(1)
                        m_EngineSerialPortAccess.EraseAndVerifySector(2)
                    Else
                        m_EngineSerialPortAccess.EraseAndVerifySector(2)
                        m_EngineSerialPortAccess.EraseAndVerifySector(3)
                    End If

                    m_errorMsg = ""
                    m_stateRetryCount = RETRY_COUNT

                    m_PresentState = STATE_MACHINE.FACTORY_RESET_STATE
                Catch ex As Exception
                    m_errorMsg &= vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount -= 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try


            Case STATE_MACHINE.FACTORY_RESET_STATE
                lblStatus.Text = "Reseting Factory defaults on Engine using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)
                Me.Update()
                Me.Cursor = Cursors.WaitCursor
                ' ReadTimeout is raised to 2500 ms before the reset command, and the states that
                ' follow in this method leave it at that value.
                m_EngineSerialPortAccess.m_comPort.ReadTimeout = 2500

                Try
                    ' The file's m_fileTrolley flag decides whether F1 or F0 is sent.
                    If m_MELMEZASoundFileAccess.m_fileTrolley Then
                        'trolley engine so set it to trolley
                        m_EngineSerialPortAccess.SendAndResponseLine("F1", " okay")
                    Else
                        'loco so set it that way
                        m_EngineSerialPortAccess.SendAndResponseLine("F0", " okay")
                    End If

                    m_errorMsg = ""
                    m_stateRetryCount = RETRY_COUNT

                    m_PresentState = STATE_MACHINE.SET_WORKING_ADDRESS_AGAIN_STATE
                Catch ex As Exception
                    m_errorMsg &= vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount -= 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try


            ' After the factory reset, the working address and SCS mode are sent again. They use
            ' the same m_engineAddress and display value found earlier and come before the test
            ' commands below.
            Case STATE_MACHINE.SET_WORKING_ADDRESS_AGAIN_STATE
                'Set working address         
                lblStatus.Text = "Setting working engine address " & m_engineAddressDisplay & " using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)
                Me.Update()

                Try
                    m_EngineSerialPortAccess.SendAndResponseLine("y" & m_engineAddress, " okay")
                    m_errorMsg = ""
                    m_stateRetryCount = RETRY_COUNT

                    m_PresentState = STATE_MACHINE.SET_SCS_MODE_AGAIN_STATE
                Catch ex As Exception
                    m_errorMsg &= vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount -= 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try


            Case STATE_MACHINE.SET_SCS_MODE_AGAIN_STATE
                'Enable SCS mode on TIU          
                lblStatus.Text = "Setting SCS mode of TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)
                Me.Update()

                Try
                    m_EngineSerialPortAccess.SetSCSMode()
                    m_errorMsg = ""
                    m_stateRetryCount = RETRY_COUNT

                    m_PresentState = STATE_MACHINE.SET_VOLUME_LOW_STATE
                Catch ex As Exception
                    m_errorMsg &= vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount -= 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try


            ' Volume goes to 10 and then to 70, and direction goes forward, reverse and forward
            ' again. Each is its own state with its own retries, so the sequence ends with volume
            ' at 70 and d0 as the last direction sent.
            Case STATE_MACHINE.SET_VOLUME_LOW_STATE
                'set the volume to LOW
                lblStatus.Text = "Setting volume low (10) using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)
                Me.Update()

                Try
                    'set the volume
                    m_EngineSerialPortAccess.SendAndResponseLine("v0010", " okay")
                    m_errorMsg = ""
                    m_stateRetryCount = RETRY_COUNT

                    m_PresentState = STATE_MACHINE.SET_VOLUME_HIGH_STATE
                Catch ex As Exception
                    m_errorMsg &= vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount -= 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try


            Case STATE_MACHINE.SET_VOLUME_HIGH_STATE
                'set the volume to HIGH
                lblStatus.Text = "Setting volume high (70) using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)
                Me.Update()

                Try
                    'set the volume
                    m_EngineSerialPortAccess.SendAndResponseLine("v0070", " okay")
                    m_errorMsg = ""
                    m_stateRetryCount = RETRY_COUNT

                    m_PresentState = STATE_MACHINE.SET_DIRECTION_FWD_STATE
                Catch ex As Exception
                    m_errorMsg &= vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount -= 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try


            Case STATE_MACHINE.SET_DIRECTION_FWD_STATE
                'set the direction forward
                lblStatus.Text = "Setting direction forward using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)
                Me.Update()

                Try
                    m_EngineSerialPortAccess.SendAndResponseLine("d0", " okay")
                    m_errorMsg = ""
                    m_stateRetryCount = RETRY_COUNT

                    m_PresentState = STATE_MACHINE.SET_DIRECTION_REV_STATE
                Catch ex As Exception
                    m_errorMsg &= vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount -= 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try


            Case STATE_MACHINE.SET_DIRECTION_REV_STATE
                'set the direction reverse
                lblStatus.Text = "Setting direction reverse using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)
                Me.Update()

                Try
                    m_EngineSerialPortAccess.SendAndResponseLine("d1", " okay")
                    m_errorMsg = ""
                    m_stateRetryCount = RETRY_COUNT

                    m_PresentState = STATE_MACHINE.SET_DIRECTION_FWD_AGAIN_STATE
                Catch ex As Exception
                    m_errorMsg &= vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount -= 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try


            Case STATE_MACHINE.SET_DIRECTION_FWD_AGAIN_STATE
                'set the direction forward
                lblStatus.Text = "Setting direction foward using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)
                Me.Update()

                Try
                    'set the direction forward
                    m_EngineSerialPortAccess.SendAndResponseLine("d0", " okay")
                    m_errorMsg = ""
                    m_stateRetryCount = RETRY_COUNT

                    m_PresentState = STATE_MACHINE.SET_HORN_OFF_STATE
                Catch ex As Exception
                    m_errorMsg &= vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount -= 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try


            ' The horn and bell commands each use the shared reply check and retry pattern before
            ' scan is turned back on.
            Case STATE_MACHINE.SET_HORN_OFF_STATE
                'set the horn (for all engine addresses) to silent
                lblStatus.Text = "Setting horn off using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)
                Me.Update()

                Try
                    'set the horn
                    m_EngineSerialPortAccess.SendAndResponseLine("bFFD", " okay")
                    m_errorMsg = ""
                    m_stateRetryCount = RETRY_COUNT

                    m_PresentState = STATE_MACHINE.SET_BELL_OFF_STATE
                Catch ex As Exception
                    m_errorMsg &= vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount -= 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try


            Case STATE_MACHINE.SET_BELL_OFF_STATE
                'set the bell off for the entire consist
                lblStatus.Text = "Setting bell off using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)
                Me.Update()

                Try
                    'set the bell
                    m_EngineSerialPortAccess.SendAndResponseLine("bFFB", " okay")
                    m_errorMsg = ""
                    m_stateRetryCount = RETRY_COUNT

                    m_PresentState = STATE_MACHINE.SET_TIU_SCAN_ENABLE_STATE
                Catch ex As Exception
                    m_errorMsg &= vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount -= 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try


            ' X1 follows the X0 sent in SCAN_DISABLE_STATE, so scan is turned back on only at the
            ' end of a run that got this far.
            Case STATE_MACHINE.SET_TIU_SCAN_ENABLE_STATE
                lblStatus.Text = "Setting TIU scan enable using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)
                Me.Update()

                Try
                    m_EngineSerialPortAccess.SendAndResponseLine("X1", " okay")
                    m_errorMsg = ""
                    m_stateRetryCount = RETRY_COUNT

                    m_PresentState = STATE_MACHINE.APPEND_TO_FILE_STATE
                Catch ex As Exception
                    m_errorMsg &= vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount -= 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try


            ' Reached only after every engine command has succeeded, so the power warning is
            ' hidden before the log is written.
            Case STATE_MACHINE.APPEND_TO_FILE_STATE
                lblStatus.Text = "Appending SN Data to Dealer Number log file"
                clbStatus.Items.Insert(0, lblStatus.Text)
                Me.Update()

                lblPowerWarning.Visible = False

                ' The next state is set only after the log write. If WriteMfgData throws, the
                ' next tick repeats the log write until the retry count is used up.
                Try
                    WriteMfgData()
                    m_PresentState = STATE_MACHINE.COMPLETE_STATE
                Catch ex As Exception
                    m_errorMsg &= vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount -= 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try


            ' Plays a system sound and shows the final message. CANCEL_STATE is set before Close,
            ' and Exit Sub skips turning the timer back on, so no further tick runs.
            Case STATE_MACHINE.COMPLETE_STATE
                lblStatus.Text = "Completed Sending Sound file to Engine using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)
                Me.Update()
                System.Media.SystemSounds.Exclamation.Play()
                MsgBox("Sending the Serial Number Data and the" & vbCrLf & "Sound File to the Engine is Complete!", MsgBoxStyle.Information)

                m_PresentState = STATE_MACHINE.CANCEL_STATE

                Me.Close()
                Exit Sub

            ' Reached by user cancels and by fatal checks. It closes the form and, through Exit
            ' Sub, leaves the timer off.
            Case STATE_MACHINE.CANCEL_STATE
                Me.Close()
                Exit Sub

        End Select

        ' Reached only by states that did not leave early. It turns the timer back on so the state
        ' just chosen runs on the next tick, at whatever Interval that state set.
        tmrStateMachine.Enabled = True
        Me.Cursor = Cursors.Default

    End Sub


End Class
