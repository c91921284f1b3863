''' <summary> Числовой интервал</summary>
Class ModelNumDef
    ''' <summary>
    ''' Nothing means that bound is absent; otherwise the boxed Integer or Double decides both the
    ''' int/dbl tag in XML and the Boolean flag in the stream.
    ''' </summary>
    Public Min As Object
    Public Max As Object       ' может быть Double или Integer

    ''' <summary>Создать числоывой интервал
    ''' </summary>
    Public Sub New(Optional _Min As Object = Nothing, Optional _Max As Object = Nothing)
        Min = _Min
        Max = _Max
    End Sub

    ''' <summary> Сменение структуры по элементу </summary>
    Public  Sub New(root As XElement,myModel As ModelDef)
        ' Me.New() leaves both bounds Nothing, so a bound whose type element is missing stays
        ' open.
        Me.New()
        Dim subroot As XElement
        Dim resType As String
        resType = ""
        subroot = Nothing

        ' min 
        subroot = ModelDef.GetElByName(root, "minValueType")
        If subroot IsNot Nothing Then
            resType = ModelDef.xmlReadString(root, "minValueType")
            Select Case resType
                Case "int"
                    ' Min first gets a boxed zero of the chosen type, and then the reader is given
                    ' it.
                    Min = 0
                    myModel.ErrTxt = ModelDef.xmlReadInt(Min, root, "minValue")
                Case "dbl"
                    Min = 0.0
                    myModel.ErrTxt = ModelDef.xmlReadDbl(Min, root, "minValue")
                Case Else
                    myModel.ErrTxt = "Неверное значение элемента minValueType"
            End Select
            ' An error in the minimum stops the constructor before the maximum is read.
            If myModel.ErrTxt <> "" Then Exit Sub
        End If

        ' max
        subroot = ModelDef.GetElByName(root, "maxValueType")
        If subroot IsNot Nothing Then
            resType = ModelDef.xmlReadString(root, "maxValueType")
            Select Case resType
                Case "int"
                    Max = 0
                    myModel.ErrTxt = ModelDef.xmlReadInt(Max, root, "maxValue")
                Case "dbl"
                    Max = 0.0
                    myModel.ErrTxt = ModelDef.xmlReadDbl(Max, root, "maxValue")
                Case Else
                    myModel.ErrTxt = "Неверное значение элемента maxValueType"
            End Select
            If myModel.ErrTxt <> "" Then Exit Sub
        End If
        Return

    End Sub

    ReadOnly Property IsEqual(numef As ModelNumDef) As Boolean
        Get
            ' The late-bound comparison works on numeric value, so an Integer 5 equals a Double
            ' 5.0. It takes Nothing for 0, so an unset bound must match an unset bound first.
            Return Not ((Min Is Nothing) <> (numef.Min Is Nothing) OrElse (Max Is Nothing) <> (numef.Max Is Nothing) OrElse Min <> numef.Min OrElse Max <> numef.Max)
        End Get
    End Property

    Function Clone() As ModelNumDef
        Return New ModelNumDef(Me.Min, Me.Max)
    End Function

    Function putXML() As XElement
        Dim elNew As XElement = New XElement(<numberRestriction></numberRestriction>)
        If Min IsNot Nothing Then
            ' Any value that is not an Integer, including a Double, is tagged dbl. Str always uses
            ' a period as the decimal separator, so 2.5 gives " 2.5" and Trim makes it "2.5".
            If TypeOf Min Is Integer Then elNew.Add(New XElement("minValueType", "int")) Else elNew.Add(New XElement("minValueType", "dbl"))
            elNew.Add(New XElement("minValue", Trim(Str(Min))))
        End If
        If Max IsNot Nothing Then
            If TypeOf Max Is Integer Then elNew.Add(New XElement("maxValueType", "int")) Else elNew.Add(New XElement("maxValueType", "dbl"))
            elNew.Add(New XElement("maxValue", Trim(Str(Max))))
        End If

        Return elNew
    End Function
    ''' <summary>
    ''' Запись структуры в файл
    ''' </summary>
    ''' <param name="F">ссылка на файл</param>
    ''' <param name="obj">сурукрура</param>
    Shared Sub fPut(F As PutGet, obj As ModelNumDef)
        F.PutInt(ModelAddCondition.ModelConditionParameterType.ModelNumDefClass)   ' номер типа
        ' Each bound is written as a null flag, then True followed by an Integer or False followed
        ' by a Double; fGet mirrors this, so the runtime type survives the round trip.
        If Not F.PutIsObjectNothing(obj.Min) Then
            If TypeOf obj.Min Is Integer Then
                F.PutBol(True)
                F.PutInt(obj.Min)
            Else
                F.PutBol(False)
                F.PutDbl(obj.Min)
            End If
        End If
        If Not F.PutIsObjectNothing(obj.Max) Then
            If TypeOf obj.Max Is Integer Then
                F.PutBol(True)
                F.PutInt(obj.Max)
            Else
                F.PutBol(False)
                F.PutDbl(obj.Max)
            End If
        End If
    End Sub

    Shared Function fGet(F As PutGet) As ModelNumDef
        ' ModelAddCondition.fGet has already read the type number, so reading begins at the Min
        ' null flag.
        Dim _obj As New ModelNumDef

        If Not F.GetIsObjectNothing Then
            If F.GetBol Then
                _obj.Min = F.GetInt
            Else
                _obj.Min = F.GetDbl
            End If
        End If
        If Not F.GetIsObjectNothing Then
            If F.GetBol Then
                _obj.Max = F.GetInt
            Else
                _obj.Max = F.GetDbl
            End If
        End If
        Return _obj
    End Function

End Class
