''' <summary>
''' DBF text is read in the ANSI code page (Windows-1251). Text stored in the DOS code page 866
''' is turned back into what it says.
''' </summary>
Module OEM2CHAR
    Public Function OEM2Char(ByVal Text As String, ByVal FlagDos As Boolean) As String
        If Not FlagDos Then Return Text
        Return System.Text.Encoding.GetEncoding(866).GetString(System.Text.Encoding.GetEncoding(1251).GetBytes(Text))
    End Function
End Module
