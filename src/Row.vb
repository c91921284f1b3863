''' <summary>
''' Represents one source record: its row number, a reference count, and for each field definition
''' of the owning table a list of per-name field states.
''' </summary>
Class Row
    Public nStr As Integer
    Public Fields As List(Of List(Of RowField))
    Public kRefs As Integer
    Public MyTable As dbfTable
    ''' <summary>
    ''' Creates one placeholder per name in each field definition, based on its source index: a
    ''' non-negative index gives NotProcessed, -1 gives NotExistField, and any lower value gives
    ''' ErrorType.
    ''' </summary>
    Sub New(_nStr As Integer, _MyTable As dbfTable)
        nStr = _nStr
        kRefs = 0
        Fields = New List(Of List(Of RowField))
        MyTable = _MyTable
        For iNNf As Integer = 0 To MyTable.FieldsDef.Count - 1
            Dim MyFldD As RowFieldDef = MyTable.FieldsDef(iNNf)
            Dim _MyF As New List(Of RowField)
            For j As Integer = 0 To MyFldD.Names.Count - 1
                Dim indx As Integer = MyFldD.indx(j)
                If indx >= 0 Then
                    _MyF.Add(New RowField(RowField.FieldStatus.NotProcessed))
                ElseIf indx = -1 Then
                    _MyF.Add(New RowField(RowField.FieldStatus.NotExistField))
                Else
                    _MyF.Add(New RowField(RowField.FieldStatus.ErrorType))
                End If
            Next
            Fields.Add(_MyF)
        Next
    End Sub
    ''' <summary>
    ''' True when any field has a status other than OK or Skipped, so NotProcessed placeholders also
    ''' count as errors.
    ''' </summary>
    Public ReadOnly Property RowWithErrors As Boolean
        Get
            For Each el As List(Of RowField) In Fields
                For Each el1 As RowField In el
                    If el1.Status <> RowField.FieldStatus.OK AndAlso _
                        el1.Status <> RowField.FieldStatus.Skipped Then _
                        Return True
                Next
            Next
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Appends to field list iFld, opening a new list only when iFld equals the current count, so
    ''' iFld must not exceed that count.
    ''' </summary>
    Public Sub AddFieldValue(iFld As Integer, Status As RowField.FieldStatus, _
          Optional SrcValue As String = "", Optional TagValue As Object = Nothing)
        If Fields.Count = iFld Then
            Fields.Add(New List(Of RowField))
        End If
        Fields(iFld).Add(New RowField(Status, SrcValue, TagValue))
    End Sub
    Public Sub AddFieldValue(iFld As Integer, FldValue As RowField)
        If Fields.Count = iFld Then
            Fields.Add(New List(Of RowField))
        End If
        Fields(iFld).Add(FldValue)
    End Sub
End Class
