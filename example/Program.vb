' The library's example: zip, list and extract with Zimpler.ZipFile.
Module Program
    ''' <summary>
    ''' Returns the process exit code: 0 when a command ran, 2 when the arguments match no command.
    ''' </summary>
    Function Main(args As String()) As Integer
        ' zip needs the output name and at least one path; list and extract take exact argument
        ' counts.
        If args.Length >= 3 AndAlso args(0) = "zip" Then
            Using zip As New Zimpler.ZipFile
                For Each p As String In args.Skip(2)
                    ' Any path that is not an existing folder, including a missing one, goes to
                    ' AddFile.
                    If IO.Directory.Exists(p) Then zip.AddFolder(p) Else zip.AddFile(p)
                Next
                zip.Save(args(1))
            End Using
        ElseIf args.Length = 2 AndAlso args(0) = "list" Then
            Using zip As Zimpler.ZipFile = Zimpler.ZipFile.FromFile(args(1))
                For Each info As Zimpler.ZipItemInfo In zip.ItemInfos
                    ' One tab-separated line per entry: index, name, length.
                    Console.WriteLine($"{info.Index}{vbTab}{info.Name}{vbTab}{info.Length}")
                Next
            End Using
        ElseIf args.Length = 3 AndAlso args(0) = "extract" Then
            Using zip As Zimpler.ZipFile = Zimpler.ZipFile.FromFile(args(1))
                zip.ExportAll(args(2))
            End Using
        Else
            Console.Error.WriteLine("usage: zip OUT.zip PATH... | list ZIP | extract ZIP FOLDER")
            ' 2 marks wrong arguments.
            Return 2
        End If
        Return 0
    End Function
End Module
