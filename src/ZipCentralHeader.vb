Friend Class ZipCentralHeader
    Public CompressSize As UInteger ' 4 byte
    Public OriginalSize As UInteger ' 4 byte
    Public LocalHeaderOffset As UInteger ' 4 byte

    ''' <summary>
    '''   Reads one central directory file header and leaves the reader just behind it.
    ''' </summary>
    Public Shared Function ReadHeader(br As IO.BinaryReader) As ZipCentralHeader
        Dim r As New ZipCentralHeader
        If br.ReadUInt32 = &H2014B50 Then
            br.ReadBytes(16) ' Version Made by, Version To Extract, Flag, CompressMethod, Zeit Datum, Hash
            r.CompressSize = br.ReadUInt32
            r.OriginalSize = br.ReadUInt32
            Dim FileNameLen As Integer = br.ReadUInt16
            Dim ExtraFeldLen As Integer = br.ReadUInt16
            Dim CommentLen As Integer = br.ReadUInt16
            br.ReadBytes(8) ' Disknumber, InternalFileAttributes, ExternalFileAttributes
            r.LocalHeaderOffset = br.ReadUInt32
            br.ReadBytes(FileNameLen + ExtraFeldLen + CommentLen)
        Else
            Throw New Exception("Cant read this Zip.")
        End If
        Return r
    End Function
End Class
