Namespace SpecialConverter
    ''' <summary>
    ''' Checks formatted text. Marks are tags &lt;x&gt; ... &lt;/x&gt;, closed and properly nested.
    ''' Restricted formatting allows only the index marks sub and sup, full formatting also b, i
    ''' and u. Text without marks is valid.
    ''' </summary>
    Public Class splConverter
        Private Src As String

        Public Sub New(_Text As String)
            Src = _Text
        End Sub

        ''' <summary>
        ''' With FlagStrict an unknown or unclosed mark makes the text invalid; without it such a
        ''' mark is taken as plain text.
        ''' </summary>
        Public Function isFormTxt(FullFormat As Boolean, FlagStrict As Boolean) As Boolean
            Dim Allowed As New List(Of String) From {"sub", "sup"}
            If FullFormat Then Allowed.AddRange({"b", "i", "u"})
            Dim OpenMarks As New Stack(Of String)
            For Each m As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(Src, "<(/?)([^<>/]*)>")
                Dim Name As String = m.Groups(2).Value
                If Not Allowed.Contains(Name) Then
                    If FlagStrict Then Return False
                    Continue For
                End If
                If m.Groups(1).Value = "" Then
                    OpenMarks.Push(Name)
                ElseIf OpenMarks.Count = 0 OrElse OpenMarks.Pop() <> Name Then
                    Return False
                End If
            Next
            Return OpenMarks.Count = 0 OrElse Not FlagStrict
        End Function
    End Class
End Namespace
