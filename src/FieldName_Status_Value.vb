''' <summary>
''' Carries one field's name, its processing status and, when available, its value, which defaults
''' to Nothing.
''' </summary>
Class FieldName_Status_Value
    Public FieldName As String
    Public FieldStatus As RowField.FieldStatus
    Public FieldValue As Object
    Sub New(_FieldName As String, _FieldStatus As RowField.FieldStatus, _
                Optional _FieldValue As Object = Nothing)
        FieldName = _FieldName
        FieldStatus = _FieldStatus
        FieldValue = _FieldValue
    End Sub

End Class
