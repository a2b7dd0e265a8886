Imports System.IO
Imports System.IO.Compression
Friend Class ZipItem
    Implements IDisposable

    Public Enum CompressionMethod As UInt16
        None = 0
        Deflate = 8
        Auto = 1000
    End Enum
    ''' <summary>
    ''' CRC written into both headers; the deflate path of WriteFileData replaces this initial zero
    ''' with crs.getHash.
    ''' </summary>
    Private CRCHash() As Byte = {0, 0, 0, 0}
    Public FileName As String ' Datei Name
#Region "Stream"
    Private FilePath As String
    ''' <summary>
    ''' Every item is written with Deflate, since nothing else assigns this field.
    ''' </summary>
    Private Compression As CompressionMethod = ZipItem.CompressionMethod.Deflate
    ''' <summary>
    ''' Source file for items being written; for items from FromStream it is the archive's own
    ''' stream, shared by all loaded items.
    ''' </summary>
    Private DataStream As FileStream
    ''' <summary>
    ''' Compressed byte count, set by WriteFileData and read by CentralFileHeader, so the data must
    ''' be written first.
    ''' </summary>
    Private CompressSize As UInteger
#End Region
    Protected Friend Header As ZipItemHeader
    ''' <summary>
    ''' Local headers may hold zero sizes; the attached central header's value is used then, if one
    ''' exists.
    ''' </summary>
    Protected Friend ReadOnly Property CompressFileSize As Long
        Get
            If Header.CompressSize = 0 And CentralHeader IsNot Nothing Then
                Return CentralHeader.CompressSize
            Else
                Return Header.CompressSize
            End If
        End Get
    End Property
    Protected Friend ReadOnly Property OriginalFileSize As Long
        Get
            If Header.OriginalSize = 0 And CentralHeader IsNot Nothing Then
                Return CentralHeader.OriginalSize
            Else
                Return Header.OriginalSize
            End If
        End Get
    End Property
    Protected Friend CentralHeader As ZipCentralHeader
    Private LocalHeaderOffset As UInteger
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Default stored name is the text after the last slash, e.g. "C:\in\a.txt" becomes "a.txt";
    ''' the file is opened read-only here and stays open until Dispose.
    ''' </summary>
    Public Sub New(File As String)
        FilePath = File
        File = File.Replace("\", "/")
        FileName = File.Substring(File.LastIndexOf("/") + 1)
        DataStream = New FileStream(File, FileMode.Open, FileAccess.Read)
        Rewind()
    End Sub
    Public Sub New(File As String, Name As String)
        FilePath = File
        File = File.Replace("\", "/")
        FileName = Name
        DataStream = New FileStream(File, FileMode.Open, FileAccess.Read)
        Rewind()
    End Sub
    Private Sub Rewind()
        DataStream.Position = 0
    End Sub

#Region "Load"
    ''' <summary>
    ''' Reads the local header at the current position, keeps the archive stream for later Export,
    ''' and skips the compressed data so the caller sits on the next record; Header.ZipOffset marks
    ''' where the data begins.
    ''' </summary>
    Public Shared Function FromStream(br As BinaryReader) As ZipItem
        Dim r As New ZipItem
        r.Header = ZipItemHeader.ReadHeader(br)
        r.DataStream = br.BaseStream
        br.BaseStream.Position += r.Header.CompressSize
        Return r
    End Function
