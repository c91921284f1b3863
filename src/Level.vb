''' <summary>
''' Keeps a hierarchical section number such as 1.2.3 as a list of integers, defaulting to 1, and
''' renders it as dotted text.
''' </summary>
Friend Class Level
    Friend Lvl As List(Of Integer)
    Public Sub New(Optional StartLevel As List(Of Integer) = Nothing)
        Lvl = New List(Of Integer)
        If StartLevel IsNot Nothing Then
            For i = 0 To StartLevel.Count - 1
                Lvl.Add(StartLevel(i))
            Next
        Else
            Lvl.Add(1)
        End If

    End Sub
    Friend Function Clone() As Level
        ' Copies the list element by element, so changing the clone leaves this one unchanged.
        Return New Level(Lvl)
    End Function
    Friend Function ToStr(Optional Postfix As String = "") As String
        Dim s As String = ""
        For i = 0 To Lvl.Count - 1
            If i > 0 Then s += "."
            ' Str adds a leading space to non-negative numbers, and Trim removes it.
            s += Trim(Str(Lvl(i)))
        Next
        ' For example, [1, 2] with Postfix "a" gives "1.2a.".
        Return s + Postfix + "."
    End Function
    Friend Sub PlusLastLevel()
        Lvl(Lvl.Count - 1) += 1
    End Sub
    Friend Sub PlusNewLevel()
        Lvl.Add(1)
    End Sub
    Friend Sub MinusNewLevel()
        ' Removing the only element leaves an empty list, and PlusLastLevel would then fail.
        Lvl.RemoveAt(Lvl.Count - 1)
    End Sub
End Class
