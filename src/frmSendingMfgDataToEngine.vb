Partial Public Class frmSendingMfgDataToEngine
    Inherits System.Windows.Forms.Form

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

    Private m_PresentState As STATE_MACHINE
    Private m_EngineSerialPortAccess As class_EngineSerialPort
    Private r As Integer


    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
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

        If Me.m_PresentState <> STATE_MACHINE.CANCEL_STATE Then
            myResult = MsgBox("Are you sure you want to stop" + vbNewLine +
                              "Sending the Serial Number Data to the Engine?",
                              MsgBoxStyle.YesNo + MsgBoxStyle.Question + MsgBoxStyle.DefaultButton2)

            If myResult = MsgBoxResult.No Then
                ' Keeps the form open, leaving the port as it is and the main window's choices
                ' disabled.
                e.Cancel = True
                Exit Sub
            End If
        End If

        ' The stop command is written only while the port is open, and before Close.
        If Me.m_EngineSerialPortAccess.m_comPort.IsOpen() Then
            Me.m_EngineSerialPortAccess.m_comPort.WriteLine("H9" & vbCr)
            Me.m_EngineSerialPortAccess.m_comPort.Close()
        End If

        'now exit
        mdiLoaderParent.EnableChoices(True)

    End Sub


End Class
