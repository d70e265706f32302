Option Explicit On
Imports System.IO.Ports

''' <summary>
''' Talks to the TIU, and through it to the engine on the track, over m_comPort. A command goes
''' out with a CR; the TIU echoes the command, appends its answer and ends the line with a CR.
''' </summary>
Public Class class_EngineSerialPort

    'Commands of the TIU that only this class sends, and the answers it looks for
    Private Const CMD_TIU_CHECK As String = "Y1"
    Private Const CMD_UNLOCK As String = "P"
    Private Const CMD_ENGINES As String = "E"
    Private Const CMD_SCS_MODE As String = "M1"
    Private Const CMD_QUALITY As String = "Q"
    Private Const CMD_ENGINE_TYPE As String = "T"
    Private Const CMD_LONG_ADDRESS As String = "W"
    Private Const CMD_MEMORY_SIZE As String = "Z"
    Private Const CMD_READ As String = "R"
    Private Const CMD_ERASE As String = "K"
    Private Const CMD_CHECKSUM As String = "C"
    Private Const CMD_WRITE_SECTOR As String = "S"
    Private Const CMD_HO_PARAMETER As String = "p"
    Private Const OKAY As String = " okay"
    Private Const LOCKED As String = " locked"
    Private Const WRITE_DONE As String = " done"
    Private Const TIU_PASSWORD As String = "LOADER"

    'Byte addresses and sizes of the engine's own data in sector 0
    Private Const MFG_DATA_ADDRESS As Integer = &H1DD2
    Private Const MFG_DATA_SIZE As Integer = &H106
    Private Const ODOMETER_ADDRESS As Integer = &H1F00
    Private Const CHRONO_ADDRESS As Integer = &H1F10
    Private Const TIMER_DATA_SIZE As Integer = 8
    Private Const LOADER_DATA_ADDRESS As Integer = &H1F20
    Private Const LOADER_DATA_SIZE As Integer = 16
    Private Const CHECKSUM_ADDRESS As Integer = &H1F30
    Private Const CHECKSUM_SIZE As Integer = 4

    Public m_comPort As New SerialPort
    Public m_byteCharArray(&H3FFFFF) As Byte        'The engine memory, two hex chars a byte
    Public m_engineType As String                   'Can be: "HO", "3V" or "5V"
    Public m_engineMemorySize As String             'Can be: "1 MB" or "2 MB"
    Public m_maxCharAddress As Integer              'Last char index of the engine memory
    Public m_TIUSupportsLongAddress As Boolean

    'Byte address of the start of each sector; the counts are the last sector index
    Public m_sectorArray1MB() As String = {"0", "4000", "6000", "8000", "10000", "20000", "30000", "40000", "50000", "60000", "70000", "80000", "90000", "A0000", "B0000", "C0000", "D0000", "E0000", "F0000"}
    Public m_sectorArray2MB() As String = {"0", "2000", "4000", "6000", "8000", "10000", "20000", "30000", "40000", "50000", "60000", "70000", "80000", "90000", "A0000", "B0000", "C0000", "D0000", "E0000", "F0000", "100000", "110000", "120000", "130000", "140000", "150000", "160000", "170000", "180000", "190000", "1A0000", "1B0000", "1C0000", "1D0000", "1E0000", "1F0000"}
    Public m_numOfSectorsIn1MB As Integer = 18
    Public m_numOfSectorsIn2MB As Integer = 35

    Private m_writeCommand As String

    Public Sub New()
        m_comPort.NewLine = vbCr
        m_comPort.ReadTimeout = 500
        For n As Integer = 0 To m_byteCharArray.Length - 1
            m_byteCharArray(n) = 70   'This is the character "F"
        Next n
    End Sub

    ''' <summary>
    ''' Sends the command and throws unless the TIU answers with the command followed by response.
    ''' </summary>
    Public Sub SendAndResponseLine(ByVal command As String, ByVal response As String)
        Dim line As String = SendCommand(command)
        If line <> command & response Then
            Throw New ApplicationException("Unexpected response to " & command & ": " & line)
        End If
    End Sub

    Private Function SendCommand(ByVal command As String) As String
        m_comPort.DiscardInBuffer()
        m_comPort.Write(command & vbCr)
        Return m_comPort.ReadLine()
    End Function

    ' Sends a query and returns what the TIU answers after the echo and " okay".
    Private Function Query(ByVal command As String) As String
        Dim line As String = SendCommand(command)
        If Not line.StartsWith(command & OKAY) Then
            Throw New ApplicationException("Unexpected response to " & command & ": " & line)
        End If
        Return line.Substring(command.Length + OKAY.Length).Trim
    End Function

    Public Function CheckForY1EchoAndResponse() As String
        Dim line As String = SendCommand(CMD_TIU_CHECK)
        If line = CMD_TIU_CHECK & OKAY Then
            Return "Success"
        ElseIf line = CMD_TIU_CHECK & LOCKED Then
            Return "Need Password"
        End If
        Return line
    End Function

    Public Sub UnlockTIUWithPassword()
        SendAndResponseLine(CMD_UNLOCK & TIU_PASSWORD, OKAY)
    End Sub

    ''' <summary>
    ''' Returns how many engines answer on the track and sets address to the first of them.
    ''' </summary>
    Public Function CheckForExistingEngines(ByRef address As String) As Integer
        Dim engines() As String = Query(CMD_ENGINES).Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        If engines.Length > 0 Then address = engines(0)
        Return engines.Length
    End Function

    Public Sub SetSCSMode()
        SendAndResponseLine(CMD_SCS_MODE, OKAY)
    End Sub

    Public Function CheckQuality() As Integer
        Return CInt(Query(CMD_QUALITY))
    End Function

    Public Sub GetEngineType()
        m_engineType = Query(CMD_ENGINE_TYPE)
    End Sub

    Public Sub TIULongAddressSupport()
        m_TIUSupportsLongAddress = (Query(CMD_LONG_ADDRESS) = "1")
    End Sub

    Public Sub EngineMemorySize()
        m_engineMemorySize = Query(CMD_MEMORY_SIZE)
        If m_engineMemorySize = "1 MB" Then
            m_maxCharAddress = &H1FFFFF
        ElseIf m_engineMemorySize = "2 MB" Then
            m_maxCharAddress = &H3FFFFF
        Else
            Throw New ApplicationException("Unknown engine memory size: " & m_engineMemorySize)
        End If
    End Sub

    Public Sub ReadDataBlock(ByVal byteAddress As Integer, ByVal byteCount As Integer)
        ReadInto(m_byteCharArray, byteAddress, byteCount)
    End Sub

    ' Reads byteCount bytes of engine memory into chars at char 2 * byteAddress.
    Private Sub ReadInto(ByVal chars() As Byte, ByVal byteAddress As Integer, ByVal byteCount As Integer)
        Dim data As String = Query(CMD_READ & Hex(byteAddress).PadLeft(6, "0"c) & Hex(byteCount).PadLeft(4, "0"c))
        If data.Length <> byteCount * 2 Then
            Throw New ApplicationException("Read of " & byteCount.ToString & " bytes at " & Hex(byteAddress) & " returned " & data.Length.ToString & " chars")
        End If
        System.Text.Encoding.ASCII.GetBytes(data, 0, data.Length, chars, byteAddress * 2)
    End Sub

    Private Function SectorStart(ByVal sector As Integer) As Integer
        Return Convert.ToInt32(IIf(m_engineMemorySize = "1 MB", m_sectorArray1MB, m_sectorArray2MB)(sector), 16)
    End Function

    Private Function SectorLength(ByVal sector As Integer) As Integer
        Dim lastSector As Integer = IIf(m_engineMemorySize = "1 MB", m_numOfSectorsIn1MB, m_numOfSectorsIn2MB)
        If sector = lastSector Then Return (m_maxCharAddress + 1) \ 2 - SectorStart(sector)
        Return SectorStart(sector + 1) - SectorStart(sector)
    End Function

    ' Sum of the bytes that charCount hex chars from charStart stand for.
    Private Function SumOfBytes(ByVal chars() As Byte, ByVal charStart As Integer, ByVal charCount As Integer) As Long
        Dim sum As Long = 0
        For n As Integer = charStart To charStart + charCount - 2 Step 2
            sum += Convert.ToInt32(ChrW(chars(n)) & ChrW(chars(n + 1)), 16)
        Next n
        Return sum
    End Function

    ' The checksum as the TIU gives it: the low 32 bits of the sum, as 8 hex chars.
    Private Function FormatChecksum(ByVal sum As Long) As String
        Return (sum And &HFFFFFFFFL).ToString("X8")
    End Function

    Public Sub EraseAndVerifySector(ByVal sector As Integer)
        SendAndResponseLine(CMD_ERASE & sector.ToString("00"), OKAY)
        'An erased byte reads &HFF
        If Query(CMD_CHECKSUM & sector.ToString("00")) <> FormatChecksum(255L * SectorLength(sector)) Then
            Throw New ApplicationException("Sector " & sector.ToString & " is not blank after the erase")
        End If
    End Sub

    ''' <summary>
    ''' Sets charAddress and maxCount to the sector's first char and length in chars. A sector
    ''' that holds only "F" is skipped; otherwise the engine is told to take the sector's chars.
    ''' </summary>
    Public Function SendWriteSectorCommand(ByVal sector As Integer, ByVal chars() As Byte, ByRef charAddress As Integer, ByRef maxCount As Integer) As String
        Dim n As Integer
        charAddress = SectorStart(sector) * 2
        maxCount = SectorLength(sector) * 2
        n = charAddress
        Do While n < charAddress + maxCount AndAlso chars(n) = 70
            n += 1
        Loop
        If n = charAddress + maxCount Then Return "Skipped"
        m_writeCommand = CMD_WRITE_SECTOR & sector.ToString("00")
        SendAndResponseLine(m_writeCommand, OKAY)
        Return "Success"
    End Function

    Public Sub CheckWriteSectorResponse()
        Dim line As String = m_comPort.ReadLine()
        If line <> m_writeCommand & WRITE_DONE Then
            Throw New ApplicationException("Unexpected response to " & m_writeCommand & ": " & line)
        End If
    End Sub

    Public Sub VerifyWriteSector(ByVal sector As Integer, ByVal chars() As Byte)
        Dim expected As String = FormatChecksum(SumOfBytes(chars, SectorStart(sector) * 2, SectorLength(sector) * 2))
        Dim actual As String = Query(CMD_CHECKSUM & sector.ToString("00"))
        If actual <> expected Then
            Throw New ApplicationException("Sector " & sector.ToString & " checksum is " & actual & ", expected " & expected)
        End If
    End Sub

    Public Sub TransferMfgData(ByVal chars() As Byte)
        ReadInto(chars, MFG_DATA_ADDRESS, MFG_DATA_SIZE)
    End Sub

    Public Sub TransferOdometerData(ByVal chars() As Byte)
        ReadInto(chars, ODOMETER_ADDRESS, TIMER_DATA_SIZE)
    End Sub

    Public Sub TransferChronoData(ByVal chars() As Byte)
        ReadInto(chars, CHRONO_ADDRESS, TIMER_DATA_SIZE)
    End Sub

    ' Writes text into chars from byte address on, each character as two hex chars.
    Private Sub PutText(ByVal chars() As Byte, ByVal byteAddress As Integer, ByVal text As String)
        For n As Integer = 0 To text.Length - 1
            System.Text.Encoding.ASCII.GetBytes(Hex(AscW(text.Chars(n))).PadLeft(2, "0"c), 0, 2, chars, (byteAddress + n) * 2)
        Next n
    End Sub

    ''' <summary>
    ''' Puts the dealer number and today's date (yymmdd) into the image's loader data.
    ''' </summary>
    Public Sub InsertLoaderData(ByVal chars() As Byte)
        PutText(chars, LOADER_DATA_ADDRESS, (My.Settings.DealerNumber.PadLeft(6, " "c) & Now.ToString("yyMMdd")).PadRight(LOADER_DATA_SIZE, " "c).Substring(0, LOADER_DATA_SIZE))
    End Sub

    ''' <summary>
    ''' Stores the checksum of the whole image, its own field left out, in the image.
    ''' </summary>
    Public Sub CalculateChecksumData(ByVal chars() As Byte)
        Dim afterField As Integer = (CHECKSUM_ADDRESS + CHECKSUM_SIZE) * 2
        Dim sum As Long = SumOfBytes(chars, 0, CHECKSUM_ADDRESS * 2) + SumOfBytes(chars, afterField, m_maxCharAddress + 1 - afterField)
        System.Text.Encoding.ASCII.GetBytes(FormatChecksum(sum), 0, CHECKSUM_SIZE * 2, chars, CHECKSUM_ADDRESS * 2)
    End Sub

    Public Sub WriteHOEngineEEParameters(ByVal parameterSet As Integer, ByVal parameterData As String)
        SendAndResponseLine(CMD_HO_PARAMETER & Hex(parameterSet).PadLeft(2, "0"c) & parameterData, OKAY)
    End Sub

End Class
