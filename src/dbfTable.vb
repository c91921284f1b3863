''' <summary>
''' Loads one attribute table from a DBF file, checks its columns and rows against a model field
''' list, and collects errors at several levels. The flow is New, then Process: Process calls Open,
''' which maps each model field to DBF column indexes and checks types; then ReadRows, which builds
''' a Row per record, flags duplicate IDs and resolves ID references; then PostOpenErrors and
''' PostReadErrors, which turn these statuses into errors; and finally Close. In each
''' RowFieldDef.indx list, a value of 0 or more is a DBF column, -1 means the column is absent and
''' -2 means its DBF type is wrong; most status and reporting code branches on these three cases.
''' Rows stays Nothing until ReadRows or an empty-table Process runs, so row accessors need one of
''' these first. Reference checks raise kRefs on rows of the added tables, and NotRefErrors reads
''' that count later.
''' </summary>
Friend Class dbfTable
    Public ReadOnly Property IsUniqueID As Boolean
        Get
            ' IDs are expected to be unique except for the two table types listed, which allow
            ' repeated IDs; ReadRows runs its duplicate-ID test only when this is True.
            Select Case TableType
                Case ModelDef.TbType.AddTB_WithNotUniqueID, ModelDef.TbType.CompTB
                    Return False
                Case Else
                    Return True
            End Select
        End Get
    End Property

    Public Enum TabStatusType
        OK
        NotFound
        Empty
    End Enum

    ''' <summary>
    ''' Remains NotFound until Open runs, then becomes OK when the file has records, Empty when it
    ''' has none, or NotFound when it could not be opened.
    ''' </summary>
    Public TabStatus As TabStatusType = TabStatusType.NotFound
    Public ErrStatus As myError.MyErrLevel = myError.MyErrLevel.NoError

    ''' <summary>
    ''' The DBF reader is created in the constructor with the DOS and numeric-format flags but is
    ''' opened only by Open and released by Close.
    ''' </summary>
    Friend dbf As dBF
    Friend FlagDos As Boolean
    Friend FlagRusNum As Boolean
    Friend FlagRigorousTypeCheck As Boolean
    Friend TableType As ModelDef.TbType
    ''' <summary>
    ''' Holds one entry per model attribute, in the order passed to the constructor. Open may remove
    ''' entries, so positions are only stable after Open.
    ''' </summary>
    Public FieldsDef As List(Of RowFieldDef)
    Public MyEBZ As EBZ
    Public MyLegend As LegendTable

    Public ReadOnly Property IsOpened As Boolean
        Get
            IsOpened = dbf.isOpened
        End Get
    End Property

    Public ReadOnly Property kDbfRows As Integer
        Get
            Return dbf.kRows
        End Get
    End Property


    ''' <summary>
    ''' Returns the position of the first field whose role is Classifying, or -1 if there is none.
    ''' The list is scanned again on each call.
    ''' </summary>
    Public ReadOnly Property ClassFieldIndex As Integer
        Get
            For i As Integer = 0 To FieldsDef.Count - 1
                If FieldsDef(i).AttrDef.ModelAttr.FieldRole = ModelAttrDef.FieldRoleType.Classifying Then Return i
            Next
            Return -1
        End Get
    End Property

    Public ReadOnly Property ClassFieldIndex1 As Integer
        Get
            For i As Integer = 0 To FieldsDef.Count - 1
                If FieldsDef(i).AttrDef.ModelAttr.FieldRole = ModelAttrDef.FieldRoleType.Classifying1 Then Return i
            Next
            Return -1
        End Get
    End Property

    Public ReadOnly Property IdentFieldIndex As Integer
        Get
            For i As Integer = 0 To FieldsDef.Count - 1
                If FieldsDef(i).AttrDef.ModelAttr.FieldRole = ModelAttrDef.FieldRoleType.Identifying Then Return i
            Next
            Return -1
        End Get
    End Property

    ''' <summary>
    ''' Default property, so table("name") returns the field position. Matching ignores case because
    ''' both sides are upper-cased, the first match wins, and the result is -1 when no field has
    ''' that name.
    ''' </summary>
    Default Public ReadOnly Property FieldIndex(FieldName As String) As Integer
        Get
            Dim FieldName1 As String = FieldName.ToUpper()
            For i As Integer = 0 To FieldsDef.Count - 1
                If FieldName1 = FieldsDef(i).AttrDef.ModelAttr.Name.ToUpper() Then Return i
            Next
            Return -1
        End Get
    End Property

    ''' <summary>
    ''' Derives the status only from how the column was mapped in Open (indx 0 or more is OK, -1 is
    ''' NotExistField, -2 is ErrorType), not from any row data, so the value part is always Nothing.
    ''' </summary>
    Public ReadOnly Property FieldStatus(iField As Integer, Optional iNN As Integer = 0) As FieldName_Status_Value
        Get
            Dim NewStatus As RowField.FieldStatus
            If FieldsDef(iField).indx(iNN) >= 0 Then
                NewStatus = RowField.FieldStatus.OK
            ElseIf FieldsDef(iField).indx(iNN) = -1 Then
                NewStatus = RowField.FieldStatus.NotExistField
            Else
                NewStatus = RowField.FieldStatus.ErrorType
            End If
            Return New FieldName_Status_Value(FieldsDef(iField).Names(iNN), NewStatus, Nothing)
        End Get
    End Property

    Public ReadOnly Property FieldStatus(FieldName As String, Optional iNN As Integer = 0) As FieldName_Status_Value
        Get
            Return FieldStatus(FieldIndex(FieldName), iNN)
        End Get
    End Property

    ''' <summary>
    ''' Builds the same status as FieldStatus for every numbered sub-column of a multi-field, one
    ''' entry for each slot that Open created, gaps included.
    ''' </summary>
    Public ReadOnly Property MultiFieldStatus(iField As Integer) As List(Of FieldName_Status_Value)
        Get
            Dim Atts As New List(Of FieldName_Status_Value)
            Dim NewStatus As RowField.FieldStatus
            For iNN As Integer = 0 To FieldsDef(iField).indx.Count - 1
                If FieldsDef(iField).indx(iNN) >= 0 Then
                    NewStatus = RowField.FieldStatus.OK
                ElseIf FieldsDef(iField).indx(iNN) = -1 Then
                    NewStatus = RowField.FieldStatus.NotExistField
                Else
                    NewStatus = RowField.FieldStatus.ErrorType
                End If
                Atts.Add(New FieldName_Status_Value(FieldsDef(iField).Names(iNN), NewStatus, Nothing))
            Next
            Return Atts
        End Get
    End Property

    Public ReadOnly Property MultiFieldStatus(FieldName As String) As List(Of FieldName_Status_Value)
        Get
            Return MultiFieldStatus(FieldIndex(FieldName))
        End Get
    End Property

    ''' <summary>
    ''' Reads from Rows, so it is valid only after ReadRows; iNN selects the sub-column of a
    ''' multi-field and is 0 for ordinary fields.
    ''' </summary>
    Public ReadOnly Property FieldValue(nstr As Integer, iField As Integer, Optional iNN As Integer = 0) As FieldName_Status_Value
        Get
            Dim RowFld As RowField = Rows(nstr).Fields(iField)(iNN)
            Return New FieldName_Status_Value(FieldsDef(iField).Names(iNN), RowFld.Status, RowFld.TagValue)
        End Get
    End Property

    Public ReadOnly Property FieldValue(nstr As Integer, FieldName As String, Optional iNN As Integer = 0) As FieldName_Status_Value
        Get
            Return FieldValue(nstr, FieldIndex(FieldName), iNN)
        End Get
    End Property

    Public ReadOnly Property MultiFieldValue(nstr As Integer, iField As Integer) As List(Of FieldName_Status_Value)
        Get
            Dim RowFld As RowField
            Dim Atts As New List(Of FieldName_Status_Value)
            For iNN As Integer = 0 To FieldsDef(iField).Names.Count - 1
                RowFld = Rows(nstr).Fields(iField)(iNN)
                Atts.Add(New FieldName_Status_Value(FieldsDef(iField).Names(iNN), RowFld.Status, RowFld.TagValue))
            Next
            Return Atts
        End Get
    End Property

    Public ReadOnly Property MultiFieldValue(nstr As Integer, FieldName As String) As List(Of FieldName_Status_Value)
        Get
            Return MultiFieldValue(nstr, FieldIndex(FieldName))
        End Get
    End Property

    ''' <summary>
    ''' Builds pairs of ID and row index from sub-column 0 of the field. With FlagOnlyOK set, rows
    ''' whose value status is not OK are left out, so a bad value never reaches the CInt conversion.
    ''' SortID orders the pairs by ID, and the duplicate test in ReadRows needs that order.
    ''' </summary>
    Public ReadOnly Property GetIdList(iField As Integer, Optional SortID As Boolean = False, Optional FlagOnlyOK As Boolean = True) As Id_nstr_list
        Get

            Dim FL As New Id_nstr_list
            For i As Integer = 0 To Rows.Count - 1
                If (Not FlagOnlyOK) OrElse Rows(i).Fields(iField)(0).Status = RowField.FieldStatus.OK Then
                    FL.Els.Add(New Id_nstr(CInt(Rows(i).Fields(iField)(0).TagValue), i))
                End If
            Next
            If SortID Then FL.SortById()
            Return FL
        End Get
    End Property

    ''' <summary>
    ''' Performs the same case-insensitive lookup as FieldIndex but returns Nothing instead of a
    ''' list when no field has that name.
    ''' </summary>
    Public ReadOnly Property GetIdList(FieldName As String, Optional SortID As Boolean = False, Optional FlagOnlyOK As Boolean = True) As Id_nstr_list
        Get
            Dim FieldName1 As String = FieldName.ToUpper()
            For i As Integer = 0 To FieldsDef.Count - 1
                If FieldName1 = FieldsDef(i).AttrDef.ModelAttr.Name.ToUpper() Then
                    Return GetIdList(i, SortID, FlagOnlyOK)
                End If
            Next
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Linear search over the added tables that returns the first one with a matching Id, or
    ''' Nothing; ProcessReference turns Nothing into IdRefToUndefTable.
    ''' </summary>
    Public ReadOnly Property FindAddTableByID(TableID As Integer) As AddDbfTable
        Get
            If AddTables IsNot Nothing Then
                For i As Integer = 0 To AddTables.Count - 1
                    If AddTables(i).Id = TableID Then
                        Return AddTables(i)
                    End If
                Next
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' These cached role positions stay -1 until Open sets them from the role properties, after the
    ''' field list has been trimmed.
    ''' </summary>
    Friend ClassifyingIndx As Integer = -1
    Friend ClassifyingIndx1 As Integer = -1
    Public Rows As List(Of Row)
    Public IdentifyingIndx As Integer = -1
    Public AddTables As List(Of AddDbfTable)

    ''' <summary>
    ''' Creates one RowFieldDef per attribute and the DBF reader but opens no file, so column
    ''' mapping and rows wait for Process. A missing added-table list is replaced by an empty one,
    ''' which lets FindAddTableByID iterate without a null check.
    ''' </summary>
    Public Sub New(ByVal FilePath As String, ByVal _FlagDos As Boolean, ByVal _FlagRusNum As Boolean, ByVal _FlagRigorousTypeCheck As Boolean,
                   ByVal _TableType As ModelDef.TbType, ByVal _Attrs As List(Of AttrProcessingClass), ByVal _MyEBZ As EBZ,
                   Optional ByVal _MyLegend As LegendTable = Nothing,
                   Optional ByVal _AddTables As List(Of AddDbfTable) = Nothing)
        FlagDos = _FlagDos
        FlagRusNum = _FlagRusNum
        FlagRigorousTypeCheck = _FlagRigorousTypeCheck
        dbf = New dBF(FilePath, FlagDos, FlagRusNum)
        TableType = _TableType
        MyEBZ = _MyEBZ
        MyLegend = _MyLegend
        FieldsDef = New List(Of RowFieldDef)
        For i As Integer = 0 To _Attrs.Count - 1
            FieldsDef.Add(New RowFieldDef(_Attrs(i)))
        Next
        Rows = Nothing
        ClassifyingIndx = -1
        ClassifyingIndx1 = -1
        IdentifyingIndx = -1
        AddTables = _AddTables
        If AddTables Is Nothing Then AddTables = New List(Of AddDbfTable)
    End Sub

    ''' <summary>
    ''' Close is called after every branch, so the file is released even when it was not found or
    ''' had no records.
    ''' </summary>
    Friend Sub Process(ByVal Errors As MyErrors, testLevel As myError.MyTestLevel, FlagRigorousTypeCheck As Boolean)


        Open(FlagRigorousTypeCheck)
        Select Case TabStatus
            Case dbfTable.TabStatusType.NotFound
                Errors.AddError(New myError(testLevel, myError.MyErrLevel.FatalError, myError.MyErrType.NotOpenedTable, ""))
            Case dbfTable.TabStatusType.Empty
                ' Sets an empty row list so that later row loops run zero times instead of failing
                ' on Nothing; an empty file is a fatal error only for the three legend table
                ' types.
                Rows = New List(Of Row)
                If TableType = ModelDef.TbType.LegendWithIndex OrElse TableType = ModelDef.TbType.LegendWithIndexAndIDF OrElse TableType = ModelDef.TbType.LegendWithoutAddFields Then
                    Errors.AddError(New myError(testLevel, myError.MyErrLevel.FatalError, myError.MyErrType.EmptyLegendFile, ""))
                End If
            Case dbfTable.TabStatusType.OK
                ReadRows()

                ' PostOpenErrors reports column-level problems once and returns those columns, so
                ' that PostReadErrors does not repeat them for every row.
                Dim SkipFields As FieldCompoundIndexes = PostOpenErrors(Errors, testLevel)
                PostReadErrors(Errors, testLevel, SkipFields)
        End Select
        Close()
    End Sub

    ''' <summary>
    ''' Maps each row to a class ID through its classifying code. When rows have not been read,
    ''' there is no classifying field, or the legend is missing or not opened OK, an empty OID set
    ''' is returned.
    ''' </summary>
    Friend Function SetOIDs() As OIDsClassification
        Dim OIDs = New OIDsClassification(0, "OID")
        If Rows Is Nothing OrElse ClassifyingIndx < 0 OrElse MyLegend Is Nothing OrElse MyLegend.TabStatus <> dbfTable.TabStatusType.OK Then Return OIDs

        OIDs.kRecs = kDbfRows
        OIDs.AttrName = "OID"
        For i As Integer = 0 To kDbfRows - 1
            ' Example: a row whose classifying value is OK with lcode 12 is looked up in the
            ' legend to get its bcode, that bcode is looked up in the legend's EBZ, and if an
            ' element exists its BcodeClassId is recorded against the row index. Rows whose bcode
            ' has no EBZ element are left out.
            Dim F As RowField = GetFieldValue(i, ClassifyingIndx, 0)
            If F.Status = RowField.FieldStatus.OK Then
                Dim lcode As Integer = CInt(F.TagValue)
                Dim bcode As Integer = MyLegend.BcodeByLcode(lcode)
                Dim EBZel As EBZel = MyLegend.MyEBZ.EBZelByBcode(bcode)
                If EBZel IsNot Nothing Then OIDs.Add(EBZel.BcodeClassId, i)
            End If
        Next
        Return OIDs
    End Function


    Friend Function Open(ByVal FlagRigorousTypeCheck As Boolean) As TabStatusType

        ' Field mapping happens only when the file opens; otherwise the definitions keep whatever
        ' indx lists they had and the status becomes NotFound.
        If dbf.Open() Then
            'Получение списка полей
            'Drop AttrId-fields
            For i As Integer = FieldsDef.Count - 1 To 0 Step -1
                Dim F As RowFieldDef = FieldsDef(i)
                If F.AttrDef.ModelAttr.FieldModelType = ModelAttrDef.ModelFieldType.AttrId AndAlso Not F.AttrDef.ModelAttr.MultiField Then
                    If (F.AttrDef.AddConditions Is Nothing OrElse F.AttrDef.AddConditions.Count = 0 OrElse (F.AttrDef.AddConditions.Count = 1 AndAlso F.AttrDef.AddConditions(0).IdCondition = 0 AndAlso F.AttrDef.AddConditions(0).FieldObligate = ModelAddCondition.FieldObligateType.OptionalField)) AndAlso dbf.FindAttr(F.AttrDef.ModelAttr.Name) = -1 Then
                        FieldsDef.RemoveAt(i)
                    End If
                End If
            Next
            For i As Integer = 0 To FieldsDef.Count - 1
                Dim F As RowFieldDef = FieldsDef(i)
                Dim SrcT As List(Of RowFieldDef.SrcType) = RowFieldDef.SrcTypeByModelType(F.AttrDef.ModelAttr.FieldModelType, FlagRigorousTypeCheck)
                F.indx = New List(Of Integer)
                F.Names = New List(Of String)
                ' A multi-field is looked up as Name1 to Name99. Gaps before a found column are
                ' filled with the name and -1, so slot k-1 always stands for Name k. Example: when
                ' only Name1 and Name3 exist, Names is Name1, Name2, Name3 and indx is column, -1,
                ' column. Names after the last found column get no slot, and with none found both
                ' lists stay empty.
                If F.AttrDef.ModelAttr.MultiField Then
                    Dim j As Integer = 0
                    For k As Integer = 1 To 99
                        Dim nam As String = F.AttrDef.ModelAttr.Name & Trim(Str(k))
                        Dim ii As Integer = dbf.FindAttr(nam)
                        If ii >= 0 Then
                            If j + 1 <> k Then
                                For q As Integer = (j + 1) To (k - 1)
                                    F.Names.Add(F.AttrDef.ModelAttr.Name & Trim(Str(q)))
                                    F.indx.Add(-1)
                                Next
                            End If
                            j = k
                            F.Names.Add(nam)
                            F.indx.Add(ii)
                        End If
                    Next
                Else
                    F.Names.Add(F.AttrDef.ModelAttr.Name)
                    F.indx.Add(dbf.FindAttr(F.AttrDef.ModelAttr.Name))
                End If

                ' Each existing column must match one of the source types allowed for the model
                ' type, a list that can depend on FlagRigorousTypeCheck. A column with no match is
                ' marked -2 but keeps its slot, so PostOpenErrors can report it by name.
                For j As Integer = 0 To F.indx.Count - 1
                    If F.indx(j) <> -1 Then
                        Dim FlagTypeOK As Boolean = False

                        For k As Integer = 0 To SrcT.Count - 1
                            Select Case SrcT(k)
                                Case RowFieldDef.SrcType.tStr
                                    If dbf.Fields(F.indx(j)).FieldType = MapTools.ShapeLib.DBFFieldType.FTString Then
                                        FlagTypeOK = True
                                        Exit For
                                    End If
                                Case RowFieldDef.SrcType.tInt
                                    If dbf.Fields(F.indx(j)).FieldType = MapTools.ShapeLib.DBFFieldType.FTInteger Then
                                        FlagTypeOK = True
                                        Exit For
                                    End If
                                Case RowFieldDef.SrcType.tDbl
                                    If dbf.Fields(F.indx(j)).FieldType = MapTools.ShapeLib.DBFFieldType.FTDouble Then
                                        FlagTypeOK = True
                                        Exit For
                                    End If
                                Case RowFieldDef.SrcType.tLog
                                    If dbf.Fields(F.indx(j)).FieldType = MapTools.ShapeLib.DBFFieldType.FTLogical Then
                                        FlagTypeOK = True
                                        Exit For
                                    End If
                            End Select
                        Next
                        If Not FlagTypeOK Then
                            F.indx(j) = -2
                        End If
                    End If
                Next
            Next
            ' The role positions are computed here, after the removals above, because removing
            ' fields shifts positions.
            ClassifyingIndx = ClassFieldIndex
            ClassifyingIndx1 = ClassFieldIndex1
            IdentifyingIndx = IdentFieldIndex

            If kDbfRows > 0 Then
                TabStatus = TabStatusType.OK
            Else
                TabStatus = TabStatusType.Empty
            End If
        Else
            TabStatus = TabStatusType.NotFound
        End If
        Return TabStatus
    End Function

    ''' <summary>
    ''' Reports column-level problems. A wrong type is always an error. A missing column is an error
    ''' only when the field has exactly one condition with IdCondition 0 that makes it obligate.
    ''' Legend and code-reference fields are fatal, all others are ServeError.
    ''' </summary>
    Friend Function PostOpenErrors(ByVal Errors As MyErrors, testLevel As myError.MyTestLevel) As FieldCompoundIndexes
        Dim SkipFields As New FieldCompoundIndexes
        For i1 As Integer = 0 To FieldsDef.Count - 1
            Dim ErrL As myError.MyErrLevel
            Select Case FieldsDef(i1).AttrDef.ModelAttr.FieldModelType
                Case ModelAttrDef.ModelFieldType.AttrLcodeRef, ModelAttrDef.ModelFieldType.LegLcode, ModelAttrDef.ModelFieldType.LegBcode
                    ErrL = myError.MyErrLevel.FatalError
                Case Else
                    ErrL = myError.MyErrLevel.ServeError
            End Select

            For i2 As Integer = 0 To FieldsDef(i1).indx.Count - 1
                If FieldsDef(i1).indx(i2) = -2 Then
                    Errors.AddError(New myError(testLevel, ErrL, myError.MyErrType.InvalidFieldType, FieldsDef(i1).Names(i2)))
                    SkipFields.Add(i1, i2)
                ElseIf FieldsDef(i1).indx(i2) = -1 Then
                    Dim Conditions As List(Of AddCondition) = FieldsDef(i1).AttrDef.AddConditions
                    ' A missing column that is optional or has other conditions is not reported
                    ' and is not skipped, so its per-row statuses can still be reported by
                    ' PostReadErrors.
                    If Conditions IsNot Nothing AndAlso Conditions.Count = 1 AndAlso Conditions(0).IdCondition = 0 AndAlso Conditions(0).FieldObligate = ModelAddCondition.FieldObligateType.ObligateField Then
                        Errors.AddError(New myError(testLevel, ErrL, myError.MyErrType.MissingField, FieldsDef(i1).Names(i2)))
                        SkipFields.Add(i1, i2)
                    End If
                End If
            Next
        Next
        Return SkipFields
    End Function

    ''' <summary>
    ''' Reports each row's field statuses one level below PostOpenErrors: ServeError for legend and
    ''' code-reference fields, Warning for the rest. Each error carries the row index, and each
    ''' sub-column listed in SkipFields is left out.
    ''' </summary>
    Friend Sub PostReadErrors(ByVal Errors As MyErrors, testLevel As myError.MyTestLevel, ByVal SkipFields As FieldCompoundIndexes)
        For i1 As Integer = 0 To FieldsDef.Count - 1
            Dim ErrL As myError.MyErrLevel
            Select Case FieldsDef(i1).AttrDef.ModelAttr.FieldModelType
                Case ModelAttrDef.ModelFieldType.AttrLcodeRef, ModelAttrDef.ModelFieldType.LegLcode, ModelAttrDef.ModelFieldType.LegBcode
                    ErrL = myError.MyErrLevel.ServeError
                Case Else
                    ErrL = myError.MyErrLevel.Warning
            End Select

            For i2 As Integer = 0 To FieldsDef(i1).indx.Count - 1
                If Not SkipFields.Contains(i1, i2) Then
                    Dim AttrName As String = FieldsDef(i1).Names(i2)
                    For i3 As Integer = 0 To kDbfRows - 1
                        Dim F As RowField = GetFieldValue(i3, i1, i2)
                        Select Case F.Status
                            ' These statuses are not errors and produce no entry; each other
                            ' status maps to the error type with the matching name.
                            Case RowField.FieldStatus.NotProcessed, RowField.FieldStatus.OK, RowField.FieldStatus.Skipped
                            Case RowField.FieldStatus.NotExistField
                                Errors.AddError(New sError(testLevel, ErrL, myError.MyErrType.MissingField, AttrName, i3))
                            Case RowField.FieldStatus.ErrorType
                                Errors.AddError(New sError(testLevel, ErrL, myError.MyErrType.InvalidFieldType, AttrName, i3))
                            Case RowField.FieldStatus.NullValue
                                Errors.AddError(New sError(testLevel, ErrL, myError.MyErrType.NullValue, AttrName, i3))
                            Case RowField.FieldStatus.NotNullValue
                                Errors.AddError(New sError(testLevel, ErrL, myError.MyErrType.NotNullValue, AttrName, i3))
                            Case RowField.FieldStatus.ErrorValue
                                Errors.AddError(New sError(testLevel, ErrL, myError.MyErrType.ErrorValue, AttrName, i3))
                            Case RowField.FieldStatus.InvalidValue
                                Errors.AddError(New sError(testLevel, ErrL, myError.MyErrType.InvalidValue, AttrName, i3))
                            Case RowField.FieldStatus.TextFormatError
                                Errors.AddError(New sError(testLevel, ErrL, myError.MyErrType.TextFormatError, AttrName, i3))
                            Case RowField.FieldStatus.NotInLegend
                                Errors.AddError(New sError(testLevel, ErrL, myError.MyErrType.NotInLegend, AttrName, i3))
                            Case RowField.FieldStatus.InvalidBcodeRef
                                Errors.AddError(New sError(testLevel, ErrL, myError.MyErrType.InvalidBcodeRef, AttrName, i3))
                            Case RowField.FieldStatus.ErrorBcode
                                Errors.AddError(New sError(testLevel, ErrL, myError.MyErrType.ErrorBcode, AttrName, i3))
                            Case RowField.FieldStatus.NotEBZBcode
                                Errors.AddError(New sError(testLevel, ErrL, myError.MyErrType.Bcode_MissingInEBZ, AttrName, i3))
                            Case RowField.FieldStatus.InvalidBcode
                                Errors.AddError(New sError(testLevel, ErrL, myError.MyErrType.Bcode_InvalidReference, AttrName, i3))
                            Case RowField.FieldStatus.NonUniqueId
                                Errors.AddError(New sError(testLevel, ErrL, myError.MyErrType.NonUniqueId, AttrName, i3))
                            Case RowField.FieldStatus.IdRefToUndefTable
                                Errors.AddError(New sError(testLevel, ErrL, myError.MyErrType.IdRefToUndefTable, AttrName, i3))
                            Case RowField.FieldStatus.IdRefToNotFindTable
                                Errors.AddError(New sError(testLevel, ErrL, myError.MyErrType.IdRefToNotFindTable, AttrName, i3))
                            Case RowField.FieldStatus.IdRefToNullTable
                                Errors.AddError(New sError(testLevel, ErrL, myError.MyErrType.IdRefToNullTable, AttrName, i3))
                            Case RowField.FieldStatus.IdRefToErrorTable
                                Errors.AddError(New sError(testLevel, ErrL, myError.MyErrType.IdRefToErrorTable, AttrName, i3))
                            Case RowField.FieldStatus.IdRefToNotFindRecord
                                Errors.AddError(New sError(testLevel, ErrL, myError.MyErrType.IdRefToNotFindRecord, AttrName, i3))
                        End Select

                    Next
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' A row whose ID value is OK but that no other table's reference reached (kRefs is 0) gets a
    ''' warning. The count is raised by other tables' ProcessReference, so this must run after those
    ''' tables are read. The check does nothing when rows are not read or there is no identifying
    ''' field.
    ''' </summary>
    Friend Sub NotRefErrors(ByVal Errors As MyErrors, testLevel As myError.MyTestLevel)
        Dim ErrL As myError.MyErrLevel = myError.MyErrLevel.Warning
        If Rows Is Nothing OrElse IdentifyingIndx < 0 Then Exit Sub
        For i As Integer = 0 To Rows.Count - 1
            Dim F As RowField = GetFieldValue(i, IdentifyingIndx, 0)
            If F.Status = RowField.FieldStatus.OK AndAlso Rows(i).kRefs = 0 Then
                Errors.AddError(New sError(testLevel, ErrL, myError.MyErrType.NotExternalRef, "", i))
            End If
        Next
    End Sub

    Friend Sub Close()
        dbf.Close()
    End Sub

    ''' <summary>
    ''' Returns True when any row has errors. Duplicate marking and reference checks change field
    ''' statuses in place, so they run after all rows are built and before callers read the
    ''' statuses.
    ''' </summary>
    Friend Function ReadRows() As Boolean
        Rows = New List(Of Row)
        For nstr As Integer = 0 To kDbfRows - 1
            Rows.Add(ReadRow(nstr))
        Next

        ' The duplicate test is skipped for table types that allow repeated IDs, when no field
        ' identifies rows, or when the ID column is absent or has the wrong type.
        If IsUniqueID AndAlso IdentifyingIndx >= 0 AndAlso FieldsDef(IdentifyingIndx).indx(0) >= 0 Then
            'Ищем дубли в поле значения ID
            Dim LI As Id_nstr_list = GetIdList(IdentifyingIndx, True, True)
            ' The IDs are sorted, so UniqueTest can group equal IDs. In each group the first row
            ' index keeps its OK status and every later one is marked NonUniqueId. Example: ID 5
            ' on rows 2, 7 and 9 marks rows 7 and 9.
            Dim DupGroups As IdGroups = LI.UniqueTest()
            DupGroups.SortNstrs()
            If Not DupGroups.IsNull Then
                For Each IDgr As IdGroup In DupGroups.Els
                    For ii As Integer = 1 To IDgr.nstrs.Count - 1
                        Dim kk As Integer = IDgr.nstrs(ii)
                        SetFieldValueStatus(RowField.FieldStatus.NonUniqueId, kk, IdentifyingIndx, 0)
                    Next
                Next
            End If
        End If

        'Processing Links Between Tables
        For i = 0 To FieldsDef.Count - 1
            Dim FDD As RowFieldDef = FieldsDef(i)
            ' ID-reference fields point to the added table named by their model RefTableID; LegIdF
            ' fields always use added table 0. Only fields whose first sub-column exists are
            ' checked.
            If FDD.AttrDef.ModelAttr.FieldModelType = ModelAttrDef.ModelFieldType.AttrIdRef OrElse FDD.AttrDef.ModelAttr.FieldModelType = ModelAttrDef.ModelFieldType.LegIdF _
                OrElse FDD.AttrDef.ModelAttr.FieldModelType = ModelAttrDef.ModelFieldType.LegIdF Then
                If FDD.indx(0) >= 0 Then
                    Dim RefTableID As Integer
                    If FDD.AttrDef.ModelAttr.FieldModelType = ModelAttrDef.ModelFieldType.AttrIdRef Then
                        RefTableID = CType(FDD.AttrDef.ModelAttr, ModelAttrIdRefFieldDef).RefTableID
                    Else
                        RefTableID = 0
                    End If
                    Dim RefAddTable As AddDbfTable = FindAddTableByID(RefTableID)
                    ProcessReference(i, RefAddTable)
                End If
            End If
        Next

        For i As Integer = 0 To kDbfRows - 1
            If Rows(i).RowWithErrors = True Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' The classifying fields are read first because their codes decide the bcode groups that are
    ''' passed to every other field's read. A field already marked ErrorType in the new Row is not
    ''' read.
    ''' </summary>
    Friend Function ReadRow(nstr As Integer) As Row

        Dim NewRow As New Row(nstr, Me)

        Dim ListBcodes As List(Of Integer) = New List(Of Integer)
        Dim bcodeByLcode As Integer = 0
        If ClassFieldIndex >= 0 AndAlso NewRow.Fields(ClassFieldIndex)(0).Status <> RowField.FieldStatus.ErrorType Then
            NewRow.Fields(ClassFieldIndex)(0) = FieldsDef(ClassFieldIndex).ReadFieldValue(Me, nstr, 0, ListBcodes, Nothing)
            ' A value of -1 or a non-OK status leaves bcode 0. A LegBcode field gives the bcode
            ' directly. An lcode reference is converted through the legend, and Math.Max turns any
            ' negative lookup result into 0.
            If NewRow.Fields(ClassFieldIndex)(0).Status = RowField.FieldStatus.OK AndAlso NewRow.Fields(ClassFieldIndex)(0).TagValue <> -1 Then
                If TypeOf FieldsDef(ClassFieldIndex).AttrDef Is LegBcodeFieldDef Then
                    bcodeByLcode = CInt(NewRow.Fields(ClassFieldIndex)(0).TagValue)
                ElseIf TypeOf FieldsDef(ClassFieldIndex).AttrDef Is AttrLcodeRefFieldDef Then

                    If MyLegend Is Nothing Then
                        bcodeByLcode = 0
                    Else
                        bcodeByLcode = Math.Max(0, MyLegend.BcodeByLcode(CInt(NewRow.Fields(ClassFieldIndex)(0).TagValue)))
                    End If
                End If
            End If
        End If

        ' Bcode 0 means there is no group to check against, so an empty list is passed; otherwise
        ' the EBZ supplies the group IDs for that bcode.
        If bcodeByLcode = 0 Then
            ListBcodes = New List(Of Integer)
        Else
            ListBcodes = MyEBZ.GroupIdsByBcode(bcodeByLcode)
        End If


        Dim ListBcodes1 As List(Of Integer) = New List(Of Integer)
        bcodeByLcode = 0
        ' The second classifying field is handled the same way, but only an lcode reference
        ' produces a bcode, and the resulting list is passed to the other fields as their second
        ' group list.
        If ClassFieldIndex1 >= 0 AndAlso NewRow.Fields(ClassFieldIndex1)(0).Status <> RowField.FieldStatus.ErrorType Then
            NewRow.Fields(ClassFieldIndex1)(0) = FieldsDef(ClassFieldIndex1).ReadFieldValue(Me, nstr, 0, ListBcodes, Nothing)
            If NewRow.Fields(ClassFieldIndex1)(0).Status = RowField.FieldStatus.OK AndAlso TypeOf FieldsDef(ClassFieldIndex1).AttrDef Is AttrLcodeRefFieldDef Then

                If MyLegend Is Nothing Then
                    bcodeByLcode = 0
                Else
                    bcodeByLcode = Math.Max(0, MyLegend.BcodeByLcode(CInt(NewRow.Fields(ClassFieldIndex1)(0).TagValue)))
                End If
            End If
        End If

        If bcodeByLcode = 0 Then
            ListBcodes1 = New List(Of Integer)
        Else
            ListBcodes1 = MyEBZ.GroupIdsByBcode(bcodeByLcode)
        End If

        ' Every other field and each of its sub-columns is read with both group lists. The
        ' classifying fields are left out because they were already read above.
        For i As Integer = 0 To FieldsDef.Count - 1
            If i <> ClassFieldIndex AndAlso i <> ClassFieldIndex1 Then
                For j As Integer = 0 To NewRow.Fields(i).Count - 1
                    If NewRow.Fields(i)(j).Status <> RowField.FieldStatus.ErrorType Then
                        NewRow.Fields(i)(j) = FieldsDef(i).ReadFieldValue(Me, nstr, j, ListBcodes, ListBcodes1)
                    End If
                Next
            End If
        Next
        Return NewRow
    End Function

    Public Function GetFieldValue(nstr As Integer, iField As Integer, Optional iNN As Integer = 0) As RowField
            Return Rows(nstr).Fields(iField)(iNN)
    End Function

    Public Function GetFieldValue(nstr As Integer, FieldName As String, Optional iNN As Integer = 0) As RowField
            Return GetFieldValue(nstr, FieldIndex(FieldName), iNN)
    End Function

    Public Function GetMultiFieldValue(nstr As Integer, iField As Integer) As List(Of RowField)
            Return Rows(nstr).Fields(iField)
    End Function

    Public Function GetMultiFieldValue(nstr As Integer, FieldName As String) As List(Of RowField)
            Return GetMultiFieldValue(nstr, FieldIndex(FieldName))
    End Function

    Public Sub SetFieldValue(Value As RowField, nstr As Integer, iField As Integer, Optional iNN As Integer = 0)
            Rows(nstr).Fields(iField)(iNN) = Value
    End Sub

    Public Sub SetFieldValue(Value As RowField, nstr As Integer, FieldName As String, Optional iNN As Integer = 0)
            SetFieldValue(Value, nstr, FieldIndex(FieldName), iNN)
    End Sub

    ''' <summary>
    ''' Replaces the whole list of sub-column values for a field; its length should stay equal to
    ''' the field's Names count so that index-based readers still line up.
    ''' </summary>
    Public Sub SetFieldValue(Values As List(Of RowField), nstr As Integer, iField As Integer)
            Rows(nstr).Fields(iField) = Values
    End Sub

    Public Sub SetFieldValue(Values As List(Of RowField), nstr As Integer, FieldName As String)
            SetFieldValue(Values, nstr, FieldIndex(FieldName))
    End Sub

    Public Sub SetFieldValueStatus(newStatus As RowField.FieldStatus, nstr As Integer, iField As Integer, Optional iNN As Integer = 0)
        Rows(nstr).Fields(iField)(iNN).Status = newStatus
    End Sub

    Public Sub SetFieldValueStatus(newStatus As RowField.FieldStatus, nstr As Integer, FieldName As String, Optional iNN As Integer = 0)
        SetFieldValueStatus(newStatus, nstr, FieldIndex(FieldName), iNN)
    End Sub

    ''' <summary>
    ''' The table-level outcome is decided once. A missing, unfound, empty, or identifier-less
    ''' target table gives every OK reference in this table the same status, and a row whose status
    ''' is not OK is left unchanged.
    ''' </summary>
    Public Sub ProcessReference(IdRefIndx As Integer, RefTab As AddDbfTable)
        '//Тестируем первичные связи
        Dim RefError As RowField.FieldStatus = RowField.FieldStatus.NotProcessed
        If RefTab Is Nothing Then
            RefError = RowField.FieldStatus.IdRefToUndefTable
        ElseIf RefTab.TB.TabStatus = TabStatusType.NotFound Then
            RefError = RowField.FieldStatus.IdRefToNotFindTable
        ElseIf RefTab.TB.TabStatus = TabStatusType.Empty Then
            RefError = RowField.FieldStatus.IdRefToNullTable
        ElseIf RefTab.TB.IdentifyingIndx < 0 Then
            RefError = RowField.FieldStatus.IdRefToErrorTable
        End If
        For i As Integer = 0 To Rows.Count - 1
            Dim F As RowField = GetFieldValue(i, IdRefIndx, 0)
            If F.Status = RowField.FieldStatus.OK Then
                If RefError <> RowField.FieldStatus.NotProcessed Then
                    F.Status = RefError
                Else
                    Dim FlagRefOK As Boolean = False
                    ' Linear scan of the target table for each reference, with no early exit.
                    ' Every target row with an OK, equal ID has its kRefs raised, so a reference
                    ' that matches duplicated IDs counts once on each of those rows.
                    For j As Integer = 0 To RefTab.TB.Rows.Count - 1
                        If RefTab.TB.Rows(j).Fields(RefTab.TB.IdentifyingIndx)(0).Status = RowField.FieldStatus.OK _
                            AndAlso RefTab.TB.Rows(j).Fields(RefTab.TB.IdentifyingIndx)(0).TagValue = F.TagValue Then
                            FlagRefOK = True
                            RefTab.TB.Rows(j).kRefs += 1
                        End If
                    Next
                    ' A reference that matches no OK target ID is marked IdRefToNotFindRecord, and
                    ' PostReadErrors then reports it for that row.
                    If Not FlagRefOK Then
                        F.Status = RowField.FieldStatus.IdRefToNotFindRecord
                    End If
                End If
            End If
        Next

    End Sub
End Class
