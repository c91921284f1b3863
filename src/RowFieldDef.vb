' Maps one model attribute to one or more source columns, holding the column names with their
' source indices, and reads and validates each value against the attribute's conditions. Shared
' helpers give the source column types a model field accepts and the target type it converts to.
' ReadFieldValue resolves the applicable conditions, maps missing or null values to Skipped or
' NotExistField according to obligation, then runs the attribute's null and special tests.
Imports MapTools

Class RowFieldDef
    Public AttrDef As AttrProcessingClass
    Public Names As List(Of String)
    ''' <summary>
    ''' Parallel to Names: -1 marks a column absent from the source, and any value below -1 leads to
    ''' ErrorType, as Row and ReadFieldValue interpret them.
    ''' </summary>
    Public indx As List(Of Integer)
    Sub New(_AttrDef As AttrProcessingClass)
        AttrDef = _AttrDef
        Names = New List(Of String)
        indx = New List(Of Integer)
    End Sub
    Enum SrcType
        tStr = 1
        tInt = 2
        tDbl = 4
        tLog = 8
    End Enum
    ''' <summary>
    ''' Under rigorous checking, code, id and numeric attribute fields accept integer or double
    ''' columns, text fields only strings, AttrIdObj all three, AttrAzimuth double then integer,
    ''' AttrMarker only integer, and unlisted types strings. Without it, text fields accept strings,
    ''' the numeric attribute types and AttrIdObj accept all three, and everything else accepts
    ''' integer or double. For example, AttraDbl yields only tStr when rigorous, but tStr, tDbl and
    ''' tInt otherwise.
    ''' </summary>
    Public Shared Function SrcTypeByModelType(ModelType As ModelAttrDef.ModelFieldType, _
                                    FlagRigorousTypeCheck As Boolean) As List(Of SrcType)
        Dim RetV As New List(Of SrcType)
        If FlagRigorousTypeCheck Then
            Select Case ModelType

                Case ModelAttrDef.ModelFieldType.LegLcode, _
                     ModelAttrDef.ModelFieldType.LegBcode, _
                     ModelAttrDef.ModelFieldType.LegIdF, _
                     ModelAttrDef.ModelFieldType.LegTypeF
                    RetV.Add(SrcType.tInt)
                    RetV.Add(SrcType.tDbl)

                Case ModelAttrDef.ModelFieldType.LegIndex, ModelAttrDef.ModelFieldType.LegText, _
                     ModelAttrDef.ModelFieldType.MTText
                    RetV.Add(SrcType.tStr)

                Case ModelAttrDef.ModelFieldType.Id
                    RetV.Add(SrcType.tInt)
                    RetV.Add(SrcType.tDbl)

                Case ModelAttrDef.ModelFieldType.AttrId, ModelAttrDef.ModelFieldType.AttrLcodeRef, _
                    ModelAttrDef.ModelFieldType.AttrIdRef
                    RetV.Add(SrcType.tInt)
                    RetV.Add(SrcType.tDbl)

                Case ModelAttrDef.ModelFieldType.AttrIdObj
                    RetV.Add(SrcType.tInt)
                    RetV.Add(SrcType.tDbl)
                    RetV.Add(SrcType.tStr)

                Case ModelAttrDef.ModelFieldType.AttrCell, ModelAttrDef.ModelFieldType.AttrText
                    RetV.Add(SrcType.tStr)

                Case ModelAttrDef.ModelFieldType.AttrInt, ModelAttrDef.ModelFieldType.AttrDbl
                    RetV.Add(SrcType.tInt)
                    RetV.Add(SrcType.tDbl)

                Case ModelAttrDef.ModelFieldType.AttraDbl
                    RetV.Add(SrcType.tStr)

                Case ModelAttrDef.ModelFieldType.AttrAzimuth
                    RetV.Add(SrcType.tDbl)
                    RetV.Add(SrcType.tInt)

                Case ModelAttrDef.ModelFieldType.AttrMarker
                    RetV.Add(SrcType.tInt)
                Case Else
                    RetV.Add(SrcType.tStr)
            End Select
        Else
            Select Case ModelType
                Case ModelAttrDef.ModelFieldType.AttrCell, ModelAttrDef.ModelFieldType.AttrText, _
                     ModelAttrDef.ModelFieldType.LegIndex, ModelAttrDef.ModelFieldType.LegText, _
                     ModelAttrDef.ModelFieldType.MTText
                    RetV.Add(SrcType.tStr)
                Case ModelAttrDef.ModelFieldType.AttrAzimuth, ModelAttrDef.ModelFieldType.AttrInt, _
                    ModelAttrDef.ModelFieldType.AttrDbl, ModelAttrDef.ModelFieldType.AttraDbl, _
                    ModelAttrDef.ModelFieldType.AttrIdObj

                    RetV.Add(SrcType.tStr)
                    RetV.Add(SrcType.tDbl)
                    RetV.Add(SrcType.tInt)

                Case Else
                    RetV.Add(SrcType.tInt)
                    RetV.Add(SrcType.tDbl)
            End Select
        End If
        Return RetV
    End Function
    Enum TargetType
        Str
        Int
        Dbl
        aDbl
        Log
    End Enum
    ''' <summary>
    ''' Text-like types and AttrIdObj convert to Str, AttrAzimuth and AttrDbl to Dbl, AttraDbl to
    ''' aDbl, and all others, including the legend code fields, to Int.
    ''' </summary>
    Public Shared Function TagTypeByModelType(ModelType As ModelAttrDef.ModelFieldType) _
                                            As TargetType
        Select Case ModelType
            Case ModelAttrDef.ModelFieldType.AttrCell, ModelAttrDef.ModelFieldType.AttrText, _
                 ModelAttrDef.ModelFieldType.LegIndex, ModelAttrDef.ModelFieldType.LegText, _
                 ModelAttrDef.ModelFieldType.MTText, _
                 ModelAttrDef.ModelFieldType.AttrIdObj
                Return TargetType.Str
            Case ModelAttrDef.ModelFieldType.AttrAzimuth, ModelAttrDef.ModelFieldType.AttrDbl
                Return TargetType.Dbl
            Case ModelAttrDef.ModelFieldType.AttraDbl
                Return TargetType.aDbl
            Case Else
                Return TargetType.Int
        End Select
    End Function
    ''' <summary>
    ''' Returns the first condition with the given id, or Nothing for a negative id or when there
    ''' are no conditions.
    ''' </summary>
    Friend Function FindConditionById(IdCondition As Integer) As AddCondition
        If AttrDef.AddConditions IsNot Nothing AndAlso IdCondition >= 0 Then
            For Itn As Integer = 0 To AttrDef.AddConditions.Count - 1
                If AttrDef.AddConditions(Itn).IdCondition = IdCondition Then
                    Return AttrDef.AddConditions(Itn)
                End If
            Next
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' The choice goes in this order. With no conditions, a new optional condition with id -1 is
    ''' returned. A single condition with id below 1 is returned as the default. Without a positive
    ''' Bcode or an EBZ, the first condition is returned. Otherwise the first condition whose id is
    ''' among the groups EBZ gives for Bcode is returned, then the first with id below 1, and
    ''' finally a new optional one. For example, with conditions 0 and 7 and a Bcode only in group
    ''' 7, condition 7 is chosen.
    ''' </summary>
    Friend Function FindConditionByBcode(Optional Bcode As Integer = -1, _
                                    Optional MyEBZ As EBZ = Nothing) As AddCondition
        If AttrDef.AddConditions Is Nothing OrElse AttrDef.AddConditions.Count = 0 _
            Then Return New AddCondition(-1, ModelAddCondition.FieldObligateType.OptionalField, _
            Nothing)
        If AttrDef.AddConditions.Count = 1 AndAlso AttrDef.AddConditions(0).IdCondition < 1 _
            Then Return AttrDef.AddConditions(0)
        If Bcode < 1 OrElse MyEBZ Is Nothing Then Return AttrDef.AddConditions(0)
        Dim gIDs As List(Of Integer) = MyEBZ.GroupIdsByBcode(Bcode)
        For Each Cnd As AddCondition In AttrDef.AddConditions
            If gIDs.Contains(Cnd.IdCondition) Then Return Cnd
        Next
        For Each Cnd As AddCondition In AttrDef.AddConditions
            If Cnd.IdCondition < 1 Then Return Cnd
        Next
        Return New AddCondition(-1, ModelAddCondition.FieldObligateType.OptionalField, _
                                Nothing)
    End Function
    ''' <summary>
    ''' Reads every column of this definition for row jRow in indx order, with the same class
    ''' condition ids for each.
    ''' </summary>
    Public Function ReadMultiFieldValue(SrcFile As dbfTable, jRow As Integer, _
            Optional ClassCondIds As List(Of Integer) = Nothing) As List(Of RowField)

        Dim RetV As New List(Of RowField)
        For iNN As Integer = 0 To indx.Count - 1
            RetV.Add(ReadFieldValue(SrcFile, jRow, iNN, ClassCondIds))
        Next
        Return RetV
    End Function
    ''' <summary>
    ''' ClassCondIds selects the attribute's condition. ClassCondIds1 is matched against the model's
    ''' second condition list: the ids are taken in ClassCondIds1 order, and the first model
    ''' condition carrying the first matching id is used.
    ''' </summary>
    Public Function ReadFieldValue(SrcFile As dbfTable, jRow As Integer, _
            Optional iNN As Integer = 0, Optional ClassCondIds As List(Of Integer) = Nothing, _
            Optional ClassCondIds1 As List(Of Integer) = Nothing) As RowField
        Dim CurCond As AddCondition = AttrDef.SelectCondition(ClassCondIds)
        Dim MyMACnd As ModelAddCondition = Nothing
        If ClassCondIds1 IsNot Nothing AndAlso ClassCondIds1.Count > 0 Then
            Dim modCnds As List(Of ModelAddCondition) _
                = AttrDef.ModelAttr.AddConditions1
            If modCnds IsNot Nothing AndAlso modCnds.Count > 0 Then
                For Each IdCnd As Integer In ClassCondIds1
                    For Each Cnd1 As ModelAddCondition In modCnds
                        If Cnd1.IdCondition = IdCnd Then
                            MyMACnd = Cnd1
                            Exit For
                        End If
                    Next
                    If MyMACnd IsNot Nothing Then Exit For
                Next
            End If
        End If
        ' Without a match, an optional condition with id 0 is used, so the obligation checks below
        ' are decided by CurCond alone.
        If MyMACnd Is Nothing Then MyMACnd = New ModelAddCondition(0, _
                        ModelAddCondition.FieldObligateType.OptionalField, Nothing)
        Dim Indx_inSrcTable = indx(iNN)
        ' A NotUsedField obligation from either condition gives Skipped before anything else is
        ' checked, even for a missing or mistyped column.
        If CurCond.FieldObligate = ModelAddCondition.FieldObligateType.NotUsedField _
                    OrElse MyMACnd.FieldObligate = ModelAddCondition.FieldObligateType.NotUsedField _
                Then
            Return New RowField(RowField.FieldStatus.Skipped)
        End If
        ' A missing column (-1) is reported only when either condition makes the field obligatory;
        ' lower indices always give ErrorType.
        If Indx_inSrcTable < 0 Then
            Dim _status As RowField.FieldStatus
            If Indx_inSrcTable = -1 Then
                If CurCond.FieldObligate = ModelAddCondition.FieldObligateType.ObligateField _
                            OrElse MyMACnd.FieldObligate = ModelAddCondition.FieldObligateType.ObligateField Then
                    _status = RowField.FieldStatus.NotExistField
                Else
                    _status = RowField.FieldStatus.Skipped
                End If
            Else
                _status = RowField.FieldStatus.ErrorType
            End If
            Return New RowField(_status)
        End If
        ' Reads from the dbf at the source index, using the model field type and the attribute's
        ' FlagSplLcode setting.
        Dim FldValue As RowField = _
               SrcFile.dbf.ReadFieldValue(Indx_inSrcTable, jRow, _
                   AttrDef.ModelAttr.FieldModelType, AttrDef.FlagSplLcode)
        ' Only OK values go through the attribute's null test. A NullValue, whether from the read
        ' or from that test, becomes NotExistField when either condition is obligatory, and
        ' Skipped otherwise.
        If FldValue.Status = RowField.FieldStatus.OK Then AttrDef.NullValueTest(FldValue)
        If FldValue.Status = RowField.FieldStatus.NullValue Then
            If CurCond.FieldObligate = ModelAddCondition.FieldObligateType.ObligateField _
                        OrElse MyMACnd.FieldObligate = ModelAddCondition.FieldObligateType.ObligateField Then
                FldValue.Status = RowField.FieldStatus.NotExistField
            Else
                FldValue.Status = RowField.FieldStatus.Skipped
            End If
        End If
        ' A NullField condition requires the field to be empty, so a present value becomes
        ' NotNullValue.
        If FldValue.Status = RowField.FieldStatus.OK Then
            If CurCond.FieldObligate = ModelAddCondition.FieldObligateType.NullField _
                     OrElse MyMACnd.FieldObligate = ModelAddCondition.FieldObligateType.NullField Then

                FldValue.Status = RowField.FieldStatus.NotNullValue
            End If
        End If
        ' The attribute's special test runs last, only with CurCond, and only when every
        ' obligation rule has left the value OK.
        If FldValue.Status = RowField.FieldStatus.OK Then
            AttrDef.SplTest(FldValue, CurCond)
        End If
        Return FldValue
    End Function

End Class
