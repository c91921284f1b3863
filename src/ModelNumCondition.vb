''' <summary>
''' Four subclasses of ModelAddCondition that only fix, through their constructors, which parameter
''' class each one takes. The base class tests which subclass an object is to choose the XML element
''' name, the stream code and the clone path. Each subclass therefore has one matching parameter
''' class.
''' </summary>
Class ModelNumCondition
    Inherits ModelAddCondition
    Public Sub New(_IdCondition As Integer, _FieldObligate As FieldObligateType, Optional _ConditionParameters As ModelNumDef = Nothing)
        MyBase.New(_IdCondition, _FieldObligate, _ConditionParameters)
    End Sub
End Class

Class ModelTextCondition
    Inherits ModelAddCondition
    Public Sub New(_IdCondition As Integer, _FieldObligate As FieldObligateType, Optional _ConditionParameters As ModelTxtFormat = Nothing)
        MyBase.New(_IdCondition, _FieldObligate, _ConditionParameters)
    End Sub
End Class

Class ModelLegBcodeCondition
    Inherits ModelAddCondition
    Public Sub New(_IdCondition As Integer, _FieldObligate As FieldObligateType, Optional _ConditionParameters As ModelBcodeRestriction = Nothing)
        MyBase.New(_IdCondition, _FieldObligate, _ConditionParameters)
    End Sub
End Class

Class ModelLcodeCondition
    Inherits ModelAddCondition
    Public Sub New(_IdCondition As Integer, _FieldObligate As FieldObligateType, Optional _ConditionParameters As ModelLcodeRestriction = Nothing)
        MyBase.New(_IdCondition, _FieldObligate, _ConditionParameters)
    End Sub
End Class
