Imports System.Text

''' <summary>
'''   Text encoding and decoding of file names in a Zip archive (CP437 or UTF-8)
''' </summary>
Friend Class ZipTextEncoding


    Private Shared ZipEncoder As Encoding = CodePagesEncodingProvider.Instance.GetEncoding(437)

    ''' <summary>
    '''   We assume that the string needs UTF8 if it does not survive
    '''   an encode and decode in CP437 without loosing information.
    ''' </summary>
    ''' <param name="text"> </param>
    Public Shared Function isUTF8Text(ByVal text As String) As Boolean
        ' we need UTF8 flag if text doesn't survive well encoded in CP437
        Return (ZipEncoder.GetString(ZipEncoder.GetBytes(text)) <> text)
    End Function

    Public Shared Function EncodeText(ByVal text As String) As Byte()
        Return If(isUTF8Text(text), Encoding.UTF8.GetBytes(text), ZipEncoder.GetBytes(text))

    End Function


    Public Shared Function DecodeText(ByVal text() As Byte, ByVal utf As Boolean) As String
        Return If(utf, Encoding.UTF8.GetString(text), ZipEncoder.GetString(text))
    End Function
End Class
