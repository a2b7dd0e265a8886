''' <summary>
''' Read-only snapshot of one entry: stored name, uncompressed length, and the index Export accepts.
''' </summary>
Public Class ZipItemInfo
    Public Name As String
    Public Length As Long
    Protected Friend _Index As Integer

    Public ReadOnly Property Index As Integer
        Get
            Return _Index
        End Get
    End Property

End Class
