''' <summary>
''' Writes byte arrays to temp files, runs them through class_MELMEZASoundFile.ConvertFile and
''' checks what it derives: engine type and trolley from single header bits, two hex chars per byte,
''' and the memory size. A file of &amp;H8000 bytes is long enough for the header, and one byte less
''' is refused.
''' </summary>
Public Class SoundFileTests

    Private Shared Function Convert(ByVal data() As Byte) As class_MELMEZASoundFile
        Dim fileName As String = Path.GetTempFileName()
        Dim soundFile As New class_MELMEZASoundFile
        File.WriteAllBytes(fileName, data)
        soundFile.ConvertFile(fileName)
        Return soundFile
    End Function

    <Theory>
    <InlineData(&H191F, &H4, "HO", False)>
    <InlineData(&H22, &H20, "3V", False)>
    <InlineData(&H22, &H4, "5V", True)>
    Public Sub ReadsTheEngineTypeAndTrolleyFromTheHeader(ByVal address As Integer, ByVal bits As Byte, ByVal engineType As String, ByVal trolley As Boolean)
        Dim data(&H7FFF) As Byte
        data(address) = bits
        Dim soundFile As class_MELMEZASoundFile = Convert(data)
        Assert.Equal(engineType, soundFile.m_fileEngineType)
        Assert.Equal(trolley, soundFile.m_fileTrolley)
    End Sub

    <Fact>
    Public Sub TurnsEachByteIntoTwoHexCharsAndTellsTheMemorySize()
        Dim data(&HFFFFF) As Byte
        data(0) = &H3C
        data(1) = &HA5
        Dim soundFile As class_MELMEZASoundFile = Convert(data)
        Assert.Equal("3CA500", System.Text.Encoding.ASCII.GetString(soundFile.m_dataCharSet, 0, 6))
        Assert.Equal("1 MB", soundFile.m_fileMemorySize)
        ' &H1FFFFE = 2 × &HFFFFF, the first char of the last byte.
        Assert.Equal(&H1FFFFE, soundFile.m_maxCharAddress)

        ' A single byte past 1 MB already counts as 2 MB.
        ReDim Preserve data(&H100000)
        Assert.Equal("2 MB", Convert(data).m_fileMemorySize)
    End Sub

    <Fact>
    Public Sub AFileShorterThanTheHeaderIsRefused()
        Dim data(&H7FFE) As Byte
        Assert.Throws(Of ApplicationException)(Sub() Convert(data))
    End Sub

End Class
