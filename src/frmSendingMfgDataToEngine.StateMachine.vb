' Runs the whole job one timer tick at a time: it scans serial ports for a TIU, confirms exactly
' one engine on the track, reads the engine's memory image, merges new serial-number data into it,
' then erases, writes and verifies sectors before restoring engine settings and logging the
' result. Each tick runs only the branch named by m_PresentState, and that branch usually sets the
' next state. A branch that neither advances nor fails simply runs again on the next tick. All
' serial I/O goes through m_EngineSerialPortAccess, whose port, buffer and size fields are filled
' by earlier states and read by later ones. Failed steps share m_stateRetryCount and m_errorMsg,
' and static locals carry port, read-offset and sector progress between ticks.
Partial Public Class frmSendingMfgDataToEngine
    Inherits System.Windows.Forms.Form

    Private Sub tmrStateMachine_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrStateMachine.Tick
        ' Static locals keep their values between ticks for the life of this form instance. Only
        ' the states that assign them reset them, so a return to PREP_FOR_GET_PORTS_STATE clears
        ' the sector offsets and the search count but not the port index or the read offset.
        Static _sectorCharCount As Integer = 0
        Static _sectorCharEnd As Integer = 0
        ' A value of -1 means no port has been picked yet, which makes GET_PORTS_STATE start from
        ' the last name in the port list.
        Static _comPortNumber As Integer = -1
        ' Whole-sector retry budget: the erase, write and verify steps for one sector restart
        ' until this reaches 0. It is set back to 3 for each new sector.
        Static _sectorRetryCount As Integer = 3
        ' _sectorCount is the sector being worked on, and _sectorsToProgram is the last sector
        ' index to process, inclusive.
        Static _sectorCount As Integer = 0
        Static _sectorsToProgram As Integer = 0
        ' Offset of the next engine-image read. READ_DATA_STATE advances it by BLOCK_SIZE each
        ' tick and sets it back to 0 once the whole range has been read.
        Static _charBlockCount As Integer = 0
        ' Counts TIU search attempts. It drives the dots in the status text and the periodic
        ' warning.
        Static _TIUSearchCount As Integer = 0
        Dim writeResult As String

        ' The timer is off while a state runs and is switched back on at the end, so Interval is
        ' the pause between one finished state and the next, not a fixed period. This also keeps
        ' MsgBox, which pumps messages, from letting another tick start in the middle of a state.
        tmrStateMachine.Enabled = False
        ' The tick shows the AppStarting cursor and resets it to Default at the end. States that
        ' do long reads or writes switch to WaitCursor in the meantime.
        Me.Cursor = Cursors.AppStarting

        ' Exactly one branch runs per tick. Setting m_PresentState hands over to the next tick,
        ' and leaving it unchanged repeats the same branch.
        Select Case m_PresentState
            '=====================================================================================
            Case STATE_MACHINE.PREP_FOR_GET_PORTS_STATE
                ' While ports are searched, only the instructions panel, the status group and
                ' Cancel are shown. The programming panel appears later, in
                ' PREP_FOR_READ_DATA_STATE.
                pnlCustomerData.Visible = False
                pnlStatus.Visible = False
                btnStartTIUSearch.Visible = False

                pnlInstructions.Visible = True
                pnlProgramming.Visible = False

                grpStatusBox.Visible = True
                pnlInstructions.Visible = True

                btnCancel.Visible = True

                ' Sector write offsets start at 0 for every new pass. The engine address and info
                ' labels are cleared so that values from an earlier pass are not shown.
                _sectorCharCount = 0
                _sectorCharEnd = 0
                m_engineAddress = Nothing
                lblEngineAddress.Text = "??"
                lblEngineMemory.Text = "??"
                lblEngineState.Text = "Searching..."
                lblEngineType.Text = "??"

                ' The serial number shown is one more than the stored last one, and Str puts a
                ' leading space before a positive number, hence Trim. For a stored "1041", Val
                ' gives 1041, adding 1 gives 1042, Str gives " 1042", and the label reads "1042".
                lblSerialNumber.Text = Str((Val(My.Settings.LastSerialNumber) + 1)).Trim()

                ' Copies the typed product number and customer name into the summary labels shown
                ' during programming.
                lblMELMEZAProductNumber.Text = txtMELMEZAProductNumber.Text
                lblCustomerName.Text = txtCustomerName.Text

                ' The power warning stays hidden until reading from the engine begins.
                lblPowerWarning.Visible = False

                _TIUSearchCount = 0
                m_PresentState = STATE_MACHINE.GET_PORTS_STATE

            '=====================================================================================
            Case STATE_MACHINE.GET_PORTS_STATE
                ' With no ports the state does not change, so the error is shown again and another
                ' line is added to the status list on every tick until a port appears or the user
                ' cancels.
                If My.Computer.Ports.SerialPortNames.Count = 0 Then
                    lblStatus.Text = "ERROR - No Serial Ports Available"
                    clbStatus.Items.Insert(0, lblStatus.Text)
                    Update()
                Else
                    ' Ports are tried from the last name in the list towards the first, wrapping
                    ' around. With three ports the index runs 2, 1, 0; then -1 fails the range
                    ' check and becomes 2 again. The same check resets the index if the list got
                    ' shorter since the previous tick.
                    If _comPortNumber = -1 Then
                        _comPortNumber = My.Computer.Ports.SerialPortNames.Count - 1
                    Else
                        _comPortNumber -= 1
                        If _comPortNumber < 0 Or _comPortNumber >= My.Computer.Ports.SerialPortNames.Count Then _comPortNumber = My.Computer.Ports.SerialPortNames.Count - 1
                    End If
                    m_PresentState = STATE_MACHINE.OPEN_PORT_STATE
                End If

            '=====================================================================================
            Case STATE_MACHINE.OPEN_PORT_STATE
                Dim _commPort As String

                ' When the setting is "Auto", the index picked in GET_PORTS_STATE selects the
                ' port. Any other value names a fixed port, and SCAN_DISABLE_STATE stores the
                ' found port there, so later passes reopen that port instead of scanning.
                If My.Settings.ComPort = "Auto" Then
                    _commPort = My.Computer.Ports.SerialPortNames(_comPortNumber)
                Else
                    _commPort = My.Settings.ComPort
                End If

                Try
                    ' SerialPort does not allow PortName to change while the port is open, so a
                    ' port left open by an earlier attempt is closed first.
                    If m_EngineSerialPortAccess.m_comPort.IsOpen Then
                        m_EngineSerialPortAccess.m_comPort.Close()
                    End If

                    m_EngineSerialPortAccess.m_comPort.PortName = _commPort
                    m_EngineSerialPortAccess.m_comPort.BaudRate = 57600                'BAUD RATE - 57600
                    ' Reads on this port give up after 500 milliseconds.
                    m_EngineSerialPortAccess.m_comPort.ReadTimeout = 500

                    ' Open throws if the port does not exist or another program holds it, and that
                    ' case lands in the Catch below.
                    m_EngineSerialPortAccess.m_comPort.Open()

                    m_PresentState = STATE_MACHINE.SEARCH_FOR_TIU_STATE
                Catch ex As Exception
                    ' OK goes back to GET_PORTS_STATE, which steps to the next lower port index.
                    ' Cancel ends the run through CANCEL_STATE.
                    If MsgBox("WARNING: Unable to search for TIU on " & _commPort & vbCrLf & ex.Message & vbCrLf & vbCrLf & "Another running program may be using this port.", MsgBoxStyle.OkCancel + MsgBoxStyle.Critical + MsgBoxStyle.Question) = MsgBoxResult.Ok Then
                        m_PresentState = STATE_MACHINE.GET_PORTS_STATE
                    Else
                        m_PresentState = STATE_MACHINE.CANCEL_STATE
                    End If
                End Try

            '=====================================================================================
            Case STATE_MACHINE.SEARCH_FOR_TIU_STATE
                ' PadRight adds one dot per attempt: at _TIUSearchCount 0 the tail is " ", and at 5
                ' it is " ....".
                lblStatus.Text = "Searching for TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString & " ".PadRight(_TIUSearchCount, "."c)
                ' The warning fires when the count passes 50, and the count then starts again from
                ' 0, so the user sees it once every 51 unanswered attempts.
                _TIUSearchCount = _TIUSearchCount + 1
                If _TIUSearchCount > 50 Then
                    MsgBox("WARNING: The program is having a hard time finding a TIU connected." & vbCrLf & _
                            "Confirm that all the connections are correct and cycle power on the TIU.", MsgBoxStyle.Exclamation)
                    _TIUSearchCount = 0
                End If
                ' New status lines go in at index 0, so the newest is on top. Update repaints at
                ' once because the serial calls that follow hold the UI thread.
                clbStatus.Items.Insert(0, lblStatus.Text)
                Update()

                Try
                    Dim _result As String
                    ' Only "Success" or "Need Password" moves on. Any other reply leaves the state
                    ' unchanged, so the same port is asked again next tick, while an exception
                    ' drops back to GET_PORTS_STATE to try another port.
                    _result = m_EngineSerialPortAccess.CheckForY1EchoAndResponse()
                    If _result = "Success" Then
                        m_PresentState = STATE_MACHINE.SCAN_DISABLE_STATE
                    ElseIf _result = "Need Password" Then
                        m_PresentState = STATE_MACHINE.GET_PASSWORD_STATE
                    End If
                Catch ex As Exception
                    m_PresentState = STATE_MACHINE.GET_PORTS_STATE
                End Try

                '=====================================================================================
            Case STATE_MACHINE.GET_PASSWORD_STATE
                lblStatus.Text = "Unlocking the TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)
                Update()

                Try
                    ' If unlocking throws, nothing is retried here. The scan restarts from
                    ' GET_PORTS_STATE.
                    m_EngineSerialPortAccess.UnlockTIUWithPassword()
                    m_PresentState = STATE_MACHINE.SCAN_DISABLE_STATE
                Catch ex As Exception
                    m_PresentState = STATE_MACHINE.GET_PORTS_STATE
                End Try

                '=====================================================================================
            Case STATE_MACHINE.SCAN_DISABLE_STATE
                ' The TIU has been found, so the instructions panel gives way to the status panel.
                pnlInstructions.Visible = False
                pnlStatus.Visible = True
                lblTIUFound.Text = "TIU FOUND ON " & m_EngineSerialPortAccess.m_comPort.PortName.ToString

                ' Saving the found port name replaces "Auto", so OPEN_PORT_STATE uses this port
                ' directly from now on.
                My.Settings.ComPort = m_EngineSerialPortAccess.m_comPort.PortName.ToString

                lblStatus.Text = "Disabling Scan using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)
                Update()

                Try
                    ' Sends X0 with " okay" as the expected reply, and a thrown exception counts
                    ' as a failed attempt. This first command runs with whatever m_stateRetryCount
                    ' already holds, because the count is set to 3 only after a success.
                    m_EngineSerialPortAccess.SendAndResponseLine("X0", " okay")
                    m_errorMsg = ""
                    m_stateRetryCount = 3
                    m_PresentState = STATE_MACHINE.CHECK_FOR_ENGINES_STATE
                Catch ex As Exception
                    ' A failure adds its message to m_errorMsg and uses up one try. The state
                    ' stays the same, so the command repeats next tick. Starting from 3, the count
                    ' goes 2, 1, 0, and ErrorBox gets all collected messages on the third failure
                    ' in a row. Later states repeat this pattern.
                    m_errorMsg = m_errorMsg & vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount = m_stateRetryCount - 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try

                '=====================================================================================
            Case STATE_MACHINE.CLEAR_CONSIST_STATE
                lblStatus.Text = "Clear Consist for TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)
                Update()

                Try
                    ' On success this branch leads to CHECK_FOR_ENGINES_STATE, the same next state
                    ' SCAN_DISABLE_STATE uses.
                    m_EngineSerialPortAccess.SendAndResponseLine("Ux", " okay")
                    m_errorMsg = ""
                    m_stateRetryCount = 3
                    m_PresentState = STATE_MACHINE.CHECK_FOR_ENGINES_STATE
                Catch ex As Exception
                    m_errorMsg = m_errorMsg & vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount = m_stateRetryCount - 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try

                '=====================================================================================
            Case STATE_MACHINE.CHECK_FOR_ENGINES_STATE
                lblStatus.Text = "Checking for Engine using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)
                Update()

                Try
                    Dim _enginesFound As Integer

                    ' m_engineAddress, cleared in PREP_FOR_GET_PORTS_STATE, is read right after
                    ' this call, so the code relies on the call to supply the found engine's
                    ' address.
                    _enginesFound = m_EngineSerialPortAccess.CheckForExistingEngines(m_engineAddress)

                    ' Exactly one engine is required. Zero or several end the run with a message
                    ' instead of retrying.
                    If _enginesFound = 0 Then
                        MsgBox("Critical Error.  Unable to continue" & vbCrLf & vbCrLf & _
                                "No Engine was found on the track." & vbCrLf & _
                                "Place one engine on the track and retry." & vbCrLf & vbCrLf & _
                                "NOTE: Be sure the engine addess is NOT set to 0.", MsgBoxStyle.Exclamation)
                        m_PresentState = STATE_MACHINE.CANCEL_STATE
                    ElseIf _enginesFound > 1 Then
                        MsgBox("Critical Error.  Unable to continue" & vbCrLf & vbCrLf & _
                               "Multiple Engines (" & _enginesFound.ToString & ") were found on the track." & vbCrLf & _
                               "Place only one engine on the track and retry.", MsgBoxStyle.Exclamation)
                        m_PresentState = STATE_MACHINE.CANCEL_STATE
                    Else
                        m_errorMsg = ""
                        m_stateRetryCount = 3
                        lblEngineState.Text = "Found"
                        ' IIf evaluates both branches before choosing. For an address of 5 the
                        ' label shows 4, while addresses of 0 or 1 are shown unchanged.
                        m_engineAddressDisplay = IIf(CInt(m_engineAddress) > 1, CInt(m_engineAddress) - 1, m_engineAddress).ToString
                        lblEngineAddress.Text = m_engineAddressDisplay
                        m_PresentState = STATE_MACHINE.SET_WORKING_ADDRESS_STATE
                    End If
                Catch ex As Exception
                    m_errorMsg = m_errorMsg & vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount = m_stateRetryCount - 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try

                '=====================================================================================
            Case STATE_MACHINE.SET_WORKING_ADDRESS_STATE
                lblStatus.Text = "Setting working engine address " & m_engineAddressDisplay & " using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)
                Update()

                Try
                    ' The raw address goes into the command, not the display value. For address 5
                    ' the command is "y5" while the label reads 4.
                    m_EngineSerialPortAccess.SendAndResponseLine("y" & m_engineAddress, " okay")
                    m_errorMsg = ""
                    m_stateRetryCount = 3
                    m_PresentState = STATE_MACHINE.SET_SCS_MODE_STATE
                Catch ex As Exception
                    m_errorMsg = m_errorMsg & vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount = m_stateRetryCount - 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try

                '=====================================================================================
            Case STATE_MACHINE.SET_SCS_MODE_STATE
                lblStatus.Text = "Setting SCS mode of TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)
                Update()

                Try
                    ' SetSCSMode takes no reply text here, so any checking happens inside the
                    ' call, and an exception is the only failure this state sees.
                    m_EngineSerialPortAccess.SetSCSMode()
                    m_errorMsg = ""
                    m_stateRetryCount = 3
                    m_PresentState = STATE_MACHINE.SET_THROTTLE_STATE
                Catch ex As Exception
                    m_errorMsg = m_errorMsg & vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount = m_stateRetryCount - 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try

                '=====================================================================================
            Case STATE_MACHINE.SET_THROTTLE_STATE
                lblStatus.Text = "Setting throttle off using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)
                Update()

                Try
                    ' This state and the next two each send one fixed command, described by its
                    ' status text, and chain in order: throttle, volume, lights, then the quality
                    ' check.
                    m_EngineSerialPortAccess.SendAndResponseLine("s0000", " okay")
                    m_errorMsg = ""
                    m_stateRetryCount = 3
                    m_PresentState = STATE_MACHINE.SET_VOLUME_STATE
                Catch ex As Exception
                    m_errorMsg = m_errorMsg & vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount = m_stateRetryCount - 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try

                '=====================================================================================
            Case STATE_MACHINE.SET_VOLUME_STATE
                lblStatus.Text = "Setting volume off using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)
                Update()

                Try
                    m_EngineSerialPortAccess.SendAndResponseLine("v0000", " okay")
                    m_errorMsg = ""
                    m_stateRetryCount = 3
                    m_PresentState = STATE_MACHINE.SET_LIGHTS_STATE
                Catch ex As Exception
                    m_errorMsg = m_errorMsg & vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount = m_stateRetryCount - 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try

                '=====================================================================================
            Case STATE_MACHINE.SET_LIGHTS_STATE
                lblStatus.Text = "Setting lights off using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)
                Update()

                Try
                    m_EngineSerialPortAccess.SendAndResponseLine("aa0", " okay")
                    m_errorMsg = ""
                    m_stateRetryCount = 3
                    m_PresentState = STATE_MACHINE.SET_QUALITY_STATE
                Catch ex As Exception
                    m_errorMsg = m_errorMsg & vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount = m_stateRetryCount - 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try

                '=====================================================================================
            Case STATE_MACHINE.SET_QUALITY_STATE
                lblStatus.Text = "Checking quality of connection using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)
                Update()

                Try
                    Dim _TIUQuality As Integer
                    ' A quality of 95 or more passes. At 94 or below the user is told, and the run
                    ' restarts at PREP_FOR_GET_PORTS_STATE, which reopens the port now stored in
                    ' My.Settings.ComPort.
                    _TIUQuality = m_EngineSerialPortAccess.CheckQuality
                    If _TIUQuality >= 95 Then
                        m_errorMsg = ""
                        m_stateRetryCount = 3
                        m_PresentState = STATE_MACHINE.GET_ENGINE_TYPE_STATE
                    Else
                        MsgBox("Critical Error.  Unable to continue" & vbCrLf & vbCrLf & _
                               "Track Interface Quality level is too low. (" & _TIUQuality.ToString & ")" & vbCrLf & _
                               "Try to improve the Engine on the track and retry.", MsgBoxStyle.Exclamation)
                        m_errorMsg = ""
                        m_stateRetryCount = 3
                        m_PresentState = STATE_MACHINE.PREP_FOR_GET_PORTS_STATE
                    End If
                Catch ex As Exception
                    m_errorMsg = m_errorMsg & vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount = m_stateRetryCount - 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try

                '=====================================================================================
            Case STATE_MACHINE.GET_ENGINE_TYPE_STATE
                lblStatus.Text = "Getting engine type of TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)

                Update()
                Try
                    ' GetEngineType leaves its result in m_engineType, which is copied to the
                    ' label only after the call returns without error.
                    m_EngineSerialPortAccess.GetEngineType()
                    m_errorMsg = ""
                    m_stateRetryCount = 3
                    lblEngineType.Text = m_EngineSerialPortAccess.m_engineType
                    m_PresentState = STATE_MACHINE.LONG_ADDRESS_SUPPORT_STATE
                Catch ex As Exception
                    m_errorMsg = m_errorMsg & vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount = m_stateRetryCount - 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try

                '=====================================================================================
            Case STATE_MACHINE.LONG_ADDRESS_SUPPORT_STATE
                lblStatus.Text = "Determine long address support with TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)
                Update()

                Try
                    ' The result of the long-address check stays inside m_EngineSerialPortAccess
                    ' and is not shown on the form.
                    m_EngineSerialPortAccess.TIULongAddressSupport()
                    m_errorMsg = ""
                    m_stateRetryCount = 3
                    m_PresentState = STATE_MACHINE.ENGINE_MEMORY_SIZE_STATE
                Catch ex As Exception
                    m_errorMsg = m_errorMsg & vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount = m_stateRetryCount - 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try

                '=====================================================================================
            Case STATE_MACHINE.ENGINE_MEMORY_SIZE_STATE
                lblStatus.Text = "Determine Engine memory size with TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)
                Update()

                Try
                    m_EngineSerialPortAccess.EngineMemorySize()
                    lblEngineMemory.Text = m_EngineSerialPortAccess.m_engineMemorySize
                    ' The top character address is element 1 of the sector table for the detected
                    ' size, read as hex and doubled. An entry "1000" gives 4096 * 2 = 8192.
                    ' Because IIf evaluates both branches, both tables must have an element 1 even
                    ' though only one is used.
                    m_EngineSerialPortAccess.m_maxCharAddress = IIf(m_EngineSerialPortAccess.m_engineMemorySize = "1 MB", Val("&H" & m_EngineSerialPortAccess.m_sectorArray1MB(1).Trim) * 2, Val("&H" & m_EngineSerialPortAccess.m_sectorArray2MB(1).Trim) * 2)

                    m_errorMsg = ""
                    m_stateRetryCount = 3
                    m_PresentState = STATE_MACHINE.PREP_FOR_READ_DATA_STATE
                Catch ex As Exception
                    m_errorMsg = m_errorMsg & vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount = m_stateRetryCount - 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try

                '=====================================================================================
            Case STATE_MACHINE.PREP_FOR_READ_DATA_STATE
                ' Programming begins, so only the progress panel and the power warning stay
                ' visible.
                pnlInstructions.Visible = False
                pnlStatus.Visible = False
                pnlProgramming.Visible = True
                lblPowerWarning.Visible = True

                lblLoadTime.Text = "2 MINUTES."

                m_errorMsg = ""
                m_stateRetryCount = 3
                ' The label shows the read offset as four hex digits, for example "0000" at the
                ' start and "0100" at offset 256.
                lblStatus.Text = "Getting the Existing Sector Data from the Engine using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString & "   (" & Hex(_charBlockCount).Trim.PadLeft(4, "0"c) & ")"
                m_PresentState = STATE_MACHINE.READ_DATA_STATE

                '=====================================================================================
            Case STATE_MACHINE.READ_DATA_STATE
                ' A 1 ms interval makes block reads follow each other with almost no pause. It
                ' stays in effect through writing until a slow retry or
                ' SET_NORMAL_PROGRAMMING_MODE_STATE changes it.
                tmrStateMachine.Interval = 1

                lblStatus.Text = "Getting the Existing Sector Data from the Engine using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString & "   (" & Hex(_charBlockCount).Trim.PadLeft(4, "0"c) & ")"
                ' The bars are set up on the first block only. The total bar spans the full
                ' m_maxCharAddress while reading covers only half of it, so the read phase takes
                ' the percentage to about 50% and the write phase adds to the same bar. With 8192,
                ' reading ends at 4096, or 50%.
                If _charBlockCount = 0 Then
                    pbSendDataTotal.Minimum = 0
                    pbSendDataTotal.Maximum = m_EngineSerialPortAccess.m_maxCharAddress

                    pbSendData.Minimum = 0
                    pbSendData.Maximum = m_EngineSerialPortAccess.m_maxCharAddress \ 2
                End If

                Try
                    Me.Cursor = Cursors.WaitCursor
                    m_EngineSerialPortAccess.ReadDataBlock(_charBlockCount, BLOCK_SIZE)
                    _charBlockCount = _charBlockCount + BLOCK_SIZE

                    pbSendDataTotal.Value = _charBlockCount
                    ' And 65535 keeps the value in 0 to 65535. For example, 70000 And 65535 is
                    ' 4464.
                    pbSendData.Value = _charBlockCount And 65535

                    ' The percentage is the offset over the bar's span. An offset of 2048 against
                    ' a maximum of 8192 reads "25% Complete".
                    lblProgress.Text = CInt((_charBlockCount - pbSendDataTotal.Minimum) / (pbSendDataTotal.Maximum - pbSendDataTotal.Minimum) * 100).ToString & "% Complete"

                    ' With a half range of 4096 and a block size of 256, an offset of 3900 makes
                    ' the next block end past 4096, so FINAL_READ_DATA_STATE reads the rest.
                    ' Passing the half range outright goes straight to merging.
                    If _charBlockCount > m_EngineSerialPortAccess.m_maxCharAddress \ 2 Then
                        _charBlockCount = 0
                        m_PresentState = STATE_MACHINE.MERGE_NEW_MFG_DATA_STATE
                    ElseIf (_charBlockCount + BLOCK_SIZE) > m_EngineSerialPortAccess.m_maxCharAddress \ 2 Then
                        m_PresentState = STATE_MACHINE.FINAL_READ_DATA_STATE
                    Else
                        m_PresentState = STATE_MACHINE.READ_DATA_STATE
                    End If

                    m_errorMsg = ""
                    m_stateRetryCount = 3

                Catch ex As Exception
                    m_errorMsg = m_errorMsg & vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message

                    m_stateRetryCount = m_stateRetryCount - 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try

                '=====================================================================================
            Case STATE_MACHINE.FINAL_READ_DATA_STATE
                tmrStateMachine.Interval = 1
                lblStatus.Text = "Getting the Existing Sector Data from the Engine using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString & "   (" & Hex(_charBlockCount).Trim.PadLeft(4, "0"c) & ")"

                Dim _bytesLeftToRead As Integer
                ' The end address is inclusive, hence the +1. With a half range of 4096 and an
                ' offset of 3900, the count is 197 bytes, covering 3900 through 4096.
                _bytesLeftToRead = m_EngineSerialPortAccess.m_maxCharAddress \ 2 - _charBlockCount + 1
                Try
                    Me.Cursor = Cursors.WaitCursor
                    m_EngineSerialPortAccess.ReadDataBlock(_charBlockCount, _bytesLeftToRead)
                    ' Adding one less than the count leaves the offset on the last address read,
                    ' so 3900 + 196 = 4096 and the bars end exactly at the half range.
                    _charBlockCount = _charBlockCount + (_bytesLeftToRead - 1)

                    pbSendDataTotal.Value = _charBlockCount
                    pbSendData.Value = _charBlockCount And 65535

                    lblProgress.Text = CInt((_charBlockCount - pbSendDataTotal.Minimum) / (pbSendDataTotal.Maximum - pbSendDataTotal.Minimum) * 100).ToString & "% Complete"

                    m_errorMsg = ""
                    m_stateRetryCount = 3
                    m_PresentState = STATE_MACHINE.MERGE_NEW_MFG_DATA_STATE

                Catch ex As Exception
                    m_errorMsg = m_errorMsg & vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount = m_stateRetryCount - 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try

                '=====================================================================================
            Case STATE_MACHINE.MERGE_NEW_MFG_DATA_STATE
                lblStatus.Text = "Merging the new SN Data to the existing Engine Sector Data"
                clbStatus.Items.Insert(0, lblStatus.Text)

                Update()
                Try
                    ' MergeMfgData runs only once the whole image has been read. An exception
                    ' counts as one retry, and the merge is attempted again next tick.
                    MergeMfgData()
                    m_errorMsg = ""
                    m_stateRetryCount = 3
                    m_PresentState = STATE_MACHINE.SET_FAST_PROGRAMMING_MODE_STATE
                Catch ex As Exception
                    m_errorMsg = m_errorMsg & vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount = m_stateRetryCount - 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try

                '=====================================================================================
            Case STATE_MACHINE.SET_FAST_PROGRAMMING_MODE_STATE
                lblStatus.Text = "Change to fast programming mode for Engine using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)
                Update()

                Try
                    ' Lf switches the engine to fast programming before any sector is touched. Lc
                    ' in SET_NORMAL_PROGRAMMING_MODE_STATE switches it back afterwards.
                    m_EngineSerialPortAccess.SendAndResponseLine("Lf", " okay")
                    m_errorMsg = ""
                    m_stateRetryCount = 3
                    m_PresentState = STATE_MACHINE.PREP_FOR_ERASE_AND_WRITE_SECTOR_STATE
                Catch ex As Exception
                    m_errorMsg = m_errorMsg & vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount = m_stateRetryCount - 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try

                '=====================================================================================
            Case STATE_MACHINE.PREP_FOR_ERASE_AND_WRITE_SECTOR_STATE
                tmrStateMachine.Interval = 1
                lblStatus.Text = "Sending the SN Data to the Engine using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString

                ' _sectorsToProgram is set to 0 here and never changed anywhere else.
                ' COMPLETE_ERASE_AND_WRITE_SECTOR_STATE therefore ends after sector 0, and the
                ' status text reads "0 of 0".
                _sectorsToProgram = 0
                ' The sector loop starts at sector 0 with full per-attempt and per-sector retry
                ' budgets.
                _sectorCount = 0
                m_errorMsg = ""
                m_stateRetryCount = 3
                _sectorRetryCount = 3
                m_PresentState = STATE_MACHINE.ERASE_SECTOR_STATE

            Case STATE_MACHINE.ERASE_SECTOR_STATE
                lblStatus.Text = "Erasing Sector " & _sectorCount.ToString & " of " & _sectorsToProgram.ToString & " from Engine using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString

                clbStatus.Items.Insert(0, lblStatus.Text)
                Update()

                Try
                    Me.Cursor = Cursors.WaitCursor
                    ' The sector is erased and checked before every write, including when a failed
                    ' write or verify sends the sector back here.
                    m_EngineSerialPortAccess.EraseAndVerifySector(_sectorCount)
                    m_errorMsg = ""
                    m_stateRetryCount = 3
                    m_PresentState = STATE_MACHINE.BEGIN_WRITE_SECTOR_STATE
                Catch ex As Exception
                    m_errorMsg = m_errorMsg & vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount = m_stateRetryCount - 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try

                '=====================================================================================
            Case STATE_MACHINE.BEGIN_WRITE_SECTOR_STATE
                ' The hex figure is half the character offset. An offset of 512 shows "0100", and
                ' because / gives a Double, Hex rounds an odd offset.
                lblStatus.Text = "Writing Sector " & _sectorCount.ToString & " of " & _sectorsToProgram.ToString & " to Engine using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString & "   (" & Hex(_sectorCharCount / 2).Trim.PadLeft(4, "0"c) & ")"
                clbStatus.Items.Insert(0, lblStatus.Text)
                Update()

                Try
                    ' SendWriteSectorCommand gets the sector, the buffer and both offsets. On
                    ' "Success" the new end is _sectorCharEnd, as it stands after the call, plus
                    ' the start offset. With start 0 and 4096 it stays 4096; with start 4096 and
                    ' 4096 it becomes 8192.
                    writeResult = m_EngineSerialPortAccess.SendWriteSectorCommand(_sectorCount, m_EngineSerialPortAccess.m_byteCharArray, _sectorCharCount, _sectorCharEnd)

                    ' A reply other than "Success" or "Skipped" leaves the state unchanged and
                    ' uses no retry, so the command is sent again next tick.
                    If writeResult = "Success" Then
                        _sectorCharEnd = _sectorCharEnd + _sectorCharCount
                        ' The sector bar now spans just this sector's byte range, from the start
                        ' offset to the new end.
                        pbSendData.Minimum = _sectorCharCount
                        pbSendData.Maximum = _sectorCharEnd

                        m_errorMsg = ""
                        m_stateRetryCount = 3
                        m_PresentState = STATE_MACHINE.WRITE_SECTOR_DATA_STATE

                    ElseIf writeResult = "Skipped" Then
                        ' For "Skipped" no data is sent. The start offset jumps to the end, the
                        ' total bar gains 256, and the sector goes straight to
                        ' COMPLETE_ERASE_AND_WRITE_SECTOR_STATE without the response check or
                        ' verify.
                        _sectorCharEnd = _sectorCharEnd + _sectorCharCount
                        pbSendData.Minimum = _sectorCharCount
                        pbSendData.Maximum = _sectorCharEnd
                        _sectorCharCount = _sectorCharEnd
                        pbSendDataTotal.Value += 256
                        pbSendData.Value = _sectorCharCount

                        lblProgress.Text = Convert.ToString(CInt((pbSendDataTotal.Value - pbSendDataTotal.Minimum) / (pbSendDataTotal.Maximum - pbSendDataTotal.Minimum) * 100)) & "% Complete"
                        m_errorMsg = ""
                        m_stateRetryCount = 3
                        m_PresentState = STATE_MACHINE.COMPLETE_ERASE_AND_WRITE_SECTOR_STATE
                    End If
                Catch ex As Exception
                    m_errorMsg = m_errorMsg & vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount = m_stateRetryCount - 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try

                '=====================================================================================
            Case STATE_MACHINE.WRITE_SECTOR_DATA_STATE
                ' Only the label changes here. No status-list line is added and Update is not
                ' called, so block-by-block writes do not flood the list.
                lblStatus.Text = "Writing Sector " & _sectorCount.ToString & " of " & _sectorsToProgram.ToString & " from Engine using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString & "   (" & Hex(_sectorCharCount / 2).Trim.PadLeft(4, "0"c) & ")"

                Try
                    ' Each tick sends exactly BLOCK_SIZE bytes from the current offset. This state
                    ' has no retry counter, so one failed write goes straight to ErrorBox, and the
                    ' block is sent again on the next tick.
                    m_EngineSerialPortAccess.m_comPort.Write(m_EngineSerialPortAccess.m_byteCharArray, _sectorCharCount, BLOCK_SIZE)
                Catch ex As Exception
                    ErrorBox(ex.Message, True)
                    Exit Select
                End Try
                ' The total bar gains 256 per block whatever BLOCK_SIZE is.
                _sectorCharCount += BLOCK_SIZE
                pbSendDataTotal.Value += 256
                pbSendData.Value = _sectorCharCount

                lblProgress.Text = Convert.ToString(CInt((pbSendDataTotal.Value - pbSendDataTotal.Minimum) / (pbSendDataTotal.Maximum - pbSendDataTotal.Minimum) * 100)) & "% Complete"

                ' Using >= stops the loop even when the last block overshoots the end. The offset
                ' reached here becomes the start offset for the next sector's write command.
                If _sectorCharCount >= _sectorCharEnd Then
                    m_errorMsg = ""
                    m_stateRetryCount = 3
                    m_PresentState = STATE_MACHINE.CHECK_WRITE_SECTOR_RESPONSE_STATE
                End If

                '=====================================================================================
            Case STATE_MACHINE.CHECK_WRITE_SECTOR_RESPONSE_STATE
                Try
                    Me.Cursor = Cursors.WaitCursor
                    ' Reads the device's reply to the block stream just written. An exception
                    ' means the sector write was not accepted.
                    m_EngineSerialPortAccess.CheckWriteSectorResponse()
                    m_errorMsg = ""
                    m_stateRetryCount = 3
                    m_PresentState = STATE_MACHINE.VERIFY_SECTOR_STATE
                    lblStatus.Text = "Verifing Sector " & _sectorCount.ToString & " of " & _sectorsToProgram.ToString & " from Engine using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                    Update()
                Catch ex As Exception
                    ' Turns off the form's wait-cursor mode after a failed check.
                    UseWaitCursor = False                           ' reset wait cursor back to arrow

                    m_errorMsg = m_errorMsg & vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount = m_stateRetryCount - 1
                    ' Two retry levels apply. Three failed checks use up one sector retry and
                    ' restart the whole sector from the erase. With _sectorRetryCount starting at
                    ' 3, the sector restarts twice and ErrorBox comes on the ninth failed check in
                    ' a row.
                    If m_stateRetryCount <= 0 Then

                        _sectorRetryCount = _sectorRetryCount - 1
                        If _sectorRetryCount = 0 Then
                            ErrorBox(m_errorMsg, True)
                        Else
                            m_errorMsg = ""
                            m_stateRetryCount = 3
                            ' The tick interval is the gap between block writes, so a restart
                            ' slows the data stream: 150 ms after the first restart and 250 ms
                            ' after the second.
                            If _sectorRetryCount > 1 Then
                                tmrStateMachine.Interval = 150
                                lblRetryRate.Text = "Retrying sector " & _sectorCount.ToString & " of " & _sectorsToProgram.ToString & " at slower rate."
                            Else
                                tmrStateMachine.Interval = 250
                                lblRetryRate.Text = "Retrying sector " & _sectorCount.ToString & " of " & _sectorsToProgram.ToString & " at slowest rate."
                            End If
                            clbStatus.Items.Insert(0, lblRetryRate.Text)

                            ' The sector is erased and rewritten from scratch instead of
                            ' re-checking the same reply.
                            m_PresentState = STATE_MACHINE.ERASE_SECTOR_STATE
                        End If
                    End If
                End Try

                '=====================================================================================
            Case STATE_MACHINE.VERIFY_SECTOR_STATE
                ' A successful check brings the interval back to 1 ms and clears any slow-retry
                ' notice.
                tmrStateMachine.Interval = 1
                lblRetryRate.Text = ""

                lblStatus.Text = "Verifing Sector " & _sectorCount.ToString & " of " & _sectorsToProgram.ToString & " from Engine using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)
                Update()

                Try
                    Me.Cursor = Cursors.WaitCursor
                    ' Reads the sector back and compares it against the same buffer that was sent.
                    m_EngineSerialPortAccess.VerifyWriteSector(_sectorCount, m_EngineSerialPortAccess.m_byteCharArray)
                    m_errorMsg = ""
                    m_stateRetryCount = 3
                    m_PresentState = STATE_MACHINE.COMPLETE_ERASE_AND_WRITE_SECTOR_STATE
                Catch ex As Exception
                    m_errorMsg = m_errorMsg & vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount = m_stateRetryCount - 1
                    ' A failed verify uses the same two retry levels as the response check but
                    ' does not slow the interval, which stays at 1 ms.
                    If m_stateRetryCount <= 0 Then

                        _sectorRetryCount = _sectorRetryCount - 1
                        If _sectorRetryCount = 0 Then
                            ErrorBox(m_errorMsg, True)
                        Else
                            m_errorMsg = ""
                            m_stateRetryCount = 3
                            m_PresentState = STATE_MACHINE.ERASE_SECTOR_STATE
                        End If
                    End If
                End Try

                '=====================================================================================
            Case STATE_MACHINE.COMPLETE_ERASE_AND_WRITE_SECTOR_STATE
                ' Moves to the next sector. Reaching this state from "Skipped" counts the sector
                ' as done.
                _sectorCount = _sectorCount + 1
                ' Sectors 0 through _sectorsToProgram are processed, both ends included.
                If _sectorCount > _sectorsToProgram Then
                    m_PresentState = STATE_MACHINE.SET_NORMAL_PROGRAMMING_MODE_STATE
                Else
                    ' Each new sector starts with a fresh budget of three whole-sector retries.
                    _sectorRetryCount = 3
                    m_PresentState = STATE_MACHINE.ERASE_SECTOR_STATE
                End If

                '=====================================================================================
            Case STATE_MACHINE.SET_NORMAL_PROGRAMMING_MODE_STATE
                ' The remaining command states run at a 250 ms pace.
                tmrStateMachine.Interval = 250
                lblStatus.Text = "Change to normal programming mode for Engine using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)
                Update()

                Try
                    m_EngineSerialPortAccess.SendAndResponseLine("Lc", " okay")
                    m_errorMsg = ""
                    m_stateRetryCount = 3
                    m_PresentState = STATE_MACHINE.SET_VOLUME_HIGH_STATE
                Catch ex As Exception
                    m_errorMsg = m_errorMsg & vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount = m_stateRetryCount - 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try

                '=====================================================================================
            Case STATE_MACHINE.SET_VOLUME_HIGH_STATE
                lblStatus.Text = "Setting volume high (70) using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)
                Update()

                Try
                    ' Volume goes to 70 here after having been set to 0 before programming.
                    m_EngineSerialPortAccess.SendAndResponseLine("v0070", " okay")
                    m_errorMsg = ""
                    m_stateRetryCount = 3
                    m_PresentState = STATE_MACHINE.SET_HORN_OFF_STATE
                Catch ex As Exception
                    m_errorMsg = m_errorMsg & vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount = m_stateRetryCount - 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try

                '=====================================================================================
            Case STATE_MACHINE.SET_HORN_OFF_STATE
                lblStatus.Text = "Setting horn off using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)
                Update()

                Try
                    ' This state and the next send fixed b commands whose status texts name them
                    ' as horn off and bell off.
                    m_EngineSerialPortAccess.SendAndResponseLine("bFFD", " okay")
                    m_errorMsg = ""
                    m_stateRetryCount = 3
                    m_PresentState = STATE_MACHINE.SET_BELL_OFF_STATE
                Catch ex As Exception
                    m_errorMsg = m_errorMsg & vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount = m_stateRetryCount - 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try

                '=====================================================================================
            Case STATE_MACHINE.SET_BELL_OFF_STATE
                lblStatus.Text = "Setting bell off using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)
                Update()

                Try
                    m_EngineSerialPortAccess.SendAndResponseLine("bFFB", " okay")
                    m_errorMsg = ""
                    m_stateRetryCount = 3
                    m_PresentState = STATE_MACHINE.SET_TIU_SCAN_ENABLE_STATE
                Catch ex As Exception
                    m_errorMsg = m_errorMsg & vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount = m_stateRetryCount - 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try

            Case STATE_MACHINE.SET_TIU_SCAN_ENABLE_STATE
                lblStatus.Text = "Setting TIU scan enable using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)
                Update()

                Try
                    ' X1 turns scanning back on after X0 turned it off in SCAN_DISABLE_STATE.
                    m_EngineSerialPortAccess.SendAndResponseLine("X1", " okay")
                    m_errorMsg = ""
                    m_stateRetryCount = 3
                    m_PresentState = STATE_MACHINE.APPEND_TO_FILE_STATE
                Catch ex As Exception
                    m_errorMsg = m_errorMsg & vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount = m_stateRetryCount - 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try

                '=====================================================================================
            Case STATE_MACHINE.APPEND_TO_FILE_STATE
                lblStatus.Text = "Appending SN Data to Dealer Number log file"
                clbStatus.Items.Insert(0, lblStatus.Text)
                Update()

                ' The power warning, shown since reading began, is hidden once all engine commands
                ' are done.
                lblPowerWarning.Visible = False

                ' The state moves on only after the log write, so a logging failure repeats
                ' WriteMfgData on the next tick until the retry count is used up.
                Try
                    ' A successful log write moves straight to completion without resetting the
                    ' retry count or message.
                    WriteMfgData()
                    m_PresentState = STATE_MACHINE.COMPLETE_STATE
                Catch ex As Exception
                    m_errorMsg = m_errorMsg & vbCrLf & "Retry count of : " & m_stateRetryCount.ToString & vbCrLf & ex.Message
                    m_stateRetryCount = m_stateRetryCount - 1
                    If m_stateRetryCount <= 0 Then
                        ErrorBox(m_errorMsg, True)
                    End If
                End Try

                '=====================================================================================
            Case STATE_MACHINE.COMPLETE_STATE
                lblStatus.Text = "Completed Sending Serial Number Data to Engine using TIU on " & m_EngineSerialPortAccess.m_comPort.PortName.ToString
                clbStatus.Items.Insert(0, lblStatus.Text)
                Update()

                ' The system exclamation sound plays before the completion message box appears.
                System.Media.SystemSounds.Exclamation.Play()

                MsgBox("Sending the Serial Number Data to the Engine is Complete!", MsgBoxStyle.Information)

                ' Setting CANCEL_STATE first means that if this handler runs again it only closes
                ' the form.
                m_PresentState = STATE_MACHINE.CANCEL_STATE
                Me.Close()
                ' Exit Sub skips re-enabling the timer and resetting the cursor, so no further
                ' tick is started.
                Exit Sub

                '=====================================================================================
            Case STATE_MACHINE.CANCEL_STATE
                ' Cancelling closes the form and likewise leaves the timer off.
                Me.Close()
                Exit Sub

        End Select
        ' Every state that does not exit the method, including one whose write failed and left
        ' through Exit Select, re-arms the timer for the next tick.
        tmrStateMachine.Enabled = True
        Me.Cursor = Cursors.Default
    End Sub


End Class
