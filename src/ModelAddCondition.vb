''' <summary>
''' Describes an additional condition on a field: an id, a FieldObligateType saying whether the
''' field must, may or must not be present, and an optional parameter object whose class depends on
''' the subclass. The data moves along three paths. getXML and putXML convert it to and from XML
''' elements whose name picks the subclass. fPut and fGet stream it through PutGet in a fixed order.
''' Clone and isEqual dispatch on the runtime subclass or the parameter type. Each parameter class
''' writes its own ModelConditionParameterType number in fPut, and fGet here reads that number
''' before handing the rest of the stream to that class's fGet.
''' </summary>
Class ModelAddCondition
    Public IdCondition As Integer

    ''' <summary>
    ''' Stored as its integer ordinal by fPut and as the member name by putXML, so reordering
    ''' members changes the binary format and renaming them changes the XML format.
    ''' </summary>
    Enum FieldObligateType
        NotUsedField      ' поле не используется
        ObligateField     ' поле должно быть
        OptionalField     ' поле является опционным
        NullField         ' поле должно отсутствовать
    End Enum


    ''' <summary>
    ''' fPut writes these ordinals to record the subclass, and getXML and putXML map element names
    ''' to them, so member order is part of the stored format.
    ''' </summary>
    Enum ModelAddConditionType
        BaseClass
        ModelLegBcodeConditionClass
        ModelLcodeConditionClass
        ModelNumConditionClass
        ModelTextConditionClass
    End Enum

    ''' <summary>
    ''' Ordinals are the type numbers each restriction's fPut writes first. fGet in this class reads
    ''' that number back as this enum.
    ''' </summary>
    Enum ModelConditionParameterType
        None
        ModelBcodeRestrictionClass
        ModelLcodeRestrictionClass
        ModelNumDefClass
        ModelTxtFormatClass
    End Enum

    Public FieldObligate As FieldObligateType

    ''' <summary>
    ''' Holds a ModelBcodeRestriction, ModelLcodeRestriction, ModelNumDef or ModelTxtFormat
    ''' according to the subclass, or Nothing; because it is typed Object, calls on it such as
    ''' isEqual are late-bound.
    ''' </summary>
    Public ConditionParameters As Object

    Public Sub New(_IdCondition As Integer, _FieldObligate As FieldObligateType, _
                   Optional _ConditionParameters As Object = Nothing)
        IdCondition = _IdCondition
        FieldObligate = _FieldObligate
        ConditionParameters = _ConditionParameters
    End Sub

    ''' <summary>
    ''' As the default property, cond(5) asks whether group 5 is listed; only an Lcode restriction
    ''' can answer True. With BcodeGroupIds {22,121}, cond(121) is True and cond(7) is False, and a
    ''' missing or different parameter object always gives False.
    ''' </summary>
    Default ReadOnly Property GroupUsed(GroupId As Integer) As Boolean
        Get
            If ConditionParameters Is Nothing OrElse Not TypeOf ConditionParameters Is ModelLcodeRestriction Then Return False
            Dim lcoderestr As ModelLcodeRestriction = ConditionParameters
            Return lcoderestr.BcodeGroupIds.Contains(GroupId)
        End Get
    End Property

    ''' <summary>
    ''' Equal only when both objects are the same runtime subclass, so a ModelNumCondition never
    ''' equals a base ModelAddCondition with the same id and flag; the parameters are then compared
    ''' by the parameter object's own isEqual or IsEqual, which late binding finds regardless of
    ''' letter case.
    ''' </summary>
    ReadOnly Property isEqual(condition As ModelAddCondition) As Boolean
        Get
            If Me.GetType IsNot condition.GetType Then Return False
            If Me.IdCondition <> condition.IdCondition Then Return False
            If Me.FieldObligate <> condition.FieldObligate Then Return False
            ' Two missing parameter objects count as equal; one missing and one present do not.
            If Me.ConditionParameters Is Nothing Then
                Return condition.ConditionParameters Is Nothing
            Else
                If condition.ConditionParameters Is Nothing Then Return False
                Return Me.ConditionParameters.isEqual(condition.ConditionParameters)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Parameters are deep-copied through their own Clone, so the copy can be edited without
    ''' changing the source; a base-class object is rebuilt from its id and flag only.
    ''' </summary>
    Function Clone() As ModelAddCondition
        If TypeOf Me Is ModelNumCondition Then
            If Me.ConditionParameters Is Nothing Then Return New ModelNumCondition(Me.IdCondition, Me.FieldObligate)
            Dim pp As ModelNumDef = CType(Me.ConditionParameters, ModelNumDef)
            Return New ModelNumCondition(Me.IdCondition, Me.FieldObligate, pp.Clone)

        ElseIf TypeOf Me Is ModelTextCondition Then
            If Me.ConditionParameters Is Nothing Then Return New ModelTextCondition(Me.IdCondition, Me.FieldObligate)
            Dim pp As ModelTxtFormat = CType(Me.ConditionParameters, ModelTxtFormat)
            Return New ModelTextCondition(Me.IdCondition, Me.FieldObligate, pp.Clone)

        ElseIf TypeOf Me Is ModelLegBcodeCondition Then

            If Me.ConditionParameters Is Nothing Then Return New ModelLegBcodeCondition(Me.IdCondition, Me.FieldObligate)
            Dim pp As ModelBcodeRestriction = CType(Me.ConditionParameters, ModelBcodeRestriction)
            Return New ModelLegBcodeCondition(Me.IdCondition, Me.FieldObligate, pp.Clone)

        ElseIf TypeOf Me Is ModelLcodeCondition Then

            If Me.ConditionParameters Is Nothing Then Return New ModelLcodeCondition(Me.IdCondition, Me.FieldObligate)
            Dim pp As ModelLcodeRestriction = CType(Me.ConditionParameters, ModelLcodeRestriction)
            Return New ModelLcodeCondition(Me.IdCondition, Me.FieldObligate, pp.Clone)

        Else
            Return New ModelAddCondition(Me.IdCondition, Me.FieldObligate)

        End If


    End Function


    ''' <summary>
    ''' Produces exactly the strings String2FieldObligateType accepts, so putXML output reads back;
    ''' a value outside the enum, such as CType(9, FieldObligateType), yields ERROR.
    ''' </summary>
    Shared Function FieldObligateType2String(val As FieldObligateType) As String
        Select Case val
            Case FieldObligateType.NotUsedField
                Return "NotUsedField"
            Case FieldObligateType.NullField
                Return "NullField"
            Case FieldObligateType.ObligateField
                Return "ObligateField"
            Case FieldObligateType.OptionalField
                Return "OptionalField"
            Case Else
                Return "ERROR"
        End Select
    End Function


    ''' <summary>
    ''' Blanks around the text are trimmed first, so " ObligateField " matches. An unmatched string
    ''' sets FlagError and returns NullField, so callers must check the flag before using the
    ''' result.
    ''' </summary>
    Shared Function String2FieldObligateType(val As String, ByRef FlagError As Boolean) As FieldObligateType

        FlagError = False
        Select Case Trim(val)
            Case "NotUsedField"
                Return FieldObligateType.NotUsedField
            Case "NullField"
                Return FieldObligateType.NullField
            Case "ObligateField"
                Return FieldObligateType.ObligateField
            Case "OptionalField"
                Return FieldObligateType.OptionalField
        End Select
        FlagError = True
        Return FieldObligateType.NullField
    End Function

    '=========================================================================================================
    '
    ' Редактирование в формате XML
    '
    '=========================================================================================================

    Shared Function getXML(root As XElement, myModel As ModelDef) As Object

        Dim cngCondParam As XElement, subroot As XElement
        Dim fieldObl As FieldObligateType
        Dim fError As Boolean
        Dim res = Nothing
        Dim conditionId As Integer
        Dim ConditionType As ModelAddConditionType
        ' The element name alone chooses the subclass; any other name sets ErrTxt and returns
        ' Nothing.
        Select Case root.Name.LocalName
            Case "addCondition"
                ConditionType = ModelAddConditionType.BaseClass
            Case "legBcodeCondition"
                ConditionType = ModelAddConditionType.ModelLegBcodeConditionClass
            Case "lcodeCondition"
                ConditionType = ModelAddConditionType.ModelLcodeConditionClass
            Case "numCondition"
                ConditionType = ModelAddConditionType.ModelNumConditionClass
            Case "textCondition"
                ConditionType = ModelAddConditionType.ModelTextConditionClass
            Case Else
                myModel.ErrTxt = "Неверное имя элемента типа Condition"
                Return Nothing
        End Select

        ' Идентификатор
        myModel.ErrTxt = ModelDef.xmlReadInt(conditionId, root, "id")
        If myModel.ErrTxt <> "" Then Return Nothing

        ' Obligate flag
        fieldObl = String2FieldObligateType(ModelDef.xmlReadString(root, "fieldObligate"), fError)
        If fError Then
            myModel.ErrTxt = "неверное значение параметра fieldObligate"
            Return Nothing
        End If

        ' В зависимости от типа условия
        cngCondParam = root.Element("parameter")
        subroot = Nothing

        Select Case ConditionType
            Case ModelAddConditionType.BaseClass
                ' Base conditions take no parameters, so a parameter element here is ignored.
                Return New ModelAddCondition(conditionId, fieldObl)
            Case ModelAddConditionType.ModelLcodeConditionClass
                Dim lcoderestriction As ModelLcodeRestriction = Nothing
                If cngCondParam IsNot Nothing Then
                    subroot = cngCondParam.Element("lcodeRestriction")
                    ' Once a parameter element exists, the subclass-specific child inside it is
                    ' required; an empty parameter element is an error.
                    If subroot Is Nothing Then
                        myModel.ErrTxt = "нет элемента lcodeRestriction"
                        Return Nothing
                    End If
                    lcoderestriction = New ModelLcodeRestriction(subroot,myModel)
                    If myModel.ErrTxt <> "" Then Return Nothing
                End If
                Return New ModelLcodeCondition(conditionId, fieldObl, lcoderestriction)

            Case ModelAddConditionType.ModelLegBcodeConditionClass
                Dim bcoderestriction As ModelBcodeRestriction = Nothing
                If cngCondParam IsNot Nothing Then
                    subroot = cngCondParam.Element("bcodeRestriction")
                    If subroot Is Nothing Then
                        myModel.ErrTxt = "нет элемента bcodeRestriction"
                        Return Nothing
                    End If
                    bcoderestriction = New ModelBcodeRestriction(subroot, myModel)
                    If myModel.ErrTxt <> "" Then Return Nothing
                End If
                Return New ModelLegBcodeCondition(conditionId, fieldObl, bcoderestriction)
            Case ModelAddConditionType.ModelNumConditionClass
                Dim numRestriction As ModelNumDef = Nothing
                If cngCondParam IsNot Nothing Then
                    subroot = cngCondParam.Element("numberRestriction")
                    If subroot Is Nothing Then
                        myModel.ErrTxt = "нет элемента numberRestriction"
                        Return Nothing
                    End If
                    numRestriction = New ModelNumDef(subroot,myModel)
                    If myModel.ErrTxt <> "" Then Return Nothing
                End If
                Return New ModelNumCondition(conditionId, fieldObl, numRestriction)
            Case ModelAddConditionType.ModelTextConditionClass
                Dim txtFormat As ModelTxtFormat = Nothing
                If cngCondParam IsNot Nothing Then
                    ' No nested element is looked up for text conditions: the parameter element
                    ' itself is passed on, and ModelTxtFormat parses its text value.
                    txtFormat = New ModelTxtFormat(cngCondParam,myModel)
                    If myModel.ErrTxt <> "" Then Return Nothing
                End If
                Return New ModelTextCondition(conditionId, fieldObl, txtFormat)
        End Select

        Return res
    End Function

    ' Запись в элемент
    Function putXML() As XElement
        ' Mirrors getXML: the subclass picks the element name, and a parameter wrapper holding the
        ' parameter's own element follows id and fieldObligate.
        Dim ConditionType As ModelAddConditionType = ModelAddConditionType.BaseClass
        Dim sType As String = "addCondition"

        If TypeOf Me Is ModelLegBcodeCondition Then
            ConditionType = ModelAddConditionType.ModelLegBcodeConditionClass
            sType = "legBcodeCondition"
        ElseIf TypeOf Me Is ModelLcodeCondition Then
            ConditionType = ModelAddConditionType.ModelLcodeConditionClass
            sType = "lcodeCondition"
        ElseIf TypeOf Me Is ModelNumCondition Then
            ConditionType = ModelAddConditionType.ModelNumConditionClass
            sType = "numCondition"
        ElseIf TypeOf Me Is ModelTextCondition Then
            ConditionType = ModelAddConditionType.ModelTextConditionClass
            sType = "textCondition"
        End If

        Dim elNew As XElement = New XElement(sType)
        ' Str puts a leading blank before a non-negative number, so Str(42) is " 42" and Trim
        ' leaves "42".
        elNew.Add(New XElement("id", Trim(Str(Me.IdCondition))))

        elNew.Add(New XElement("fieldObligate", FieldObligateType2String(Me.FieldObligate)))
        If Me.ConditionParameters IsNot Nothing Then
            ' A base condition never writes a parameter element, which matches getXML ignoring one
            ' for addCondition.
            If ConditionType <> ModelAddConditionType.BaseClass Then
                Dim CondElement As XElement = New XElement("parameter")
                elNew.Add(CondElement)
                Select Case ConditionType
                    Case ModelAddConditionType.ModelLcodeConditionClass
                        ' Each cast assumes the parameter class matches the subclass, as the
                        ' subclass constructors set it.
                        CondElement.Add(CType(Me.ConditionParameters, ModelLcodeRestriction).putXML)
                    Case ModelAddConditionType.ModelLegBcodeConditionClass
                        CondElement.Add(CType(Me.ConditionParameters, ModelBcodeRestriction).putXML)
                    Case ModelAddConditionType.ModelNumConditionClass
                        CondElement.Add(CType(Me.ConditionParameters, ModelNumDef).putXML)
                    Case ModelAddConditionType.ModelTextConditionClass
                        CondElement.Add(CType(Me.ConditionParameters, ModelTxtFormat).putXML)
                End Select

            End If
        End If

        Return elNew
    End Function


    '==========================================================================================================
    '
    ' запись стурктуры в файл
    '
    '==========================================================================================================

    Shared Function fPut(F As PutGet, obj As ModelAddCondition) As Boolean

        ' Stream layout is a null flag, the id, the obligate ordinal, the subclass code, then a
        ' null flag for the parameters followed by that parameter class's own record; fGet reads
        ' in exactly this order, so any change must be made in both.
        If F.PutIsObjectNothing(obj) Then
            Return True
        End If
        F.PutInt(obj.IdCondition)
        F.PutInt(obj.FieldObligate)
        ' определение типа - предка
        If TypeOf obj Is ModelLegBcodeCondition Then
            ' fGet maps the ModelAddConditionType code back to the subclass.
            F.PutInt(ModelAddConditionType.ModelLegBcodeConditionClass)
        ElseIf TypeOf obj Is ModelLcodeCondition Then
            F.PutInt(ModelAddConditionType.ModelLcodeConditionClass)
        ElseIf TypeOf obj Is ModelNumCondition Then
            F.PutInt(ModelAddConditionType.ModelNumConditionClass)
        ElseIf TypeOf obj Is ModelTextCondition Then
            F.PutInt(ModelAddConditionType.ModelTextConditionClass)
        Else
            F.PutInt(ModelAddConditionType.BaseClass)
        End If

        ' запись Condition
        If Not F.PutIsObjectNothing(obj.ConditionParameters) Then
            If TypeOf obj.ConditionParameters Is ModelBcodeRestriction Then
                ModelBcodeRestriction.fPut(F, CType(obj.ConditionParameters, ModelBcodeRestriction))
            ElseIf TypeOf obj.ConditionParameters Is ModelLcodeRestriction Then
                ModelLcodeRestriction.fPut(F, CType(obj.ConditionParameters, ModelLcodeRestriction))
            ElseIf TypeOf obj.ConditionParameters Is ModelNumDef Then
                ModelNumDef.fPut(F, CType(obj.ConditionParameters, ModelNumDef))
            ElseIf TypeOf obj.ConditionParameters Is ModelTxtFormat Then
                ModelTxtFormat.fPut(F, CType(obj.ConditionParameters, ModelTxtFormat))
            End If
        End If

        Return False
    End Function

    ' чтение
    Shared Function fGet(F As PutGet) As ModelAddCondition

        ' For a null object, only the null flag is consumed.
        If F.GetIsObjectNothing Then Return Nothing

        Dim _Id As Integer = F.GetInt
        ' The integer is cast back without a range check; a value outside the enum becomes an
        ' unnamed enum value.
        Dim _FieldObligate As FieldObligateType = CType(F.GetInt, FieldObligateType)

        ' определение предка
        Dim modelCondition As ModelAddCondition
        ' BaseClass and any unknown code both build a plain ModelAddCondition.
        Select Case CType(F.GetInt, ModelAddConditionType)
            Case ModelAddConditionType.ModelLegBcodeConditionClass
                modelCondition = New ModelLegBcodeCondition(_Id, _FieldObligate)
            Case ModelAddConditionType.ModelLcodeConditionClass
                modelCondition = New ModelLcodeCondition(_Id, _FieldObligate)
            Case ModelAddConditionType.ModelNumConditionClass
                modelCondition = New ModelNumCondition(_Id, _FieldObligate)
            Case ModelAddConditionType.ModelTextConditionClass
                modelCondition = New ModelTextCondition(_Id, _FieldObligate)
            Case Else
                modelCondition = New ModelAddCondition(_Id, _FieldObligate)
        End Select

        ' чтение Condition
        If Not F.GetIsObjectNothing Then
            ' The type number is consumed here, so each parameter class's fGet starts directly at
            ' its own data. An unmatched number leaves ConditionParameters as Nothing and reads
            ' nothing more.
            Select Case CType(F.GetInt, ModelConditionParameterType)
                Case ModelConditionParameterType.ModelBcodeRestrictionClass
                    modelCondition.ConditionParameters = ModelBcodeRestriction.fGet(F)
                Case ModelConditionParameterType.ModelLcodeRestrictionClass
                    modelCondition.ConditionParameters = ModelLcodeRestriction.fGet(F)
                Case ModelConditionParameterType.ModelNumDefClass
                    modelCondition.ConditionParameters = ModelNumDef.fGet(F)
                Case ModelConditionParameterType.ModelTxtFormatClass
                    modelCondition.ConditionParameters = ModelTxtFormat.fGet(F)
            End Select
        End If

        Return modelCondition

    End Function

End Class
