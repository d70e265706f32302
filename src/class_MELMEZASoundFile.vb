Option Explicit On
Imports System.IO

Public Class class_MELMEZASoundFile

    'Variables and properties of the class
    Public m_fileEngineType As String   'Can be: "HO", "3V" or "5V"
    Public m_fileTrolley As Boolean     'True if a trolley sound is contained in the file
    Public m_startCharAddress As Integer = 0                    'Start address in CharSet
    Public m_maxCharAddress As Integer = &H3FFFFF               'Maximun address in CharSet
    ''' <summary>
    ''' Sized once from the initial value, so it holds &amp;H400000 characters, two per byte for a
    ''' file of up to 2 MB. Later changes to m_maxCharAddress do not resize it.
    ''' </summary>
    Public m_dataCharSet(m_maxCharAddress) As Byte              'The array where the data is stored
    Public m_fileMemorySize As String = Nothing                 'Can be 1MB or 2MB

    ' CONSTRUCTOR.
    '
    ' Initializes the variables to work with files.
    Public Sub New()
        Dim n As Integer

        m_startCharAddress = 0

        'Initialize CharSet with "F"
        'This doesn't seem to be necessary but I put it just in case
        For n = 0 To m_dataCharSet.Length - 1
            ' Positions never written read as "FF". ConvertFile does not refill the buffer, so a
            ' shorter second file leaves the earlier file's characters after its end.
            m_dataCharSet(n) = 70   'This is the character "F"
        Next n

    End Sub

    ' Sub ConvertFile()
    '
    ' Converts the binary file into a char set with ascii numbers
    ' Each byte in the file is converted into two bytes.
    Public Sub ConvertFile(ByVal FileName As String)
        Dim FBuf() As Byte                           'Buffer for the file data, every byte in the file is converted into two bytes.
        Dim n As Integer
        Dim i As Integer
        Dim nibble As Byte

        FBuf = My.Computer.FileSystem.ReadAllBytes(FileName)

        ' The header bytes read at &H191F and &H22 lie below this minimum, so those reads stay in
        ' range. Above 2 MB the characters would not fit m_dataCharSet.
        If FBuf.Length < &H8000 Or FBuf.Length > &H200000 Then
            Throw New System.ApplicationException("File size incorrect")
        End If

        'Get Engine Type:5V/3V/HO
        If (FBuf(&H191F) And &H4) Then
            m_fileEngineType = "HO"
        ElseIf (FBuf(&H22) And &H20) Then
            m_fileEngineType = "3V"
        Else
            m_fileEngineType = "5V"
        End If

        'Get trolley
        m_fileTrolley = (FBuf(&H22) And &H4)

        'Loop to read every byte of the file.
        Dim nn As Integer = 0
        n = 0
        ' Byte &H3C becomes "3C" (51, 67). Values 10 to 15 map to uppercase "A" to "F" through
        ' +55.
        For i = 0 To FBuf.Length() - 1

            '1) Update nibble with the MSB of the byte from file

            nibble = (FBuf(i) And &HF0) >> 4

            'Convert MSB to its ascii value and save the first character from the byte
            'of the universal file in the proper location on the Char Set.
            m_dataCharSet(nn) = IIf(nibble >= 10, nibble + 55, nibble + 48)
            nn = nn + 1

            '2) Update nibble with the LSB of the byte from file

            nibble = FBuf(i) And &HF

            'Convert LSB to its ascii value and save the second character from the byte
            'of the universal file in the proper location on the Char Set.
            m_dataCharSet(nn) = IIf(nibble >= 10, nibble + 55, nibble + 48)
            nn = nn + 1

        Next i

        ' A file of exactly &H100000 bytes counts as 1 MB.
        If FBuf.Length() > &H100000 Then
            m_maxCharAddress = &H3FFFFE
            m_fileMemorySize = "2 MB"
        Else
            m_maxCharAddress = &H1FFFFE
            m_fileMemorySize = "1 MB"
        End If

    End Sub

End Class