#End Region

    Public Sub Export(OutFile As String)
        ' Compress / Original die '
        ' Achtung auch DataDescriptor hier beachten!
        OutFile = Path.GetFullPath(OutFile).Replace("\", "/")
        ' Seeking the shared archive stream to this item's data lets loaded items be exported in
        ' any order.
        DataStream.Position = Header.ZipOffset
        Dim folder As String = OutFile.Remove(OutFile.LastIndexOf("/"))
        If Directory.Exists(folder) = False Then
            Directory.CreateDirectory(folder)
        End If
        ' A name ending in a slash, e.g. "out/docs/", leaves nothing after the folder part, so
        ' only the folder is created.
        If OutFile.Replace(folder + "/", "") = "" Then Exit Sub
        Using f As New FileStream(OutFile, FileMode.Create)
            Using bw As New BinaryWriter(f)
                If Header.CompressMethod = CompressMethod.None Then
                    ' Stored data is copied in chunks of up to 4,000,000 bytes; the last chunk
                    ' shrinks to the remainder so count reaches exactly zero, and a zero size
                    ' gives an empty array and an empty file.
                    Dim buffer(3999999) As Byte
                    Dim count As Long = CompressFileSize
                    Do
                        If count < buffer.Length Then
                            ReDim buffer(CInt(count - 1))
                        End If
                        DataStream.Read(buffer, 0, buffer.Length)
                        bw.Write(buffer)
                        count -= buffer.Length
                        If count = 0 Then Exit Do
                    Loop
                ElseIf Header.CompressMethod = CompressMethod.Deflate Then
                    ' leaveOpen keeps the shared archive stream usable after this entry; exactly
                    ' OriginalFileSize bytes are read in chunks of 4000, and ReadExactly throws if
                    ' the inflated data runs short.
                    Using ds As New DeflateStream(DataStream, CompressionMode.Decompress, True)
                        Dim buffer(3999) As Byte
                        Dim count As Long = OriginalFileSize
                        Do
                            If count < 4000 Then
                                ReDim buffer(CInt(count - 1))
                            End If
                            ds.ReadExactly(buffer, 0, buffer.Length)
                            bw.Write(buffer)
                            count -= buffer.Length
                            If count = 0 Then Exit Do
                        Loop
                    End Using

                Else
                    Throw New Exception("Cant Export: " & Header.FileName)
                End If
            End Using
        End Using
    End Sub
    Protected Friend Sub WriteFileHeader(bw As BinaryWriter, stream As Stream)
        ' Remembered for the central directory, which must point back to this header.
        LocalHeaderOffset = stream.Position
        Dim by() As Byte = ZipTextEncoding.EncodeText(FileName)
        Dim utf As UInt16 = 0
        ' Bit 11 (0x800) marks the name as UTF-8; ZipItemHeader.ReadHeader checks the same bit.
        If ZipTextEncoding.isUTF8Text(FileName) Then utf = utf Or &H800
        With bw
            .Write(New Byte() {&H50, &H4B, 3, 4}) '0x4034B50 (Little-Endian)
            .Write(CUShort(20)) ' VersionToExtract
            .Write(utf) ' Flag
            .Write(Compression) ' CompressMethod 2 byte
            .Write(CUInt(0)) ' Zeit Datum 4 byte
            ' CRC and sizes are placeholders here; for Deflate, WriteFileData seeks back and
            ' overwrites the CRC and compressed size once they are known.
            .Write(CRCHash) 'Hash 4 byte
            .Write(CUInt(DataStream.Length)) ' CompressedFileSize 4 byte
            .Write(CUInt(DataStream.Length)) ' OriginalFileSize 4 byte
            .Write(CUShort(by.Length)) ' FileNamelength
            .Write(CUShort(0)) '' FeldLength
            .Write(by)
        End With
    End Sub
    Protected Friend Sub WriteFileData(bw As BinaryWriter, stream As Stream)
        If Compression = CompressionMethod.Deflate Then
            Dim oldpos As Long = stream.Position
            Dim crs As CRC32Stream
            ' leaveOpen keeps the archive stream open, and the Using must end before measuring,
            ' because closing the deflate stream flushes its final bytes into stream.
            Using ds As New DeflateStream(stream, CompressionMode.Compress, True)
                ' Source bytes pass through crs into the deflate stream, and crs.getHash later
                ' supplies the CRC.
                crs = New CRC32Stream(ds)
                Dim buffer(3999999) As Byte
                Dim count As Long = DataStream.Length
                Do
                    If buffer.Length > count Then
                        ReDim buffer(count - 1)
                    End If
                    DataStream.Read(buffer, 0, buffer.Length)
                    crs.Write(buffer, 0, buffer.Length)
                    count -= buffer.Length
                    If count = 0 Then Exit Do
                Loop
            End Using
            If stream.Length = oldpos Then bw.Write(New Byte() {3, 0}) ' an empty file still needs the final (empty) deflate block
            CompressSize = stream.Length - oldpos
            ' Walks back from the end to the compressed size field: data start, then name start at
            ' header offset 30, minus 2 and 2 for the two length fields, minus 8 reaches offset
            ' 18; after writing 4 bytes, minus 8 reaches the CRC at offset 14.
            stream.Position -= CompressSize
            stream.Position -= ZipTextEncoding.EncodeText(FileName).Length
            stream.Position -= 2
            stream.Position -= 2
            stream.Position -= 8
            bw.Write(CompressSize)
            stream.Position -= 8
            CRCHash = crs.getHash
            bw.Write(CRCHash)
            ' Returns to the end so the next item's header follows this data.
            stream.Position = stream.Length
        Else
            Dim buffer(3999999) As Byte
            Dim count As Long = DataStream.Length
            Dim crs As New CRC32Stream(stream)
            Do
                If buffer.Length > count Then
                    ReDim buffer(count - 1)
                End If
                DataStream.Read(buffer, 0, buffer.Length)
                crs.Write(buffer, 0, buffer.Length)
                count -= buffer.Length
                If count = 0 Then Exit Do
            Loop
            ' Stored data is written unchanged, so the compressed size equals the source length
            ' already written in the local header.
            CompressSize = DataStream.Length

        End If

    End Sub
    ''' <summary>
    ''' Writes the 46-byte central entry plus name; call after WriteFileData so CompressSize and
    ''' CRCHash hold final values.
    ''' </summary>
    Protected Friend Sub CentralFileHeader(bw As BinaryWriter)
        Dim by() As Byte = ZipTextEncoding.EncodeText(FileName)
        Dim utf As UInt16 = 0
        If ZipTextEncoding.isUTF8Text(FileName) Then utf = utf Or &H800
        With bw
            .Write(New Byte() {&H50, &H4B, 1, 2}) '0x2014B50
            .Write(CUShort(20)) ' Version Made by
            .Write(CUShort(10)) ' Version To Extract
            .Write(utf)  ' Flag
            .Write(Compression) ' CompressMethod 2 byte
            .Write(CUInt(0))       ' Zeit Datum // 4 byte
            .Write(CRCHash)    ' Hash // 4 byte
            .Write(CompressSize)       ' CompressedFileSize // 4 byte
            .Write(CUInt(DataStream.Length)) ' OriginalFileSize
            .Write(CUShort(by.Length)) ' FileName Länge
            .Write(CUShort(0)) ' FeldLänge
            .Write(CUShort(0)) ' Kommentar län
            .Write(CUShort(0)) ''Disknumber
            .Write(CUShort(0)) '' InternalFileAttributes
            .Write(CUInt(32)) ''ExternalFileAttributes

            .Write(LocalHeaderOffset)
            .Write(by)
        End With
    End Sub
#Region "IDisposable Support"
    Private disposedValue As Boolean ' So ermitteln Sie überflüssige Aufrufe

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' For loaded items this closes the archive stream shared with every other loaded
                ' item and with ZipFile.
                DataStream.Close()
                DataStream.Dispose()
            End If

        End If
        Me.disposedValue = True

    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region
End Class
