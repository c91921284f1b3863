''' <summary>
''' Text rule that adds an optional txtFormat to AddCondition and checks OK values against it. The
''' model constructor builds the format only from a ModelTextCondition with parameters, copying just
''' its FormatType. Otherwise the parameters stay Nothing and every OK value passes.
''' </summary>
Friend Class TextCondition
    Inherits AddCondition
    Public Sub New(ByVal _IdCondition As Integer, ByVal _FieldObligate As ModelAddCondition.FieldObligateType, Optional ByVal _ConditionParameters As txtFormat = Nothing)
        MyBase.New(_IdCondition, _FieldObligate, _ConditionParameters)
    End Sub
    Public Sub New(ByVal SrcCond As ModelAddCondition)
        MyBase.New(SrcCond)
        If TypeOf (SrcCond) Is ModelTextCondition AndAlso SrcCond.ConditionParameters IsNot Nothing Then
            ConditionParameters = New txtFormat(DirectCast(SrcCond.ConditionParameters, ModelTxtFormat).FormatType)
        End If
    End Sub

    Public Overrides Function IsCorrectValue(ByVal testValue As RowField) As Boolean
        If FieldObligate = ModelAddCondition.FieldObligateType.NotUsedField OrElse testValue.Status = RowField.FieldStatus.Skipped Then
            Return True
        End If

        If testValue.Status = RowField.FieldStatus.NullValue AndAlso FieldObligate <> ModelAddCondition.FieldObligateType.ObligateField Then
            Return True
        End If

        ' Skipped, null and other statuses follow the same rules as the base class. Only an OK
        ' value has its TagValue checked with IsValidFormat.
        If testValue.Status = RowField.FieldStatus.OK Then
            If ConditionParameters Is Nothing Then
                Return True
            Else
                Return DirectCast(ConditionParameters, txtFormat).IsValidFormat(testValue.TagValue)
            End If
        End If
        Return False
    End Function

End Class
