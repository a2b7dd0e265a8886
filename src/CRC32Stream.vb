''' <summary>
'''   Writes through to a stream and keeps the zip CRC-32 (polynomial 0xEDB88320) of all bytes written.
''' </summary>
Friend Class CRC32Stream
    Private Shared ReadOnly Table As UInteger() = CreateTable()
    Private ReadOnly BaseStream As IO.Stream
    Private Crc As UInteger = &HFFFFFFFFUI

    Public Sub New(stream As IO.Stream)
        BaseStream = stream
    End Sub

    Private Shared Function CreateTable() As UInteger()
        Dim t(255) As UInteger
        For n As UInteger = 0 To 255
            Dim c As UInteger = n
            For k As Integer = 1 To 8
                c = If((c And 1UI) <> 0, &HEDB88320UI Xor (c >> 1), c >> 1)
            Next
            t(n) = c
        Next
        Return t
    End Function

    Public Sub Write(buffer() As Byte, offset As Integer, count As Integer)
        BaseStream.Write(buffer, offset, count)
        For i As Integer = offset To offset + count - 1
            Crc = Table(CInt((Crc Xor buffer(i)) And &HFFUI)) Xor (Crc >> 8)
        Next
    End Sub

    ''' <summary>
    '''   The CRC-32 as the 4 bytes of the zip headers, least significant byte first.
    ''' </summary>
    Public Function getHash() As Byte()
        Dim h As UInteger = Not Crc
        Return New Byte() {CByte(h And &HFFUI), CByte((h >> 8) And &HFFUI), CByte((h >> 16) And &HFFUI), CByte(h >> 24)}
    End Function
End Class
