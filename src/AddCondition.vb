''' <summary>
''' Holds one field rule: an id, an obligation level and an untyped parameter object that subclasses
''' fill in. The copy constructor takes the id and obligation from a model condition and leaves the
''' parameters Nothing. IsCorrectValue judges only the field status and never the value itself.
''' </summary>
Friend Class AddCondition
    Public IdCondition As Integer
    Public FieldObligate As ModelAddCondition.FieldObligateType
    Public ConditionParameters As Object
    Public Sub New(ByVal _IdCondition As Integer, ByVal _FieldObligate As ModelAddCondition.FieldObligateType, Optional ByVal _ConditionParameters As Object = Nothing)
        IdCondition = _IdCondition
        FieldObligate = _FieldObligate
        ConditionParameters = _ConditionParameters
    End Sub
    Public Sub New(ByVal SrcCond As ModelAddCondition)
        IdCondition = SrcCond.IdCondition
        FieldObligate = SrcCond.FieldObligate
        ConditionParameters = Nothing
    End Sub

    Public Overridable Function IsCorrectValue(ByVal testValue As RowField) As Boolean
        If FieldObligate = ModelAddCondition.FieldObligateType.NotUsedField OrElse testValue.Status = RowField.FieldStatus.Skipped Then
            Return True
        End If

        ' A null value fails only an ObligateField rule. For example, NullValue with OptionalField
        ' passes, while any status other than Skipped, NullValue or OK fails.
        If testValue.Status = RowField.FieldStatus.NullValue AndAlso FieldObligate <> ModelAddCondition.FieldObligateType.ObligateField Then
            Return True
        End If

        If testValue.Status = RowField.FieldStatus.OK Then
            Return True
        End If
        Return False
    End Function
End Class
