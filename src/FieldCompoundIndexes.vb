''' <summary>
''' Records pairs of a definition index and a field number and answers whether a given pair is
''' already recorded. Add does not check for duplicates, and Contains scans the list linearly.
''' </summary>
Class FieldCompoundIndexes
    Public Els As List(Of FieldCompoundIndex)
    Sub New()
        Els = New List(Of FieldCompoundIndex)
    End Sub
    Sub Add(i As Integer, j As Integer)
        Els.Add(New FieldCompoundIndex(i, j))
    End Sub
    Function Contains(i As Integer, j As Integer) As Boolean
        For Each el As FieldCompoundIndex In Els
            If el.EQ(i, j) Then Return True
        Next
        Return False
    End Function
End Class
Class FieldCompoundIndex
    Public DefIndx As Integer
    Public FieldNmb As Integer
    Sub New(_DefIndx As Integer, _FieldNmb As Integer)
        DefIndx = _DefIndx
        FieldNmb = _FieldNmb
    End Sub
    Function EQ(i As Integer, j As Integer) As Boolean
        If DefIndx <> i OrElse FieldNmb <> j Then Return False
        Return True
    End Function
End Class
