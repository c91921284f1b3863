''' <summary>
''' Collects (Id, row number) pairs and reports the Ids that occur on more than one row.
''' </summary>
Class Id_nstr_list
    Public Els As List(Of Id_nstr)
    Sub New()
        Els = New List(Of Id_nstr)
    End Sub
    Sub SortById()
        If Els.Count <= 1 Then Return
        Els.Sort(AddressOf Id_nstr.CompareID)
    End Sub
    ''' <summary>
    ''' Sorts by Id and then row number, walks the pairs building one group per run of equal Ids,
    ''' and keeps only runs with two or more rows; the last run is checked after the loop. Example:
    ''' (5,3),(2,1),(5,7) sort to (2,1),(5,3),(5,7) and yield one group, Id 5 with rows 3 and 7.
    ''' </summary>
    Public Function UniqueTest() As IdGroups
        Dim RetV As New IdGroups
        SortById()
        Dim CurEl As IdGroup = Nothing
        For i As Integer = 0 To Els.Count - 1
            If CurEl Is Nothing Then
                CurEl = New IdGroup(Els(i).Id)
                CurEl.nstrs.Add(Els(i).nstr)
            ElseIf Els(i).Id = CurEl.Id Then
                CurEl.nstrs.Add(Els(i).nstr)
            Else
                If CurEl.nstrs.Count > 1 Then
                    CurEl.nstrs.Sort()
                    RetV.Els.Add(CurEl)
                End If
                CurEl = New IdGroup(Els(i).Id)
                CurEl.nstrs.Add(Els(i).nstr)
            End If
        Next
        If CurEl IsNot Nothing AndAlso CurEl.nstrs.Count > 1 Then
            CurEl.nstrs.Sort()
            RetV.Els.Add(CurEl)
        End If
        Return RetV
    End Function
End Class
Class Id_nstr
    Public Id As Integer
    Public nstr As Integer
    Sub New(_id As Integer, _nstr As Integer)
        Id = _id
        nstr = _nstr
    End Sub
    ''' <summary>
    ''' Orders by Id first, then by row number when the Ids are equal.
    ''' </summary>
    Public Shared Function CompareID(x As Id_nstr, y As Id_nstr) As Integer
        Dim Cmp_Val = x.Id - y.Id
        If Cmp_Val = 0 Then Cmp_Val = x.nstr - y.nstr
        If Cmp_Val = 0 Then
            Return 0
        ElseIf Cmp_Val > 0 Then
            Return 1
        End If
        Return -1
    End Function
End Class
