''' <summary>
''' Reads attribute tables in DBF format through a MapTools.ShapeLib handle. Open must succeed
''' before any read: it fills Fields with upper-cased field definitions and sets kRows, and a
''' field's position in Fields is the index passed to the ShapeLib read calls. FindAttr turns a name
''' into that index. ReadFieldValue reads a cell by its stored type, converts it to the target type
''' derived from the model field type, then applies model-specific range rules, returning a RowField
''' with status, text and value. FlagDos selects OEM text conversion and FlagRusNum selects the
''' decimal separator; Close releases the handle.
''' </summary>
Class dBF
    Public dbfPath As String
    ''' <summary>
    ''' A zero handle means the table is closed; isOpened tests exactly this.
    ''' </summary>
    Private hDbf As IntPtr
    Private FlagDos As Boolean
    Private FlagRusNum As Boolean
    Public kRows As Integer
    Public Fields As List(Of dbfFieldDef)


    Public Sub New(_dbfPath As String,
                   _FlagDos As Boolean,
                   _FlagRusNum As Boolean)
        dbfPath = _dbfPath
        hDbf = Nothing
        FlagDos = _FlagDos
        FlagRusNum = _FlagRusNum
        ' Stays -1 until Open has read the record count.
        kRows = -1
        Fields = New List(Of dbfFieldDef)

    End Sub
    Public ReadOnly Property isOpened As Boolean
        Get
            Return Not (hDbf.ToInt64 = 0)
        End Get
    End Property
    ''' <summary>
    ''' Returns False for an empty path or when ShapeLib cannot open the file. Fields are added in
    ''' ShapeLib order, so list positions match field numbers.
    ''' </summary>
    Public Function Open() As Boolean
        If dbfPath = "" Then Return False
        hDbf = MapTools.ShapeLib.DBFOpen(dbfPath, "rb")
        If Not isOpened Then Return False
        Dim fSz As Integer = MapTools.ShapeLib.DBFGetFieldCount(hDbf)
        kRows = MapTools.ShapeLib.DBFGetRecordCount(hDbf)

        For fNum As Integer = 0 To fSz - 1
            Dim fName As New Text.StringBuilder
            Dim ow, ofd As Integer
            Dim ftp As MapTools.ShapeLib.DBFFieldType
            ftp = MapTools.ShapeLib.DBFGetFieldInfo(hDbf, fNum, fName, ow, ofd)
            ' Names are stored upper-case so FindAttr can compare them without regard to case.
            Dim nm As String = fName.ToString.ToUpper

            Fields.Add(New dbfFieldDef(nm, ftp, ow, ofd))
        Next

        Return True
    End Function

    Public Sub Close()
        If isOpened Then
            MapTools.ShapeLib.DBFClose(hDbf)
        End If
        ' Resetting the handle to zero makes isOpened False, so a repeated Close does nothing.
        hDbf = Nothing
    End Sub

    ''' <summary>
    ''' Returns -1 when no field matches; callers must check this before indexing Fields.
    ''' </summary>
    Public Function FindAttr(Name As String) As Integer
        Dim UpName As String = Name.ToUpper
        For i As Integer = 0 To Fields.Count - 1
            If UpName = Fields(i).FieldName Then Return i
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Returns the raw value for the stored type. Strings go through OEM2Char using the FlagDos
    ''' parameter, default False, rather than the instance flag. An unlisted type returns Nothing.
    ''' </summary>
    Public Function ReadAttr(ByVal iField As Integer,
                             ByVal jRow As Integer,
                             Optional ByVal FlagDos As Boolean = False) As Object
        Select Case Fields(iField).FieldType
            Case MapTools.ShapeLib.DBFFieldType.FTDate
                Return MapTools.ShapeLib.DBFReadDateAttribute(hDbf, jRow, iField)
            Case MapTools.ShapeLib.DBFFieldType.FTDouble
                Return MapTools.ShapeLib.DBFReadDoubleAttribute(hDbf, jRow, iField)
            Case MapTools.ShapeLib.DBFFieldType.FTInteger
                Return MapTools.ShapeLib.DBFReadIntegerAttribute(hDbf, jRow, iField)
            Case MapTools.ShapeLib.DBFFieldType.FTLogical
                Return MapTools.ShapeLib.DBFReadLogicalAttribute(hDbf, jRow, iField)
            Case MapTools.ShapeLib.DBFFieldType.FTString
                Dim b As String = MapTools.ShapeLib.DBFReadStringAttribute(hDbf, jRow, iField)
                Return OEM2CHAR.OEM2Char(b, FlagDos)
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' Works in two stages. First the stored value is converted to the target type, with conversion
    ''' failures giving 0 or False and ErrorValue. Then, only while the status is still OK, the
    ''' model type's range rules may set ErrorValue or NullValue.
    ''' </summary>
    Public Function ReadFieldValue(iField As Integer,
                                   jRow As Integer,
                                   FieldModelType As ModelAttrDef.ModelFieldType,
                                   FlagSplLcode As Boolean) As RowField
        'новая; раньше была bcHelper.GetAttrTypeValue
        'функция выполняет преобразование значения поля DBF-файла в строку согласно разметке

        Dim FieldValueStatus As RowField.FieldStatus = RowField.FieldStatus.OK
        ' valStr keeps a text form for every stored type, such as trimmed digits or "T"/"F". It is
        ' returned in the RowField alongside the converted value.
        Dim valStr As String = ""
        Dim valDbl As Double
        Dim valInt As Integer
        Dim valLog As Boolean

        Dim NativeValue As Object = Nothing 'prvDBFieldValue
        Dim ModelTagTp As RowFieldDef.TargetType = RowFieldDef.TagTypeByModelType(FieldModelType)

        Select Case Fields(iField).FieldType
            Case MapTools.ShapeLib.DBFFieldType.FTString
                valStr = MapTools.ShapeLib.DBFReadStringAttribute(hDbf, jRow, iField)
                valStr = Trim(valStr)
                ' A blank string yields NullValue and leaves NativeValue as Nothing, and the range
                ' rules below are skipped.
                If valStr = "" Then
                    FieldValueStatus = RowField.FieldStatus.NullValue
                Else
                    valStr = OEM2CHAR.OEM2Char(valStr, FlagDos)

                    Select Case ModelTagTp
                        Case RowFieldDef.TargetType.Str
                            NativeValue = valStr

                        Case RowFieldDef.TargetType.Int
                            Try
                                valInt = valStr
                            Catch ex As Exception
                                valInt = 0
                                FieldValueStatus = RowField.FieldStatus.ErrorValue
                            End Try
                            NativeValue = valInt

                        Case RowFieldDef.TargetType.Dbl
                            Dim numberString As String = valStr
                            ' Without FlagRusNum a dot is turned into a comma before conversion,
                            ' the same rule SelectNumber follows.
                            If Not FlagRusNum Then
                                numberString = numberString.Replace(".", ",")
                            End If
                            Try
                                valDbl = numberString
                            Catch ex As Exception
                                valDbl = 0
                                FieldValueStatus = RowField.FieldStatus.ErrorValue
                            End Try
                            NativeValue = valDbl

                        Case RowFieldDef.TargetType.Log
                            Dim LogStr As String = Trim(valStr).ToUpper
                            If LogStr = "T" Then
                                valLog = True
                            ElseIf LogStr = "F" Then
                                valLog = False
                            Else
                                valLog = False
                                FieldValueStatus = RowField.FieldStatus.ErrorValue
                            End If

                            NativeValue = valLog

                    End Select

                End If

            Case MapTools.ShapeLib.DBFFieldType.FTInteger
                valInt = MapTools.ShapeLib.DBFReadIntegerAttribute(hDbf, jRow, iField)
                ' Str puts a leading space before non-negative numbers, which Trim removes, so 42
                ' becomes "42".
                valStr = Trim(Str(valInt))
                Select Case ModelTagTp
                    Case RowFieldDef.TargetType.Str
                        NativeValue = valStr
                    Case RowFieldDef.TargetType.Int
                        NativeValue = valInt
                    Case RowFieldDef.TargetType.Dbl
                        valDbl = valInt
                        NativeValue = valDbl
                    Case RowFieldDef.TargetType.Log
                        If valInt <> 0 Then
                            valLog = True
                        Else
                            valLog = False
                        End If
                        NativeValue = valLog
                    Case RowFieldDef.TargetType.aDbl

                End Select

            Case MapTools.ShapeLib.DBFFieldType.FTDouble
                valDbl = MapTools.ShapeLib.DBFReadDoubleAttribute(hDbf, jRow, iField)
                valStr = Trim(Str(valDbl))
                Select Case ModelTagTp
                    Case RowFieldDef.TargetType.Str
                        NativeValue = valStr

                    Case RowFieldDef.TargetType.Int
                        Try
                            ' A double becomes an integer only when it is whole. 3.0 gives 3,
                            ' while 3.5 rounds to 4, fails the equality test and becomes 0 with
                            ' ErrorValue.
                            valInt = Math.Round(valDbl)
                        Catch ex As Exception
                            valInt = 0
                            FieldValueStatus = RowField.FieldStatus.ErrorValue
                        End Try

                        If valInt <> valDbl Then
                            valInt = 0
                            FieldValueStatus = RowField.FieldStatus.ErrorValue
                        End If

                        NativeValue = valInt

                    Case RowFieldDef.TargetType.Dbl
                        NativeValue = valDbl

                    Case RowFieldDef.TargetType.Log
                        If valDbl <> 0 Then
                            valLog = True
                        Else
                            valLog = False
                        End If
                        NativeValue = valLog

                    Case RowFieldDef.TargetType.aDbl

                End Select

            Case MapTools.ShapeLib.DBFFieldType.FTLogical
                valLog = MapTools.ShapeLib.DBFReadLogicalAttribute(hDbf, jRow, iField)
                If valLog Then
                    valStr = "T"
                Else
                    valStr = "F"
                End If

                Select Case ModelTagTp
                    Case RowFieldDef.TargetType.Str
                        NativeValue = valStr

                    Case RowFieldDef.TargetType.Int
                        If valLog Then valInt = 1 Else valInt = 0
                        NativeValue = valInt

                    Case RowFieldDef.TargetType.Dbl
                        If valLog Then valDbl = 1 Else valDbl = 0
                        NativeValue = valDbl

                    Case RowFieldDef.TargetType.Log
                        NativeValue = valLog
                    Case Else

                End Select

        End Select

        ' Range rules are applied only to values that converted cleanly. Model types listed
        ' without a body keep their OK status.
        If FieldValueStatus = RowField.FieldStatus.OK Then
            Select Case FieldModelType
                Case ModelAttrDef.ModelFieldType.Id

                    ' Feature ids must be positive, so zero is an error rather than a null.
                    Dim FeaId As Integer = NativeValue
                    If FeaId <= 0 Then
                        FieldValueStatus = RowField.FieldStatus.ErrorValue
                    End If

                Case ModelAttrDef.ModelFieldType.AttrId

                    Dim AttrId As Integer = NativeValue
                    If AttrId < 0 Then
                        FieldValueStatus = RowField.FieldStatus.ErrorValue
                    End If

                Case ModelAttrDef.ModelFieldType.AttrLcodeRef

                    ' The model's rule for lcode references: negative values are errors except -1
                    ' when FlagSplLcode is set, and zero means no reference. The -1 test reads
                    ' valInt from the conversion stage.
                    Dim AttrLcodeRef As Integer = NativeValue
                    If AttrLcodeRef < 0 Then
                        If FlagSplLcode AndAlso valInt = -1 Then
                            'тунельный знак
                        Else
                            FieldValueStatus = RowField.FieldStatus.ErrorValue
                        End If
                    ElseIf AttrLcodeRef = 0 Then
                        FieldValueStatus = RowField.FieldStatus.NullValue
                    Else
                        'полунельный знак
                    End If

                Case ModelAttrDef.ModelFieldType.AttrIdRef

                    Dim AttrIdRef As Integer = NativeValue
                    If AttrIdRef < 0 Then
                        FieldValueStatus = RowField.FieldStatus.ErrorValue
                    ElseIf AttrIdRef = 0 Then
                        FieldValueStatus = RowField.FieldStatus.NullValue
                    End If


                Case ModelAttrDef.ModelFieldType.AttrMarker

                    Dim AttrMarker As Integer = NativeValue
                    ' Markers must lie in 0..15, where 0 counts as null.
                    If AttrMarker < 0 OrElse AttrMarker > 15 Then
                        FieldValueStatus = RowField.FieldStatus.ErrorValue
                    ElseIf AttrMarker = 0 Then
                        FieldValueStatus = RowField.FieldStatus.NullValue
                    End If

                Case ModelAttrDef.ModelFieldType.AttrAzimuth

                    ' A negative azimuth is treated as absent rather than wrong. Values from 0 to
                    ' 360 inclusive are OK.
                    Dim Azim As Double = NativeValue
                    If Azim > 360 Then
                        FieldValueStatus = RowField.FieldStatus.ErrorValue
                    ElseIf Azim < 0 Then
                        FieldValueStatus = RowField.FieldStatus.NullValue
                    End If

                Case ModelAttrDef.ModelFieldType.AttrCell

                Case ModelAttrDef.ModelFieldType.AttrInt

                Case ModelAttrDef.ModelFieldType.AttrDbl

                Case ModelAttrDef.ModelFieldType.AttraDbl

                    ' Text is parsed by NumDef.aDblFromStr, and a parse failure is an error. A
                    ' numeric field gives a one-point interval, for example 12 becomes
                    ' NumDef(12.0, 12.0). A logical field leaves NativeValue as converted.
                    Select Case Fields(iField).FieldType
                        Case MapTools.ShapeLib.DBFFieldType.FTString
                            NativeValue = NumDef.aDblFromStr(valStr, FlagRusNum)
                            If NativeValue Is Nothing Then
                                FieldValueStatus = RowField.FieldStatus.ErrorValue
                            End If

                        Case MapTools.ShapeLib.DBFFieldType.FTDouble

                            Dim mx As Double = valDbl

                            Dim mn As Double = valDbl

                            NativeValue = New NumDef(mn, mx)

                        Case MapTools.ShapeLib.DBFFieldType.FTInteger

                            Dim mx As Double = valInt

                            Dim mn As Double = valInt

                            NativeValue = New NumDef(mn, mx)

                    End Select

                Case ModelAttrDef.ModelFieldType.AttrText

                Case ModelAttrDef.ModelFieldType.AttrIdObj

                Case ModelAttrDef.ModelFieldType.LegLcode
                    Dim Lcode As Integer = NativeValue
                    ' Lcodes must lie in 1..99999999 and Bcodes, below, in 1..999999. Zero is an
                    ' error for both, not a null.
                    If Lcode <= 0 OrElse Lcode > 99999999 Then FieldValueStatus = RowField.FieldStatus.ErrorValue

                Case ModelAttrDef.ModelFieldType.LegBcode
                    Dim Bcode As Integer = NativeValue
                    If Bcode <= 0 OrElse Bcode > 999999 Then FieldValueStatus = RowField.FieldStatus.ErrorValue

                Case ModelAttrDef.ModelFieldType.LegIdF
                    Dim LegIdF As Integer = NativeValue
                    If LegIdF < 0 Then
                        FieldValueStatus = RowField.FieldStatus.ErrorValue
                    ElseIf LegIdF = 0 Then
                        FieldValueStatus = RowField.FieldStatus.NullValue
                    End If

                Case ModelAttrDef.ModelFieldType.LegTypeF
                    Dim LegTypeF As Integer = NativeValue
                    ' LegTypeF accepts only 0, 1 or 2.
                    If LegTypeF < 0 OrElse LegTypeF > 2 Then FieldValueStatus = RowField.FieldStatus.ErrorValue

                Case ModelAttrDef.ModelFieldType.LegIndex

                Case ModelAttrDef.ModelFieldType.LegText


            End Select
        End If

        Return New RowField(FieldValueStatus, valStr, NativeValue)

    End Function


End Class
''' <summary>
''' Holds one field's metadata as returned by DBFGetFieldInfo; dBF.Open stores the name upper-cased.
''' </summary>
Class dbfFieldDef
    Public FieldName As String
    Public FieldType As MapTools.ShapeLib.DBFFieldType
    Public FieldWidth As Integer
    Public FieldDecimals As Integer

    Public Sub New(_FieldName As String,
                   _FieldType As MapTools.ShapeLib.DBFFieldType,
                   _FieldWidth As Integer,
                   _FieldDecimals As Integer)
        FieldName = _FieldName
        FieldType = _FieldType
        FieldWidth = _FieldWidth
        FieldDecimals = _FieldDecimals
    End Sub
End Class
