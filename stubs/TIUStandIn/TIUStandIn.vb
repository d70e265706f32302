' STAND-IN: this program stands in for the TIU (train interface unit), the engine on its track and
' the remote on its remote jack, a device these machines lack. It speaks the loader's line protocol
' on its standard input and output; stubs/tiu-standin.sh joins it to a pseudo-terminal with socat.
' Its options come from the command line, the engine memory, the HO parameters and the remote's EE
' memory are kept as files in --dir, and every reply is computed from that state.
Module TIUStandIn

    Private Const PASSWORD As String = "LOADER"
    Private Const PARAMETER_AREA_START As Integer = &H4000    'The parameter sectors: bytes &H4000 to &H7FFF
    Private Const PARAMETER_AREA_SIZE As Integer = &H4000
    Private Const RECORD_DATA_SIZE As Integer = 16

    Private m_input As Stream
    Private m_output As Stream
    Private m_dir As String = "."
    Private m_engineType As String = "3V"
    Private m_memorySizeMB As Integer = 1
    Private m_engines As New List(Of String) From {"5"}
    Private m_quality As Integer = 100
    Private m_locked As Boolean = False
    Private m_longAddress As Boolean = True
    Private m_remoteAttached As Boolean = False

    Private m_memory() As Byte
    Private m_sectorStarts As New List(Of Integer)
    Private m_hoParameters() As Byte
    Private m_parameterDefaults(PARAMETER_AREA_SIZE - 1) As Byte
    Private m_remoteMemory() As Byte
    Private m_workingEngine As String = Nothing
    Private m_fastProgramming As Boolean = False
    Private m_downloading As Boolean = False

    Function Main(ByVal args() As String) As Integer
        Dim line As String
        Dim reply As String

        For n As Integer = 0 To args.Length - 1
            Select Case args(n)
                Case "--type" : n += 1 : m_engineType = args(n)
                Case "--memory" : n += 1 : m_memorySizeMB = CInt(args(n))
                Case "--engines" : n += 1 : m_engines = args(n).Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries).ToList
                Case "--quality" : n += 1 : m_quality = CInt(args(n))
                Case "--locked" : m_locked = True
                Case "--no-long-address" : m_longAddress = False
                Case "--remote" : m_remoteAttached = True
                Case "--dir" : n += 1 : m_dir = args(n)
                Case ""
                Case Else
                    Console.Error.WriteLine("usage: TIUStandIn [--type HO|3V|5V] [--memory 1|2] [--engines 5,12|none] [--quality 0-100] [--locked] [--no-long-address] [--remote] [--dir DIR]")
                    Return 2
            End Select
        Next n
        m_engines.Remove("none")

        'Sector starts: 1 MB &H0, &H4000, &H6000, &H8000; 2 MB &H0, &H2000 ... &H8000; then every &H10000
        m_sectorStarts.Add(0)
        If m_memorySizeMB = 2 Then m_sectorStarts.Add(&H2000)
        m_sectorStarts.AddRange({&H4000, &H6000, &H8000})
        For start As Integer = &H10000 To m_memorySizeMB * &H100000 - 1 Step &H10000
            m_sectorStarts.Add(start)
        Next start
        m_memory = LoadFile("engine.bin", m_memorySizeMB * &H100000)
        m_hoParameters = LoadFile("ho-parameters.bin", 256)
        m_remoteMemory = LoadFile("remote-ee.bin", &H10000)
        Array.Copy(m_memory, PARAMETER_AREA_START, m_parameterDefaults, 0, PARAMETER_AREA_SIZE)

        m_input = New BufferedStream(Console.OpenStandardInput())
        m_output = Console.OpenStandardOutput()
        Console.Error.WriteLine("TIU: ready")
        line = ReadLine()
        Do While line IsNot Nothing
            If line <> "" AndAlso m_downloading Then
                TakeRecord(line)
            ElseIf line <> "" Then
                Try
                    reply = Answer(line)
                Catch ex As Exception
                    reply = line & " error"
                End Try
                Console.Error.WriteLine("TIU: " & line & " -> " & If(reply Is Nothing, "", Left(reply, 60)))
                If reply IsNot Nothing Then Send(reply & vbCr)
            End If
            line = ReadLine()
        Loop
        Return 0
    End Function

    ' The file's contents when it has the size, else erased memory (all &HFF).
    Private Function LoadFile(ByVal name As String, ByVal size As Integer) As Byte()
        Dim data(size - 1) As Byte
        If File.Exists(FilePath(name)) AndAlso New FileInfo(FilePath(name)).Length = size Then Return File.ReadAllBytes(FilePath(name))
        For n As Integer = 0 To size - 1
            data(n) = &HFF
        Next n
        Return data
    End Function

    Private Function FilePath(ByVal name As String) As String
        Return Path.Combine(m_dir, name)
    End Function

    ' A line ends with CR; LF is ignored. Nothing at the end of the input.
    Private Function ReadLine() As String
        Dim text As New System.Text.StringBuilder
        Dim b As Integer = m_input.ReadByte()
        Do While b <> 13
            If b = -1 Then Return Nothing
            If b <> 10 Then text.Append(ChrW(b))
            b = m_input.ReadByte()
        Loop
        Return text.ToString
    End Function

    Private Sub Send(ByVal text As String)
        Dim data() As Byte = System.Text.Encoding.ASCII.GetBytes(text)
        m_output.Write(data, 0, data.Length)
        m_output.Flush()
    End Sub

    ' The TIU's answer to a command: the command, then its response. Nothing for no answer.
    Private Function Answer(ByVal command As String) As String
        Dim okay As String = command & " okay"

        Select Case command
            Case "H9"
                Return Nothing
            Case "Y1"
                Return command & If(m_locked, " locked", " okay")
            Case "J"
                'An attached remote asks for its download as soon as the TIU is ready
                m_downloading = m_remoteAttached
                Return okay & If(m_remoteAttached, vbCr & "J download", "")
        End Select
        If command.StartsWith("P") Then
            If command.Substring(1) <> PASSWORD Then Return command & " refused"
            m_locked = False
            Return okay
        End If
        If m_locked Then Return command & " locked"

        Select Case command
            Case "X0", "X1", "Ux"
                Return okay
            Case "E"
                Return okay & " " & String.Join(" ", m_engines)
            Case "W"
                Return okay & If(m_longAddress, " 1", " 0")
        End Select
        If command.StartsWith("y") Then
            If Not m_engines.Contains(command.Substring(1)) Then Return command & " no engine"
            m_workingEngine = command.Substring(1)
            Return okay
        End If
        If m_workingEngine Is Nothing Then Return command & " no engine"
        Return EngineAnswer(command)
    End Function

    ' The answer of the working engine.
    Private Function EngineAnswer(ByVal command As String) As String
        Dim okay As String = command & " okay"
        Dim value As String = command.Substring(1)
        Dim sector As Integer
        Dim sum As Long = 0

        Select Case command.Chars(0)
            Case "s"c, "v"c, "a"c, "b"c, "d"c, "M"c
                Return okay
            Case "Q"c
                Return okay & " " & m_quality.ToString
            Case "T"c
                Return okay & " " & m_engineType
            Case "Z"c
                Return okay & " " & m_memorySizeMB.ToString & " MB"
            Case "L"c
                If value <> "f" AndAlso value <> "c" Then Return command & " error"
                m_fastProgramming = (value = "f")
                'What stands in the parameter sectors when programming ends is what a factory reset restores
                If value = "c" Then Array.Copy(m_memory, PARAMETER_AREA_START, m_parameterDefaults, 0, PARAMETER_AREA_SIZE)
                Return okay
            Case "F"c
                Array.Copy(m_parameterDefaults, 0, m_memory, PARAMETER_AREA_START, PARAMETER_AREA_SIZE)
                File.WriteAllText(FilePath("engine-mode.txt"), If(value = "1", "trolley", "loco"))
                File.WriteAllBytes(FilePath("engine.bin"), m_memory)
                Return okay
            Case "R"c
                Dim address As Integer = Convert.ToInt32(value.Substring(0, 6), 16)
                Dim count As Integer = Convert.ToInt32(value.Substring(6, 4), 16)
                If address + count > m_memory.Length Then Return command & " error"
                Return okay & " " & BitConverter.ToString(m_memory, address, count).Replace("-", "")
            Case "K"c
                sector = CInt(value)
                For n As Integer = m_sectorStarts(sector) To SectorEnd(sector) - 1
                    m_memory(n) = &HFF
                Next n
                File.WriteAllBytes(FilePath("engine.bin"), m_memory)
                Return okay
            Case "C"c
                sector = CInt(value)
                For n As Integer = m_sectorStarts(sector) To SectorEnd(sector) - 1
                    sum += m_memory(n)
                Next n
                Return okay & " " & (sum And &HFFFFFFFFL).ToString("X8")
            Case "S"c
                sector = CInt(value)
                If Not m_fastProgramming Then Return command & " refused"
                Send(okay & vbCr)
                Return WriteSector(command, sector)
            Case "p"c
                If m_engineType <> "HO" Then Return command & " refused"
                m_hoParameters(Convert.ToInt32(value.Substring(0, 2), 16)) = Convert.ToByte(value.Substring(2, 2), 16)
                File.WriteAllBytes(FilePath("ho-parameters.bin"), m_hoParameters)
                Return okay
        End Select
        Return command & " error"
    End Function

    Private Function SectorEnd(ByVal sector As Integer) As Integer
        Return If(sector + 1 < m_sectorStarts.Count, m_sectorStarts(sector + 1), m_memory.Length)
    End Function

    ' Takes the sector's bytes as hex chars, two a byte, and programs them.
    Private Function WriteSector(ByVal command As String, ByVal sector As Integer) As String
        Dim start As Integer = m_sectorStarts(sector)
        Dim chars((SectorEnd(sector) - start) * 2 - 1) As Byte
        Dim count As Integer = 0
        Do While count < chars.Length
            Dim n As Integer = m_input.Read(chars, count, chars.Length - count)
            If n = 0 Then Return Nothing
            count += n
        Loop
        For n As Integer = 0 To chars.Length \ 2 - 1
            'Programming flash only clears bits, so a sector that was not erased reads wrong
            m_memory(start + n) = m_memory(start + n) And Convert.ToByte(System.Text.Encoding.ASCII.GetString(chars, n * 2, 2), 16)
        Next n
        File.WriteAllBytes(FilePath("engine.bin"), m_memory)
        Return command & " done"
    End Function

    ' A record of the remote's EE data: address, data and checksum in hex chars; one without data
    ' ends the download, and the remote's memory up to its address is saved.
    Private Sub TakeRecord(ByVal record As String)
        Dim data(RECORD_DATA_SIZE - 1) As Byte
        Dim address As Integer
        Dim sum As Integer
        Try
            address = Convert.ToInt32(record.Substring(0, 4), 16)
            If record.Length = 5 Then
                m_downloading = False
                File.WriteAllBytes(FilePath("remote-ee.bin"), m_remoteMemory.Take(address).ToArray)
                Console.Error.WriteLine("TIU: remote EE data saved, " & address.ToString & " bytes")
                Return
            End If
            sum = (address >> 8) + (address And &HFF)
            For n As Integer = 0 To RECORD_DATA_SIZE - 1
                data(n) = Convert.ToByte(record.Substring(4 + n * 2, 2), 16)
                sum += data(n)
            Next n
            If record.Length <> 5 + RECORD_DATA_SIZE * 2 OrElse (sum And &HF) <> Convert.ToInt32(record.Substring(4 + RECORD_DATA_SIZE * 2), 16) Then
                Send("N")
                Return
            End If
        Catch ex As Exception
            Send("N")
            Return
        End Try
        Array.Copy(data, 0, m_remoteMemory, address, RECORD_DATA_SIZE)
        Send("A")
    End Sub

End Module
