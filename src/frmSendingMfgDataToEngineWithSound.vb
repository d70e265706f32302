' Declares the controls, constants and starting state of a Windows Forms dialog that holds a
' serial port, a timer, two progress bars, status labels, a checked list box and text entry fields
' for file names, engine details and customer contact details. Its fields are created when the
' form is constructed, and the controls are released through the disposal override. The retry
' counter and present-state field keep their values between timer ticks, so they carry the
' dialog's progress from one step to the next.
Imports System.IO.Ports
Imports System.ComponentModel
Imports System.Threading

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmSendingMfgDataToEngineWithSound
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets Handles clauses in this class attach to each control's events; assigning a
    ''' new object to one of these fields moves the handlers to that object.
    ''' </summary>
    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents lblEngineType As System.Windows.Forms.Label
    Friend WithEvents lblEngineAddress As System.Windows.Forms.Label
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents lnkDetails As System.Windows.Forms.LinkLabel
    Friend WithEvents pnlStatus As System.Windows.Forms.Panel
    Friend WithEvents clbStatus As System.Windows.Forms.CheckedListBox
    Friend WithEvents Label22 As System.Windows.Forms.Label
    Friend WithEvents Label21 As System.Windows.Forms.Label
    Friend WithEvents lblTIUFound As System.Windows.Forms.Label
    Friend WithEvents lblEngineState As System.Windows.Forms.Label
    Friend WithEvents lblPowerWarning As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lblMELMEZAProductNumber As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents dlgOpenSoundFile As System.Windows.Forms.OpenFileDialog
    Friend WithEvents pnlInstructions As System.Windows.Forms.Panel
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents lblSerialNumber As System.Windows.Forms.Label
    Friend WithEvents grpStatusBox As System.Windows.Forms.GroupBox
    Friend WithEvents lblEngineMemory As System.Windows.Forms.Label
    ''' <summary>
    ''' Declared WithEvents, so its DataReceived and ErrorReceived events can be handled by Handles
    ''' clauses; SerialPort raises those events on a worker thread, not on the UI thread.
    ''' </summary>
    Friend WithEvents SerialPort1 As System.IO.Ports.SerialPort
    ''' <summary>
    ''' A Windows Forms Timer raises Tick on the UI thread, so a tick handler can update the
    ''' controls above directly.
    ''' </summary>
    Friend WithEvents tmrStateMachine As System.Windows.Forms.Timer
    Friend WithEvents lblProgress As System.Windows.Forms.Label
    Friend WithEvents pbSendDataTotal As System.Windows.Forms.ProgressBar
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents lblLoadTime As System.Windows.Forms.Label
    Friend WithEvents pbSendData As System.Windows.Forms.ProgressBar
    Friend WithEvents lblRetryRate As System.Windows.Forms.Label
    Friend WithEvents pnlProgramming As System.Windows.Forms.Panel
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents txtDSPFilename As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label24 As System.Windows.Forms.Label
    Friend WithEvents Label26 As System.Windows.Forms.Label
    Friend WithEvents Label27 As System.Windows.Forms.Label
    Friend WithEvents Label28 As System.Windows.Forms.Label
    Friend WithEvents Label29 As System.Windows.Forms.Label
    Friend WithEvents txtSoundFilename As System.Windows.Forms.TextBox
    Friend WithEvents txtEngineCabNumber As System.Windows.Forms.TextBox
    Friend WithEvents txtPCBRevData As System.Windows.Forms.TextBox
    Friend WithEvents txtEngineName As System.Windows.Forms.TextBox
    Friend WithEvents txtEngineRoadName As System.Windows.Forms.TextBox
    Friend WithEvents Label34 As System.Windows.Forms.Label
    Friend WithEvents pnlCustomerData As System.Windows.Forms.Panel
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label41 As System.Windows.Forms.Label
    Friend WithEvents Label30 As System.Windows.Forms.Label
    Friend WithEvents txtCustomerName As System.Windows.Forms.TextBox
    Friend WithEvents Label31 As System.Windows.Forms.Label
    Friend WithEvents Label32 As System.Windows.Forms.Label
    Friend WithEvents Label33 As System.Windows.Forms.Label
    Friend WithEvents txtPhoneNumber As System.Windows.Forms.MaskedTextBox
    Friend WithEvents Label35 As System.Windows.Forms.Label
    Friend WithEvents Label36 As System.Windows.Forms.Label
    Friend WithEvents txtZip As System.Windows.Forms.MaskedTextBox
    Friend WithEvents Label37 As System.Windows.Forms.Label
    Friend WithEvents Label38 As System.Windows.Forms.Label
    Friend WithEvents Label39 As System.Windows.Forms.Label
    Friend WithEvents Label40 As System.Windows.Forms.Label
    Friend WithEvents Label42 As System.Windows.Forms.Label
    Friend WithEvents btnOKDataEntry As System.Windows.Forms.Button
    Friend WithEvents btnCancelDataEntry As System.Windows.Forms.Button
    Friend WithEvents Label25 As System.Windows.Forms.Label
    Friend WithEvents Label43 As System.Windows.Forms.Label
    Friend WithEvents Label23 As System.Windows.Forms.Label
    Friend WithEvents txtMELMEZAProductNumber As System.Windows.Forms.MaskedTextBox
    Friend WithEvents txtState As System.Windows.Forms.TextBox
    Friend WithEvents txtAddress2 As System.Windows.Forms.TextBox
    Friend WithEvents txtAddress1 As System.Windows.Forms.TextBox
    Friend WithEvents txtEmail As System.Windows.Forms.TextBox
    Friend WithEvents txtCity As System.Windows.Forms.TextBox
    Friend WithEvents lblFileType As System.Windows.Forms.Label
    Friend WithEvents lblFileMemory As System.Windows.Forms.Label
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents Label44 As System.Windows.Forms.Label
    Friend WithEvents lblFileLoaded As System.Windows.Forms.Label
    Friend WithEvents Label45 As System.Windows.Forms.Label
    Friend WithEvents lblFileName As System.Windows.Forms.Label
    Friend WithEvents lblStartTime As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents btnStartTIUSearch As System.Windows.Forms.Button

    ''' <summary>
    ''' A compile-time constant of 512, so every use in the class changes together if it is edited.
    ''' </summary>
    Private Const BLOCK_SIZE As Integer = 512
    ''' <summary>
    ''' Shared starting value for m_stateRetryCount; with 3, a counter reset from it always starts
    ''' at 3.
    ''' </summary>
    Private Const RETRY_COUNT As Integer = 3    'Retry counter

    ''' <summary>
    ''' Starts as an empty string rather than Nothing, so it can be appended to or displayed without
    ''' a null check.
    ''' </summary>
    Private m_errorMsg As String = ""
    ''' <summary>
    ''' Initialized from RETRY_COUNT, so the first state begins with the full count of 3 without an
    ''' explicit reset.
    ''' </summary>
    Private m_stateRetryCount As Integer = RETRY_COUNT

    ''' <summary>
    ''' The dialog starts in SELECT_FILE_STATE; whatever state is stored here persists between timer
    ''' ticks until the code assigns a new one.
    ''' </summary>
    Private m_PresentState As STATE_MACHINE = STATE_MACHINE.SELECT_FILE_STATE

    ''' <summary>
    ''' Both helper objects are created by field initializers, which run after the base Form
    ''' constructor and before InitializeComponent, so they exist for the whole life of the form.
    ''' </summary>
    Private m_EngineSerialPortAccess As New class_EngineSerialPort
    Private m_MELMEZASoundFileAccess As New class_MELMEZASoundFile

    ''' <summary>
    ''' Both address fields start as Nothing rather than an empty string, so code reading them must
    ''' allow for Nothing until an address has been assigned.
    ''' </summary>
    Private m_engineAddress As String = Nothing
    Private m_engineAddressDisplay As String = Nothing

    ''' <summary>
    ''' Control fields declared without New stay Nothing until InitializeComponent assigns them, so
    ''' no control may be touched before this call returns.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Try/Finally ensures the base Form is disposed even if disposing the component container
        ' throws.
        Try
            ' disposing is True only on an explicit Dispose call; on the finalizer path it is
            ' False, and managed components such as the serial port and timer are skipped because
            ' they may already be finalized.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' The base call releases the window handle and child controls and must run last, after
            ' the components held by this form are released.
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
