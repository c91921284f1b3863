''' <summary>
''' Validates fields read from a row and holds the helper types those checks use. LegBcodeCondition
''' and LcodeCondition each expose SplTest, which acts only on a RowField whose status is OK and
''' writes a failure status back into that same field. SplTest reads its restriction from
''' ConditionParameters: a BcodeRestriction checked against an EBZ, or an LcodeRestriction resolved
''' through a LegendTable and then that table's EBZ. NumDef parses and compares numeric values and
''' intervals, and txtFormat checks text layout through SpecialConverter.splConverter.
''' </summary>
Class LegBcodeCondition
    Inherits AddCondition

    Public Sub New(_IdCondition As Integer,
                   _FieldObligate As ModelAddCondition.FieldObligateType,
                   Optional _ConditionParameters As BcodeRestriction = Nothing)
        MyBase.New(_IdCondition, _FieldObligate, _ConditionParameters)
    End Sub
    ''' <summary>
    ''' Builds the condition from its model. The BcodeRestriction bound to MyEBZ and the model's
    ''' group ids is created only when the source is a ModelLegBcodeCondition with non-null
    ''' parameters; otherwise ConditionParameters stays as the base constructor sets it.
    ''' </summary>
    Public Sub New(SrcCond As ModelAddCondition, MyEBZ As EBZ)
        MyBase.New(SrcCond)
        If TypeOf SrcCond Is ModelLegBcodeCondition AndAlso SrcCond.ConditionParameters IsNot Nothing Then
            ConditionParameters = New BcodeRestriction(MyEBZ, CType(SrcCond.ConditionParameters, ModelBcodeRestriction).BcodeGroupIds)
        End If
    End Sub
    ''' <summary>
    ''' Changes testValue.Status in place and returns nothing. EBZ membership is checked before
    ''' group membership, so a code absent from the EBZ is reported as NotEBZBcode, never as
    ''' InvalidBcodeRef.
    ''' </summary>
    Public Sub SplTest(testValue As RowField)
        If Me.FieldObligate = ModelAddCondition.FieldObligateType.NotUsedField Then
            Exit Sub
        End If
        If testValue.Status = RowField.FieldStatus.Skipped Then
            Exit Sub
        End If
        ' A null value on an obligatory field passes this test but still stops at the next line,
        ' because its status is not OK; only OK values reach the restriction checks.
        If testValue.Status = RowField.FieldStatus.NullValue Then
            If Me.FieldObligate <> ModelAddCondition.FieldObligateType.ObligateField Then Exit Sub
        End If
        If testValue.Status <> RowField.FieldStatus.OK Then Exit Sub

        If Me.ConditionParameters Is Nothing Then Exit Sub

        Dim myCondP As BcodeRestriction = CType(Me.ConditionParameters, BcodeRestriction)

        If Not myCondP.IsInEBZ(testValue.TagValue) Then
            testValue.Status = RowField.FieldStatus.NotEBZBcode
            Exit Sub
        End If

        If Not myCondP.IsInGroup(testValue.TagValue) Then
            testValue.Status = RowField.FieldStatus.InvalidBcodeRef
            Exit Sub
        End If

    End Sub

