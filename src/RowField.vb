''' <summary>
''' Holds one field's status, its source text and a converted value in TagValue. In a row check,
''' only OK and Skipped count as clean; every other status marks the row as having errors.
''' </summary>
Class RowField
    Public Status As FieldStatus
    Public SrcValue As String
    Public TagValue As Object
    Enum FieldStatus
        NotExistField
        ErrorType
        NotProcessed
        OK
        Skipped
        NullValue
        ErrorValue
        NotNullValue
        InvalidValue
        TextFormatError
        NotInLegend
        InvalidBcodeRef
        ErrorBcode
        NotEBZBcode
        InvalidBcode
        NonUniqueId
        IdRefToUndefTable
        IdRefToNotFindTable
        IdRefToNullTable
        IdRefToErrorTable
        IdRefToNotFindRecord
    End Enum
    Sub New(_Status As FieldStatus, Optional _SrcValue As String = "", _
            Optional _TagValue As Object = Nothing)
        Status = _Status
        SrcValue = _SrcValue
        TagValue = _TagValue
    End Sub
End Class
