Imports System.IO
Imports System.IO.Compression

''' <remarks>Don't Wanna set Lokal Flag</remarks>
Public Class ZipFile
    Implements IDisposable
    ''' <summary>
    ''' Access flags: a new instance is write-only (see the constructor), an instance from FromFile
    ''' is read-only, and each public operation checks one flag and throws otherwise.
    ''' </summary>
    Private _canRead As Boolean = True
    Private _canWrite As Boolean = True
#Region "Stream"
    ''' <summary>
    ''' Open archive file for an instance from FromFile; loaded items read from this same stream,
    ''' and Dispose closes it.
    ''' </summary>
    Private DataStream As FileStream
    Private Reader As BinaryReader
#End Region
    ''' <summary>
    ''' Entries in archive order; positions in this list are the indexes used by Export and reported
    ''' by ItemInfos.
    ''' </summary>
    Private Items As New List(Of ZipItem)
    ''' <summary>
    ''' Both are set during Save and written into the end record, which needs the central
    ''' directory's start offset and its byte length.
    ''' </summary>
    Private CentralDirOffset As UInteger
    Private CentralDirSize As UInteger
    Private Const EndCentralHeader As UInteger = 101010256 '0x6054B50
    Public Sub New()
        _canRead = False
    End Sub

    Public Sub AddFile(FileName As String)
        If CanWrite Then
            Items.Add(New ZipItem(FileName))
        Else
            Throw New Exception("Zip is ReadOnly.")
        End If
    End Sub
    Public Sub AddFile(FileName As String, StoreName As String)
        If CanWrite Then
            Items.Add(New ZipItem(FileName, StoreName))
        Else
            Throw New Exception("Zip is ReadOnly.")
        End If
    End Sub
    ''' <summary>
    ''' Stored names are paths relative to Folder with forward slashes, e.g. Folder "C:\data" and
    ''' file "C:\data\sub\a.txt" give "sub/a.txt"; a file whose normalized path lacks the "Folder/"
    ''' prefix keeps its full path as name.
    ''' </summary>
    Public Sub AddFolder(Folder As String, Optional SubFolders As Boolean = True)
        If CanWrite Then
            Dim p As String
            Dim pname As String
            Folder = Folder.Replace("\", "/")
            For Each p In Directory.GetFiles(Folder, "*.*", If(SubFolders, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly))
                pname = p.Replace("\", "/")
                If pname.StartsWith(Folder + "/", StringComparison.Ordinal) Then pname = pname.Substring(Folder.Length + 1)
                ' Each new item opens its source file at once and keeps it open until the item is
                ' disposed.
                Items.Add(New ZipItem(p, pname))
            Next
        Else
            Throw New Exception("Zip is ReadOnly.")
        End If
    End Sub

    Public ReadOnly Property CanRead As Boolean
        Get
            Return _canRead
        End Get
    End Property
    Public ReadOnly Property CanWrite As Boolean
        Get
            Return _canWrite
        End Get
    End Property

    Public Sub Export(index As Integer, OutputFile As String)
        If CanRead Then
            Items(index).Export(OutputFile)
        Else
            Throw New Exception("Zip is WriteOnly.")
        End If
    End Sub
    Public Sub ExportAll(Outputfolder As String)
        If CanRead Then
            For Each item In Items
                Dim target As String = Outputfolder + "/" + item.Header.FileName
                ' Every stored name is resolved before writing, so a name such as "../x" that
                ' lands above Outputfolder throws; items earlier in the list have already been
                ' exported by then.
                If Not IsInsideFolder(Outputfolder, target) Then
                    Throw New Exception("Cant Export: " & item.Header.FileName)
                End If
                item.Export(target)
            Next
        Else
            Throw New Exception("Zip is WriteOnly.")
        End If
    End Sub
    Private Shared Function IsInsideFolder(folder As String, target As String) As Boolean
        ' Appending a separator before resolving keeps a sibling folder from matching: base "out"
        ' becomes ".../out/", and ".../out2/a" does not start with it.
        Dim baseFull As String = Path.GetFullPath(folder + "/")
        Dim targetFull As String = Path.GetFullPath(target)
        Return targetFull.StartsWith(baseFull, StringComparison.Ordinal)
    End Function
    Public ReadOnly Property ItemInfos As ZipItemInfo()
        Get
            If CanRead Then
                Dim n As New List(Of ZipItemInfo)
                Dim a As ZipItemInfo
                Dim counter As Integer
                For Each it As ZipItem In Items
                    a = New ZipItemInfo
                    a.Name = it.Header.FileName
                    ' Falls back to the central directory size when the local header holds zero.
                    a.Length = it.OriginalFileSize
                    a._Index = counter
                    n.Add(a)
                    counter += 1
                Next
                Return n.ToArray
            Else
                Throw New Exception("Zip is WriteOnly.")
            End If

        End Get
    End Property

    ''' <summary>
    ''' Scans records from the start of the file; each 4-byte signature is peeked and then rewound
    ''' so the record reader can read and verify it again.
    ''' </summary>
    Public Shared Function FromFile(FileName As String) As ZipFile
        Dim r As New ZipFile

        r._canWrite = False
        r._canRead = True

        r.DataStream = New FileStream(FileName, FileMode.Open, FileAccess.Read)
        r.Reader = New BinaryReader(r.DataStream)
        Dim centralIndex As Integer = 0
        Dim HeaderOff As Long = 0
        Do
            Dim Signature As UInteger = r.Reader.ReadUInt32
            r.DataStream.Position -= 4
            Select Case Signature
                Case Is = ZipItemHeader.Sign
                    ' FromStream skips the header's compressed size, which should leave the stream
                    ' on the next signature.
                    r.Items.Add(ZipItem.FromStream(r.Reader))
                Case Is = 33639248 '0x2014B50 CentralFileHeader Vorhanden
                    ' Central entries are paired with local items purely by order: the n-th
                    ' central header goes to the n-th item read.
                    r.Items(centralIndex).CentralHeader = ZipCentralHeader.ReadHeader(r.Reader)
                    centralIndex += 1
                Case Is = EndCentralHeader 'EndCentralFolder gefunden '50 4B 05 06
                    Exit Do
                ' Any other signature, e.g. when a local header records size zero so the skip
                ' stops inside file data, rebuilds the item list from the central directory
                ' instead.
                Case Else
                    r.Reader.BaseStream.Seek(0, SeekOrigin.End)
                    ' With no archive comment the end record is the last 22 bytes, and end minus 6
                    ' is its offset 16, which holds the central directory's start offset.
                    r.Reader.BaseStream.Position -= 6
                    Dim StartOfCentralFolder As UInteger = r.Reader.ReadUInt32 ' 4 baeyte
                    ' ofset 16 byte hinter 50 byte end of cd
                    r.Items.Clear()
                    r.Reader.BaseStream.Position = StartOfCentralFolder
                    Do
                        Signature = r.Reader.ReadUInt32
                        r.DataStream.Position -= 4
                        Select Case Signature
                            Case Is = 33639248 '0x2014B50 CentralFileHeader Vorhanden 50 4B 01 02
                                Dim ch As ZipCentralHeader = ZipCentralHeader.ReadHeader(r.Reader)
                                ' Remember where the next central header starts, read the local
                                ' entry at the offset this header names, then return here.
                                HeaderOff = r.Reader.BaseStream.Position
                                r.Reader.BaseStream.Position = ch.LocalHeaderOffset
                                Dim zi As ZipItem = ZipItem.FromStream(r.Reader)
                                zi.CentralHeader = ch
                                r.Items.Add(zi)
                                r.Reader.BaseStream.Position = HeaderOff
                            Case Is = EndCentralHeader 'EndCentralFolder gefunden '50 4B 05 06
                                Exit Do
                            Case Else
                                Throw New Exception("Cant't read Zip")

                        End Select
                    Loop
                    Exit Do
            End Select
        Loop
        Return r
    End Function
    ''' <summary>
    ''' Writes each local header immediately followed by its data, then the central directory, then
    ''' the end record; offset and size come from the stream position before and after the central
    ''' directory.
    ''' </summary>
    Public Sub Save(Output As String)
        If Not CanWrite Then Throw New Exception("Zip is ReadOnly.")
        Using s As New FileStream(Output, IO.FileMode.Create)
            Using bw As New BinaryWriter(s)
                For Each it As ZipItem In Items
                    it.WriteFileHeader(bw, s)
                    it.WriteFileData(bw, s)
                Next
                CentralDirOffset = s.Position
                For Each it As ZipItem In Items
                    it.CentralFileHeader(bw)
                    ' Disposing here closes each item's source file once its last field is
                    ' written, so an instance can be saved only once.
                    it.Dispose()
                Next
                CentralDirSize = s.Position - CentralDirOffset
                WriteEndCentralDir(bw)
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Writes the 22-byte end record; its zero comment length makes it end the file, matching the
    ''' end-minus-6 read in FromFile.
    ''' </summary>
    Private Sub WriteEndCentralDir(bw As BinaryWriter)
        With bw
            .Write(New Byte() {&H50, &H4B, 5, 6})
            .Write(CUShort(0)) ' disknumber
            .Write(CUShort(0)) ' disk mit CentralDir
            .Write(CUShort(Items.Count)) ' Items on this disk
            .Write(CUShort(Items.Count)) ' Items every disk
            .Write(CentralDirSize)
            .Write(CentralDirOffset)
            .Write(CUShort(0))
        End With
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' So ermitteln Sie überflüssige Aufrufe

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then

            If disposing Then
                ' Items loaded by FromFile share DataStream, so their disposal already closes it;
                ' disposing a FileStream again has no further effect.
                For Each it As ZipItem In Items
                    it.Dispose()
                Next
                If DataStream IsNot Nothing Then
                    DataStream.Dispose()
                End If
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