End Class
Class LcodeCondition
    Inherits AddCondition
    Public Sub New(_IdCondition As Integer,
                   _FieldObligate As ModelAddCondition.FieldObligateType,
                   Optional _ConditionParameters As LcodeRestriction = Nothing)
        MyBase.New(_IdCondition, _FieldObligate, _ConditionParameters)
    End Sub
    ''' <summary>
    ''' Unlike the Bcode variant, a model without parameters still gets an LcodeRestriction with
    ''' Nothing group ids. Legend and EBZ lookups therefore still run, and only the group filter is
    ''' dropped.
    ''' </summary>
    Public Sub New(SrcCond As ModelAddCondition, MyLegend As LegendTable)
        MyBase.New(SrcCond)
        If TypeOf SrcCond Is ModelLcodeCondition Then
            If SrcCond.ConditionParameters IsNot Nothing Then
                ConditionParameters = New LcodeRestriction(MyLegend, CType(SrcCond.ConditionParameters, ModelLcodeRestriction).BcodeGroupIds)
            Else
                ConditionParameters = New LcodeRestriction(MyLegend, Nothing)
            End If
        End If
    End Sub
    Public Sub SplTest(testValue As RowField)
        If Me.FieldObligate = ModelAddCondition.FieldObligateType.NotUsedField Then
            Exit Sub
        End If
        If testValue.Status = RowField.FieldStatus.Skipped Then
            Exit Sub
        End If
        If testValue.Status = RowField.FieldStatus.NullValue Then
            If Me.FieldObligate <> ModelAddCondition.FieldObligateType.ObligateField Then Exit Sub
        End If
        If testValue.Status <> RowField.FieldStatus.OK Then Exit Sub

        If Me.ConditionParameters Is Nothing Then Exit Sub

        Dim myCondP As LcodeRestriction = CType(Me.ConditionParameters, LcodeRestriction)

        ' The status is overwritten with whatever LcodeRefStatus returns, including OK, NullValue
        ' or Skipped.
        testValue.Status = myCondP.LcodeRefStatus(testValue.TagValue)

    End Sub

End Class
''' <summary>
''' Holds a number or an interval. A Nothing bound means that side is open, and bounds hold Integer
''' or Double values.
''' </summary>
Class NumDef
    Public Min As Object
    Public Max As Object
    Public Sub New(Optional _Min As Object = Nothing, Optional _Max As Object = Nothing)
        Min = _Min
        Max = _Max
    End Sub
    ''' <summary>
    ''' Bounds are inclusive. An Integer or Double passes if it lies between them. A NumDef argument
    ''' passes only if its whole interval lies inside, so an open side on the argument fails
    ''' wherever this side is bounded. For example, 0..10 rejects NumDef(2, Nothing). Any other
    ''' argument type returns False.
    ''' </summary>
    Public Function InInterval(testValue As Object) As Boolean
        If TypeOf testValue Is Integer OrElse TypeOf testValue Is Double Then
            If Min IsNot Nothing Then
                If testValue < Min Then Return False
            End If
            If Max IsNot Nothing Then
                If testValue > Max Then Return False
            End If
        ElseIf TypeOf testValue Is NumDef Then

            Dim min1 As Object = CType(testValue, NumDef).Min
            Dim max1 As Object = CType(testValue, NumDef).Max
            If Min IsNot Nothing Then
                If min1 Is Nothing OrElse min1 < Min Then Return False
            End If
            If Max IsNot Nothing Then
                If max1 Is Nothing OrElse max1 > Max Then Return False
            End If
        Else
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Accepted forms, after trimming: "&lt;x" sets only Max, "&gt;x" sets only Min, "x" sets Min =
    ''' Max = x, "x[d]" gives x-d..x+d, and "x-y" gives x..y. For example, "5[2]" gives 3..7 and
    ''' "5-7" gives 5..7. Any leftover text returns Nothing.
    ''' </summary>
    Public Shared Function aDblFromStr(ByVal Str As String,
                                       FlagRusNum As Boolean) As NumDef 'разбор строкового представления атрибута типа aDbl
        'если получилось - возвращается новый NumDef co значением Min, Max (если Min = Max, .Max остается Nothing)
        ' - если нет - возвращается Nothing

        Dim Min As Object = Nothing ' Double
        Dim Max As Object = Nothing ' Double
        Dim ostStr As String
        Dim X As Object

        Dim lng As String

        ostStr = Trim(Str)
        If ostStr = "" Then Return Nothing
        lng = ostStr.Substring(0, 1)


        Select Case lng

            Case "<"
                If ostStr.Length = 1 Then Return Nothing
                ostStr = Trim(ostStr.Substring(1))
                ' SelectNumber trims ostStr by reference, so a non-empty remainder means text
                ' followed the number.
                Max = SelectNumber(ostStr, FlagRusNum)
                If Max Is Nothing OrElse ostStr <> "" Then Return Nothing

            Case ">"
                If ostStr.Length = 1 Then Return Nothing
                ostStr = Trim(ostStr.Substring(1))
                Min = SelectNumber(ostStr, FlagRusNum) 'попробовать выделить число
                If Min Is Nothing OrElse ostStr <> "" Then Return Nothing

            Case Else
                Min = SelectNumber(ostStr, FlagRusNum)
                If Min Is Nothing Then Return Nothing
                If ostStr = "" Then
                    Max = Min
                Else
                    lng = ostStr.Substring(0, 1)
                    Select Case lng
                        Case "["
                            ' The bracket form needs at least an opening bracket, one character
                            ' and a closing bracket. The text between them must be a single
                            ' number.
                            If ostStr.Length < 3 OrElse ostStr.Substring(ostStr.Length - 1, 1) <> "]" Then
                                Return Nothing
                            End If
                            ostStr = Trim(ostStr.Substring(1, ostStr.Length - 2))
                            X = SelectNumber(ostStr, FlagRusNum)
                            If X Is Nothing OrElse ostStr <> "" Then Return Nothing
                            ' Copying into a Double makes both bounds Double even when Min was
                            ' read as Integer, so "5[2]" yields 3.0 and 7.0.
                            Dim dblMin As Double = Min
                            Min = dblMin - X
                            Max = dblMin + X

                        Case "-"
                            ' For "5-7", the first SelectNumber stops at "-" and leaves "-7", so
                            ' this branch reads 7. "5-" fails because nothing follows the dash.
                            ostStr = Trim(ostStr.Substring(1))
                            Max = SelectNumber(ostStr, FlagRusNum)
                            If Max Is Nothing OrElse ostStr <> "" Then Return Nothing
                            ' A reversed range such as "7-5" is rejected.
                            If Min > Max Then Return Nothing

                        Case Else
                            Return Nothing

                    End Select

                End If

        End Select

        Return New NumDef(Min, Max)

    End Function
    ''' <summary>
    ''' Scans past one optional sign, then reads digits and at most one separator: a comma when
    ''' FlagRusNum is set, otherwise a dot. A second separator returns Nothing. Src is left holding
    ''' the trimmed rest. For example, "12.5abc" without FlagRusNum returns 12.5 and leaves "abc".
    ''' </summary>
    Public Shared Function SelectNumber(ByRef Src As String,
                                        FlagRusNum As Boolean) As Object 'выделение из строки первого вещественного
        'или целого числа; обрезка строки
        'если уже при проверке выясняется, что нет ни цифр, возвращаем Nothing
        Src = Trim(Src)
        If Src = "" Then Return Nothing

        Dim Pos2 As Integer = -1 ' позиция первого нецифрового символа
        Dim PosSep As Integer = -1 'позиция последнего разделителя
        Dim wn As Integer = 0

        If Src.Substring(0, 1) = "+" OrElse Src.Substring(0, 1) = "-" Then wn = 1
        For i As Integer = wn To Src.Length - 1
            Dim r As String = Src.Substring(i, 1)
            If "0123456789".Contains(r) Then Continue For
            If FlagRusNum AndAlso r = "," OrElse
                Not FlagRusNum AndAlso r = "." Then
                If PosSep >= 0 Then Return Nothing
                PosSep = i
            Else
                Pos2 = i
                Exit For
            End If
        Next

        If Pos2 < 0 Then
            Pos2 = Src.Length
        End If

        ' Pos2 is zero when the first character is neither a digit, a separator nor a sign. A lone
        ' sign gets past this point but fails conversion below.
        If Pos2 = 0 Then Return Nothing


        Dim StrN As String = Src.Substring(0, Pos2)
        Dim X As Object
        ' A number with a separator, or a run longer than 7 characters such as "123456789", is
        ' read as Double. Shorter plain runs become Integer, so the result type depends on the
        ' text.
        If PosSep >= 0 OrElse Pos2 > 7 Then
            If Not FlagRusNum Then
                ' The dot is changed to a comma before the implicit string conversion, matching
                ' the handling of comma input under FlagRusNum.
                StrN = StrN.Replace(".", ",")
            End If
            Try
                Dim DblN As Double = StrN
                X = DblN
            Catch ex As Exception
                Return Nothing
            End Try
        Else
            Try
                Dim IntN As Integer = StrN
                X = IntN
            Catch ex As Exception
                Return Nothing
            End Try
        End If

        If Pos2 = Src.Length Then
            Src = ""
        Else
            Src = Trim(Src.Substring(Pos2))
        End If
        Return X
    End Function
End Class

''' <summary>
''' NoFormattedText accepts any text. For the other types, splConverter decides, and it is told
''' whether FullFormattedText is required.
''' </summary>
Class txtFormat
    Public FormatType As ModelAttrDef.txtFormatType
    Public Sub New(Optional _FormatType As ModelAttrDef.txtFormatType = ModelAttrDef.txtFormatType.NoFormattedText)
        FormatType = _FormatType
    End Sub
    Public Function IsValidFormat(Text As String) As Boolean
        If FormatType = ModelAttrDef.txtFormatType.NoFormattedText Then Return True
        Dim txtConv As New SpecialConverter.splConverter(Text)
        Return txtConv.isFormTxt(FormatType = ModelAttrDef.txtFormatType.FullFormattedText, True)
    End Function
End Class

''' <summary>
''' A Nothing EBZ makes both checks pass. A Nothing group list makes IsInGroup pass for any code,
''' while a set list fails codes missing from the EBZ.
''' </summary>
Class BcodeRestriction
    Public MyEBZ As EBZ
    Public BcodeGroupIds As List(Of Integer)


    Public Sub New(Optional _MyEBZ As EBZ = Nothing,
                   Optional _BcodeGroups As List(Of Integer) = Nothing)
        MyEBZ = _MyEBZ
        BcodeGroupIds = _BcodeGroups

    End Sub
    Public Function IsInEBZ(Bcode As Integer) As Boolean
        If MyEBZ Is Nothing Then Return True
        Return Not (MyEBZ.EBZelByBcode(Bcode) Is Nothing)
    End Function
    Public Function IsInGroup(Bcode As Integer) As Boolean
        If MyEBZ Is Nothing OrElse BcodeGroupIds Is Nothing Then Return True
        Dim ebzEl As EBZel = MyEBZ.EBZelByBcode(Bcode)
        If ebzEl Is Nothing Then Return False
        Return ebzEl.IsInGroupIdList(BcodeGroupIds)
    End Function
End Class
Class LcodeRestriction
    Public MyLegend As LegendTable
    Public BcodeGroupIds As List(Of Integer)

    Public Sub New(_Mylegend As dbfTable,
                   Optional _BcodeGroupIds As List(Of Integer) = Nothing)
        MyLegend = _Mylegend
        BcodeGroupIds = _BcodeGroupIds
    End Sub
    ''' <summary>
    ''' Checks, in order: a negative lcode gives InvalidValue, zero gives NullValue, and a missing
    ''' legend gives Skipped. A negative Bcode from the legend gives NotInLegend. A zero Bcode, a
    ''' Bcode absent from the EBZ, or an element outside the groups gives InvalidBcodeRef.
    ''' Everything else is OK.
    ''' </summary>
    Public Function LcodeRefStatus(LcodeValue As Integer) As RowField.FieldStatus
        If LcodeValue < 0 Then Return RowField.FieldStatus.InvalidValue
        If LcodeValue = 0 Then Return RowField.FieldStatus.NullValue
        If MyLegend Is Nothing Then Return RowField.FieldStatus.Skipped

        Dim Bcode As Integer = MyLegend.BcodeByLcode(LcodeValue)

        If Bcode < 0 Then Return RowField.FieldStatus.NotInLegend
        If Bcode = 0 Then Return RowField.FieldStatus.InvalidBcodeRef

        Dim El As EBZel = MyLegend.MyEBZ.EBZelByBcode(Bcode)
        If El Is Nothing Then Return RowField.FieldStatus.InvalidBcodeRef

        If BcodeGroupIds IsNot Nothing Then
            Dim LcodeIsInGr As Boolean = False

            ' One matching group is enough. An element with no groups fails whenever a group list
            ' is set.
            For Each gr As BcodeGroup In El.BcodeGroups
                If BcodeGroupIds.Contains(gr.Id) Then
                    LcodeIsInGr = True
                    Exit For
                End If
            Next
            If Not LcodeIsInGr Then
                Return RowField.FieldStatus.InvalidBcodeRef
            End If

        End If

        Return RowField.FieldStatus.OK

    End Function

End Class
