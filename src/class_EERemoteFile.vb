Option Explicit On

Public Class class_EERemoteFile

    Public m_dataRecords() As String    'The records sent to the remote, the last one an end record

    ' Sub ConvertFile()
    '
    ' Reads the remote's EE data file, a binary image of the remote's EE memory, into one record
    ' per 16 bytes: the address, the data and a checksum as hex chars. The end record carries the
    ' address after the last byte and no data.
    Public Sub ConvertFile(ByVal FileName As String)
        Dim FBuf() As Byte = My.Computer.FileSystem.ReadAllBytes(FileName)
        Dim bytesPerRecord As Integer = frmSendingEEDataToRemote.DATA_SIZE \ 2
        Dim records As New List(Of String)

        If FBuf.Length = 0 OrElse FBuf.Length Mod bytesPerRecord <> 0 OrElse FBuf.Length >= 16 ^ frmSendingEEDataToRemote.ADDRESS_SIZE Then
            Throw New System.ApplicationException("File size incorrect")
        End If

        For address As Integer = 0 To FBuf.Length - 1 Step bytesPerRecord
            records.Add(MakeRecord(address, FBuf, bytesPerRecord))
        Next address
        records.Add(MakeRecord(FBuf.Length, FBuf, 0))
        m_dataRecords = records.ToArray
    End Sub

    ' The checksum is the sum of the address bytes and the data bytes, cut to CHECKSUM_SIZE hex chars.
    Private Function MakeRecord(ByVal address As Integer, ByVal FBuf() As Byte, ByVal count As Integer) As String
        Dim record As String = Hex(address).PadLeft(frmSendingEEDataToRemote.ADDRESS_SIZE, "0"c)
        Dim sum As Integer = (address >> 8) + (address And &HFF)
        For n As Integer = address To address + count - 1
            record &= FBuf(n).ToString("X2")
            sum += FBuf(n)
        Next n
        Return record & Hex(sum Mod CInt(16 ^ frmSendingEEDataToRemote.CHECKSUM_SIZE)).PadLeft(frmSendingEEDataToRemote.CHECKSUM_SIZE, "0"c)
    End Function

End Class
