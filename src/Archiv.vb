''' <summary>
''' Contract for archive builders: add one file under an optional stored name, or a whole folder
''' under an optional archive path.
''' </summary>
Friend Interface Archiv
    Sub AddFile(File As String, Optional Name As String = "")
    Sub AddFolder(Folder As String, Optional ArchivPath As String = "")

End Interface

Friend Enum ArchivTypes
    TAR
    Zip
    ' RAR Nicht supported
End Enum

Friend Enum CompressMethod As UInt16
    None = 0
    Deflate = 8
End Enum
