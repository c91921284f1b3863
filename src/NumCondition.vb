''' <summary>
''' Numeric rule that adds an optional NumDef interval to AddCondition and checks OK values against
''' it. The model constructor builds the NumDef only when the source is a ModelNumCondition with
''' parameters. Otherwise the parameters stay Nothing and every OK value passes.
''' </summary>
Friend Class NumCondition
    Inherits AddCondition

    Public Sub New(ByVal _IdCondition As Integer, ByVal _FieldObligate As ModelAddCondition.FieldObligateType, Optional ByVal _ConditionParameters As NumDef = Nothing)
        MyBase.New(_IdCondition, _FieldObligate, _ConditionParameters)
    End Sub
    Public Sub New(ByVal SrcCond As ModelAddCondition)
        MyBase.New(SrcCond)
        ' Min and Max are copied into a new NumDef, so this rule keeps no reference to the model's
        ' parameter object.
        If TypeOf (SrcCond) Is ModelNumCondition AndAlso SrcCond.ConditionParameters IsNot Nothing Then
            ConditionParameters = New NumDef(DirectCast(SrcCond.ConditionParameters, ModelNumDef).Min, DirectCast(SrcCond.ConditionParameters, ModelNumDef).Max)
        End If
    End Sub

    Public Overrides Function IsCorrectValue(ByVal testValue As RowField) As Boolean
        If FieldObligate = ModelAddCondition.FieldObligateType.NotUsedField OrElse testValue.Status = RowField.FieldStatus.Skipped Then
            Return True
        End If

        If testValue.Status = RowField.FieldStatus.NullValue AndAlso FieldObligate <> ModelAddCondition.FieldObligateType.ObligateField Then
            Return True
        End If

        ' Other statuses follow the base rules. Only an OK value has its TagValue tested against
        ' the interval.
        If testValue.Status = RowField.FieldStatus.OK Then
            If ConditionParameters Is Nothing Then
                Return True
            Else
                Return DirectCast(ConditionParameters, NumDef).InInterval(testValue.TagValue)
            End If
        End If
        Return False
    End Function

End Class
