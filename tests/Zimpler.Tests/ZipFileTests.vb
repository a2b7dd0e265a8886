''' <summary>
'''   The four jobs of ZipFile (create, open and list, extract one, extract all) and the rules they rest on.
'''   Each test works in folders and files named T... in the current folder, removed afterwards.
''' </summary>
Public Class ZipFileTests
    Implements IDisposable

    Private ReadOnly T As String = "zt" & Guid.NewGuid().ToString("N").Substring(0, 8)

    ' T/a.txt, T/sub/big.txt (read-only, base64 of random bytes, few hundred KB), T/sub/empty, and T/T/c.txt:
    ' a folder named as the tree, whose name AddFolder must keep (it cuts only the leading folder)
    Private Sub MakeTree()
        Directory.CreateDirectory(T & "/sub")
        Directory.CreateDirectory(T & "/" & T)
        Dim bytes(299999) As Byte
        Dim r As New Random(1)
        r.NextBytes(bytes)
        File.WriteAllText(T & "/a.txt", "hello")
        File.WriteAllText(T & "/sub/big.txt", Convert.ToBase64String(bytes, Base64FormattingOptions.InsertLineBreaks))
        File.WriteAllBytes(T & "/sub/empty", {})
        File.WriteAllText(T & "/" & T & "/c.txt", "in a folder named as the tree")
        File.SetAttributes(T & "/sub/big.txt", FileAttributes.ReadOnly)
    End Sub

    Private Sub SaveTree()
        MakeTree()
        Using z As New ZipFile
            z.AddFolder(T)
            z.Save(T & ".zip")
        End Using
        File.SetAttributes(T & ".zip", FileAttributes.ReadOnly)
    End Sub

    ' The CRC-32 that System.IO.Compression writes for these bytes.
    Private Shared Function ReferenceCrc(data As Byte()) As UInteger
        Dim ms As New MemoryStream
        Using a As New ZipArchive(ms, ZipArchiveMode.Create, True), s As Stream = a.CreateEntry("x").Open()
            s.Write(data, 0, data.Length)
        End Using
        Using a As New ZipArchive(ms)
            Return a.Entries(0).Crc32
        End Using
    End Function

    Private Class UnseekableStream
        Inherits MemoryStream
        Public Overrides ReadOnly Property CanSeek As Boolean
            Get
                Return False
            End Get
        End Property
    End Class

    <Fact>
    Public Sub Create_WritesAZipThatAnotherReaderReads()
        MakeTree()
        Using z As New ZipFile
            z.AddFolder(T)
            z.AddFile(T & "/sub/big.txt")
            z.AddFile(T & "/a.txt", "named/a.txt")
            z.Save(T & ".zip")
        End Using
        Dim sources As New Dictionary(Of String, String) From {
            {"a.txt", "/a.txt"}, {"sub/big.txt", "/sub/big.txt"}, {"sub/empty", "/sub/empty"},
            {T & "/c.txt", "/" & T & "/c.txt"}, {"big.txt", "/sub/big.txt"}, {"named/a.txt", "/a.txt"}}
        Using a = Compression.ZipFile.OpenRead(T & ".zip")
            Assert.Equal(sources.Keys.Order(), a.Entries.Select(Function(e) e.FullName).Order())
            For Each e In a.Entries
                Dim data As Byte() = File.ReadAllBytes(T & sources(e.FullName))
                e.ExtractToFile(T & "-entry", True)
                Assert.Equal(data, File.ReadAllBytes(T & "-entry"))
                Assert.Equal(ReferenceCrc(data), e.Crc32)
                Assert.True(e.CompressedLength > 0) ' a deflate stream, even of an empty file, holds its final block
            Next
            Assert.True(a.GetEntry("big.txt").CompressedLength < a.GetEntry("big.txt").Length)
        End Using

        Using z As New ZipFile
            z.AddFolder(T, False)
            z.Save(T & ".zip")
        End Using
        Using z = ZipFile.FromFile(T & ".zip")
            Assert.Equal({"a.txt"}, z.ItemInfos.Select(Function(i) i.Name))
        End Using
    End Sub

    ' One zip with sizes in its local headers, one with none there (flag bit 3, read through the central directory).
    <Fact>
    Public Sub FromFile_ListsNameLengthAndIndex()
        For Each ms As MemoryStream In {New MemoryStream, New UnseekableStream}
            Using a As New ZipArchive(ms, ZipArchiveMode.Create, True)
                Using s = a.CreateEntry("one.txt").Open()
                    s.Write({1, 2, 3}, 0, 3)
                End Using
                Using s = a.CreateEntry("dir/two.bin").Open()
                    s.Write(New Byte(4999) {}, 0, 5000)
                End Using
            End Using
            File.WriteAllBytes(T & ".zip", ms.ToArray())
            Using z = ZipFile.FromFile(T & ".zip")
                Assert.Equal({"0 one.txt 3", "1 dir/two.bin 5000"}, z.ItemInfos.Select(Function(i) $"{i.Index} {i.Name} {i.Length}"))
            End Using
        Next
    End Sub

    <Fact>
    Public Sub Export_WritesTheEntrysBytes()
        SaveTree()
        Using z = ZipFile.FromFile(T & ".zip")
            z.Export(Array.FindIndex(z.ItemInfos, Function(i) i.Name = "sub/big.txt"), T & "-big.txt")
        End Using
        Assert.Equal(File.ReadAllBytes(T & "/sub/big.txt"), File.ReadAllBytes(T & "-big.txt"))
    End Sub

    <Fact>
    Public Sub ExportAll_RecreatesTheTree()
        SaveTree()
        Using z = ZipFile.FromFile(T & ".zip")
            z.ExportAll(T & "-out")
        End Using
        Dim files As String() = Directory.GetFiles(T, "*", SearchOption.AllDirectories)
        For Each f In files
            Assert.Equal(File.ReadAllBytes(f), File.ReadAllBytes(T & "-out" & f.Substring(T.Length)))
        Next
        Assert.Equal(files.Length, Directory.GetFiles(T & "-out", "*", SearchOption.AllDirectories).Length)
    End Sub

    ' "../OUT/x.txt" differs from the folder "out" only in case: on a case-sensitive disk it is outside too.
    <Fact>
    Public Sub ExportAll_RefusesEntriesOutsideTheFolder()
        Directory.CreateDirectory(T)
        Dim names As String() = {"../x.txt", "../OUT/x.txt"}
        For n As Integer = 0 To names.Length - 1
            Using a = Compression.ZipFile.Open($"{T}/{n}.zip", ZipArchiveMode.Create)
                a.CreateEntry(names(n)).Open().Dispose()
            End Using
            Using z = ZipFile.FromFile($"{T}/{n}.zip")
                Assert.Equal("Cant Export: " & names(n), Assert.Throws(Of Exception)(Sub() z.ExportAll(T & "/out")).Message)
            End Using
            Assert.False(File.Exists(Path.Combine(T & "/out", names(n))))
        Next
    End Sub

    <Fact>
    Public Sub Guards_NewIsWriteOnlyOpenedIsReadOnlyAndDisposeLetsGo()
        File.WriteAllText(T & "-a.txt", "a")
        Using z As New ZipFile
            Assert.Equal("Zip is WriteOnly.", Assert.Throws(Of Exception)(Function() z.ItemInfos).Message)
            z.AddFile(T & "-a.txt")
            z.Save(T & ".zip")
        End Using
        Using z = ZipFile.FromFile(T & ".zip")
            Assert.Equal("Zip is ReadOnly.", Assert.Throws(Of Exception)(Sub() z.AddFile(T & "-a.txt")).Message)
        End Using
        File.Open(T & ".zip", FileMode.Open, FileAccess.ReadWrite, FileShare.None).Dispose() ' Dispose let go of it
    End Sub

    ' A name outside CP437 goes out as UTF-8 with flag bit 11, one inside it as CP437 without the flag.
    <Fact>
    Public Sub Names_OutsideCp437AreUtf8WithFlag()
        File.WriteAllText(T & "-a.txt", "a")
        Dim cp437 As Byte() = {&H67, &H72, &H81, &HE1, &H65, &H2E, &H74, &H78, &H74}
        For Each c In {("日本.txt", True, Text.Encoding.UTF8.GetBytes("日本.txt")), ("grüße.txt", False, cp437)}
            Using z As New ZipFile
                z.AddFile(T & "-a.txt", c.Item1)
                z.Save(T & ".zip")
            End Using
            Dim b As Byte() = File.ReadAllBytes(T & ".zip")
            Assert.Equal(c.Item2, (b(7) And 8) <> 0)
            Assert.Equal(c.Item3, b.Skip(30).Take(c.Item3.Length))
            Using z = ZipFile.FromFile(T & ".zip")
                Assert.Equal(c.Item1, z.ItemInfos(0).Name)
            End Using
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each p In Directory.GetFileSystemEntries(".", T & "*")
            If Directory.Exists(p) Then Directory.Delete(p, True) Else File.Delete(p)
        Next
    End Sub
End Class
