Option Explicit On
Imports System.IO.Ports

''' <summary>
''' Talks to the TIU at 9600 baud, and through its remote jack to the remote, over m_comPort.
''' </summary>
Public Class class_TIURemoteEEDataSerialPort

    Private Const CMD_TIU_READY As String = "J"
    Private Const TIU_READY As String = "J okay"
    Private Const DOWNLOAD_REQUEST As String = "J download"

    Public m_comPort As New SerialPort

    Public Sub New()
        m_comPort.NewLine = vbCr
        m_comPort.ReadTimeout = 1000
    End Sub

    Public Sub CheckForTIUReady()
        Dim line As String
        m_comPort.DiscardInBuffer()
        m_comPort.Write(CMD_TIU_READY & vbCr)
        line = m_comPort.ReadLine()
        If line <> TIU_READY Then Throw New ApplicationException("Unexpected response to " & CMD_TIU_READY & ": " & line)
    End Sub

    ''' <summary>
    ''' Waits for the remote's download request, which the TIU passes on.
    ''' </summary>
    Public Sub CheckForDownloadResponse()
        Dim line As String = m_comPort.ReadLine()
        If line <> DOWNLOAD_REQUEST Then Throw New ApplicationException("Unexpected request from the remote: " & line)
    End Sub

    Public Sub SendNextDataBlock(ByVal index As Integer, ByVal records() As String)
        m_comPort.Write(records(index) & vbCr)
    End Sub

    ''' <summary>
    ''' Returns "A" when the remote took the record, "N" when its checksum was wrong.
    ''' </summary>
    Public Function WaitForAckNack() As Char
        Return ChrW(m_comPort.ReadChar())
    End Function

End Class
