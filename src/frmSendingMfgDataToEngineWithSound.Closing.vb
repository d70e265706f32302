' Closing the form, by Cancel or otherwise, asks for confirmation unless the state is already the
' cancel state, then sends a final command to the engine port, closes it and re-enables the
' parent's choices.
Option Strict Off
Option Explicit On

Partial Public Class frmSendingMfgDataToEngineWithSound
    Inherits System.Windows.Forms.Form

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub frmSendingMfgDataToEngineWithSound_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If Not m_PresentState = STATE_MACHINE.CANCEL_STATE Then
            If (MsgBox("Are you sure you want to stop" & vbNewLine & "Sending the Serial Number Data to the Engine?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2) = MsgBoxResult.No) Then
                ' Answering No keeps the form open and skips the port shutdown below.
                e.Cancel = True
                Exit Sub
            End If
        End If
        ' The check keeps a port that is not open from being written to or closed.
        If m_EngineSerialPortAccess.m_comPort.IsOpen Then
            m_EngineSerialPortAccess.m_comPort.WriteLine("H9" & vbCr)
            m_EngineSerialPortAccess.m_comPort.Close()
        End If
        mdiLoaderParent.EnableChoices(True)
    End Sub
End Class
