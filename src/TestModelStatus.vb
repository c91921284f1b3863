''' <summary>
''' One model of the run list and what its check found.
''' </summary>
Class TestModelStatus
    Public Enum TstStatus
        NotProcessed
        PartiallyProcessed
        FullyProcessed
    End Enum

    Public ModelPath As String
    Public kErrors As Integer
    Public kServErrors As Integer
    Public TestStatus As TstStatus

    Public Sub New(_ModelPath As String)
        ModelPath = _ModelPath
        TestStatus = TstStatus.NotProcessed
    End Sub
End Class
