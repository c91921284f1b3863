''' <summary>
''' Holds groups, each an integer Id with the row numbers that share it. IsNull is true for a
''' missing or empty list. SortByID orders the groups by ascending Id, and SortNstrs sorts each
''' group's row numbers in place.
''' </summary>
Class IdGroups
    Public Els As List(Of IdGroup)
    Public ReadOnly Property IsNull As Boolean
        Get
            If Els Is Nothing OrElse Els.Count = 0 Then Return True
            Return False
        End Get
    End Property
    Sub New()
        Els = New List(Of IdGroup)
    End Sub
    Public Sub SortByID()
        If Els.Count <= 1 Then Return
        Els.Sort(AddressOf IdGroup.CompareID)
    End Sub
    Public Sub SortNstrs()
        If Els Is Nothing Then Return
        For Each el As IdGroup In Els
            el.SortNstrs()
        Next
    End Sub
    
End Class
Class IdGroup
    Public Id As Integer
    Public nstrs As List(Of Integer)
    ''' <summary>
    ''' The given list is copied into a new list and sorted, so later changes to the caller's list
    ''' do not reach the group; without a list the group starts empty.
    ''' </summary>
    Sub New(_Id As Integer, Optional _nstrs As List(Of Integer) = Nothing)
        Id = _Id
        nstrs = New List(Of Integer)
        If _nstrs IsNot Nothing Then
            For Indx As Integer = 0 To _nstrs.Count - 1
                nstrs.Add(_nstrs(Indx))
            Next
            nstrs.Sort()
        End If
    End Sub
    Public Shared Function CompareID(x As IdGroup, y As IdGroup) As Integer
        Dim Cmp_Val = x.Id - y.Id
        If Cmp_Val = 0 Then
            Return 0
        ElseIf Cmp_Val > 0 Then
            Return 1
        End If
        Return -1
    End Function
    Public Sub SortNstrs()
        If nstrs Is Nothing OrElse nstrs.Count < 2 Then Return
        nstrs.Sort()
    End Sub
End Class
