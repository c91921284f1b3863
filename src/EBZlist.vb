''' <summary>
''' Keeps EBZel entries ordered by Bcode so that lookups can use binary search. The whole list is
''' written to and read from the binary stream by passing each element, with the shared group list,
''' to EBZel's fPut and fGet.
''' </summary>
Class EBZlist
    Public Els As List(Of EBZel)

    Sub New(Optional _Els As List(Of EBZel) = Nothing)
        Els = New List(Of EBZel)
        If _Els IsNot Nothing Then
            For i = 0 To _Els.Count - 1
                Els.Add(_Els(i))
            Next
        End If
        ' The binary searches below need Els sorted by Bcode. Entries with equal Bcode end up in
        ' no set order, because List.Sort is not stable.
        SortByBcode()
    End Sub

    Public Sub SortByBcode()
        If Els.Count > 1 Then
            Els.Sort(AddressOf EBZel.CompareBcode)
        End If
    End Sub

    'Простой поиск Бинарный
    Function FindElByBcode(sBcode As Integer) As EBZel
        Dim sCmp = New EBZel_BcodeComparer()
        Dim indx = Els.BinarySearch(New EBZel(sBcode), sCmp)
        If indx < 0 Then
            Return Nothing
        Else
            Return Els(indx)
        End If
    End Function

    ''' <summary>
    ''' Returns the BinarySearch result: the index when found, otherwise the bitwise complement of
    ''' the insertion point. With Bcodes 10, 20 and 30, a search for 25 returns -3.
    ''' </summary>
    Function FindIndxByBcode(sBcode As Integer) As Integer
        Dim sCmp = New EBZel_BcodeComparer()
        Dim indx = Els.BinarySearch(New EBZel(sBcode), sCmp)
        Return indx
    End Function

    Private Class EBZel_BcodeComparer
        Implements IComparer(Of EBZel)

        Public Function Compare(x As EBZel, y As EBZel) As Integer Implements IComparer(Of EBZel).Compare
            Dim i As Integer = x.Bcode - y.Bcode
            If i = 0 Then Return 0
            If i > 0 Then Return 1
            Return -1
        End Function
    End Class

    '-------------------------------------------------BOT

#Region "BOTBCODEINF"
    Public Shared Function fPut(ByVal F As PutGet, ByVal obj As EBZlist, GroupsList As List(Of BcodeGroup)) As Boolean
        If F.PutIsObjectNothing(obj) Then Return True
        If F.PutListHeader(obj.Els) Then
            For irec = 0 To obj.Els.Count - 1
                EBZel.fPut(F, obj.Els(irec), GroupsList)
            Next
        End If
        Return False
    End Function

    Public Shared Function fGet(ByVal F As PutGet, GroupsList As List(Of BcodeGroup)) As EBZlist
        If F.GetIsObjectNothing() Then Return Nothing
        Dim obj As New EBZlist
        ' Els stays Nothing when the header is negative. Entries are added in stream order without
        ' re-sorting, so lookups depend on them having been written in Bcode order.
        obj.Els = Nothing
        Dim num As Integer
        num = F.GetListHeader()
        If num >= 0 Then
            obj.Els = New List(Of EBZel)
            For irec = 0 To num - 1
                obj.Els.Add(EBZel.fGet(F, GroupsList))
            Next
        End If
        Return obj
    End Function
#End Region
    '-----------------------------------------------EOT

End Class
