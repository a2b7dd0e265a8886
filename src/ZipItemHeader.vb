Imports System.IO
Friend Class ZipItemHeader
    ''' <summary>
    ''' Local file header signature; ReadHeader throws when the first four bytes differ.
    ''' </summary>
    Public Const Sign As UInteger = &H4034B50
    Public Version As UInt16 '2 Byte
    Public Flag As UInt16 ' 2 Byte
    Public CompressMethod As CompressMethod ' 2 Byte
    Public DateTime() As Byte ' 4 Byte
    Public Hash() As Byte ' 4 byte
    Public CompressSize As UInteger ' 4 byte
    Public OriginalSize As UInteger ' 4 byte
    Public FileNameLen As UInt16 ' 2 byte
    Public ExtraFeldLen As UInt16 ' 2 byte
    Public FileName As String
    Public ExtraData() As Byte ' Extradata
    ''' <summary>
    ''' Absolute stream position where this entry's data starts, right after the name and extra
    ''' field; Export seeks here.
    ''' </summary>
    Public ZipOffset As Long

    ''' <summary>
    ''' Reads the 30-byte fixed part in order, then the name and extra field, leaving the stream at
    ''' the entry data.
    ''' </summary>
    Public Shared Function ReadHeader(br As BinaryReader) As ZipItemHeader
        Dim r As New ZipItemHeader
        With br
            If br.ReadUInt32 = Sign Then
                r.Version = br.ReadUInt16
                r.Flag = br.ReadUInt16
                r.CompressMethod = CType(br.ReadUInt16, CompressMethod)
                r.DateTime = br.ReadBytes(4)
                r.Hash = br.ReadBytes(4)
                r.CompressSize = br.ReadUInt32
                r.OriginalSize = br.ReadUInt32
                r.FileNameLen = br.ReadUInt16
                r.ExtraFeldLen = br.ReadUInt16
                ' Names are decoded as UTF-8 only when flag bit 0x800 is set.
                r.FileName = ZipTextEncoding.DecodeText(br.ReadBytes(r.FileNameLen), ((r.Flag And &H800) > 0))
                If r.ExtraFeldLen > 0 Then
                    r.ExtraData = br.ReadBytes(r.ExtraFeldLen)
                End If
                r.ZipOffset = br.BaseStream.Position
            Else
                Throw New Exception("Cant read this Zip.")
            End If
        End With

        Return r
    End Function
End Class
