Partial Public Class frmSendingMfgDataToEngine
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Declared WithEvents so that methods can bind to their events with Handles clauses;
    ''' InitializeComponent, called from the constructor, creates these controls.
    ''' </summary>
    Friend WithEvents btnOKDataEntry As Button
    Friend WithEvents btnCancelDataEntry As Button
    Friend WithEvents Label25 As Label
    Friend WithEvents Label43 As Label
    Friend WithEvents Label23 As Label
    Friend WithEvents txtMELMEZAProductNumber As MaskedTextBox
    Friend WithEvents txtState As TextBox
    Friend WithEvents txtAddress2 As TextBox
    Friend WithEvents txtAddress1 As TextBox
    Friend WithEvents txtEmail As TextBox
    Friend WithEvents txtCity As TextBox
    Friend WithEvents Label18 As Label
    Friend WithEvents lblCustomerName As Label
    Friend WithEvents Label44 As Label
    Friend WithEvents btnStartTIUSearch As Button
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents Label5 As Label
    Friend WithEvents Label6 As Label
    Friend WithEvents Label7 As Label
    Friend WithEvents Label8 As Label
    Friend WithEvents Label9 As Label
    Friend WithEvents Label10 As Label
    Friend WithEvents Label11 As Label
    Friend WithEvents Label12 As Label
    Friend WithEvents Label13 As Label
    Friend WithEvents Label14 As Label
    Friend WithEvents Label15 As Label
    Friend WithEvents Label16 As Label
    Friend WithEvents Label17 As Label
    Friend WithEvents Label19 As Label
    Friend WithEvents Label20 As Label
    Friend WithEvents Label21 As Label
    Friend WithEvents Label22 As Label
    Friend WithEvents Label24 As Label
    Friend WithEvents Label26 As Label
    Friend WithEvents Label27 As Label
    Friend WithEvents Label28 As Label
    Friend WithEvents Label29 As Label
    Friend WithEvents Label30 As Label
    Friend WithEvents Label31 As Label
    Friend WithEvents Label32 As Label
    Friend WithEvents Label33 As Label
    Friend WithEvents Label34 As Label
    Friend WithEvents Label35 As Label
    Friend WithEvents Label36 As Label
    Friend WithEvents Label37 As Label
    Friend WithEvents Label38 As Label
    Friend WithEvents Label39 As Label
    Friend WithEvents Label40 As Label
    Friend WithEvents Label41 As Label
    Friend WithEvents Label42 As Label
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents GroupBox2 As GroupBox
    ''' <summary>
    ''' This port component is separate from m_EngineSerialPortAccess, and the close path writes to
    ''' and closes only m_EngineSerialPortAccess.m_comPort, not this one.
    ''' </summary>
    Friend WithEvents SerialPort1 As System.IO.Ports.SerialPort
    Friend WithEvents dlgOpenSoundFile As OpenFileDialog
    Friend WithEvents grpStatusBox As GroupBox
    Friend WithEvents lblEngineAddress As Label
    Friend WithEvents lblEngineMemory As Label
    Friend WithEvents lblEngineState As Label
    Friend WithEvents lblEngineType As Label
    Friend WithEvents lblLoadTime As Label
    Friend WithEvents lblMELMEZAProductNumber As Label
    Friend WithEvents lblPowerWarning As Label
    Friend WithEvents lblProgress As Label
    Friend WithEvents lblRetryRate As Label
    Friend WithEvents lblSerialNumber As Label
    Friend WithEvents lblTIUFound As Label
    Friend WithEvents lnkDetails As LinkLabel
    Friend WithEvents pbSendData As ProgressBar
    Friend WithEvents pbSendDataTotal As ProgressBar
    Friend WithEvents pnlProgramming As Panel
    Friend WithEvents pnlStatus As Panel

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Private Const BLOCK_SIZE As Integer = 512

    ''' <summary>
    ''' Until something assigns it, this holds the enum's zero value. FormClosing skips its
    ''' confirmation prompt only when this equals CANCEL_STATE.
    ''' </summary>
    Private m_PresentState As STATE_MACHINE
    ''' <summary>
    ''' Built by a field initializer, so it exists before the constructor body runs. FormClosing
    ''' uses its m_comPort to send the stop command and then close the port.
    ''' </summary>
    Private m_EngineSerialPortAccess As New class_EngineSerialPort
    Private m_engineAddress As String = Nothing
    Private m_engineAddressDisplay As String = Nothing

    ''' <summary>
    ''' Field initializers have already run by this point, so InitializeComponent only has to create
    ''' and lay out the controls.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes sure the base form's Dispose runs even if disposing the
        ' component container throws.
        Try
            ' The component container is released only on an explicit Dispose, when disposing is
            ' True, and only if one was created.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ''' <summary>
    ''' Close raises FormClosing, and that handler may cancel the close, so this handler leaves the
    ''' port alone.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub


    ''' <summary>
    ''' Runs on every close path, including btnCancel_Click, so the confirmation and port shutdown
    ''' live here.
    ''' </summary>
    Private Sub frmSendingMfgDataToEngine_FormClosing(sender As Object, e As FormClosingEventArgs) _
        Handles Me.FormClosing

        ' Defaults to Yes so that, in CANCEL_STATE, no prompt is shown and the close goes ahead.
        Dim myResult As Integer = MsgBoxResult.Yes

        ' Every state other than CANCEL_STATE asks for confirmation. For example, a close during a
        ' transfer shows the prompt, while a close after the state is set to CANCEL_STATE goes
        ' straight to the port shutdown.
        If Me.m_PresentState <> STATE_MACHINE.CANCEL_STATE Then
            ' DefaultButton2 makes No the default button, so pressing Enter keeps the form open
            ' rather than stopping the transfer.
            myResult = MsgBox("Are you sure you want to stop" + vbNewLine +
                              "Sending the Serial Number Data to the Engine?",
                              MsgBoxStyle.YesNo + MsgBoxStyle.Question + MsgBoxStyle.DefaultButton2)

            ' Only an explicit No cancels the close. A Yes falls through to the shutdown below.
            If myResult = MsgBoxResult.No Then
                ' Keeps the form open, leaving the port as it is and the main window's choices
                ' disabled.
                e.Cancel = True
                Exit Sub
            End If
        End If

        ' The stop command is written only while the port is open, and before Close.
        If Me.m_EngineSerialPortAccess.m_comPort.IsOpen() Then
            ' WriteLine adds the port's NewLine value after the explicit carriage return, so the
            ' bytes sent are H9, then vbCr, then that NewLine.
            Me.m_EngineSerialPortAccess.m_comPort.WriteLine("H9" & vbCr)
            ' Closing after the write means the command is sent while the port is still open.
            ' Reversing the two calls would make the write fail on a closed port.
            Me.m_EngineSerialPortAccess.m_comPort.Close()
        End If

        'now exit
        mdiLoaderParent.EnableChoices(True)

    End Sub


End Class
