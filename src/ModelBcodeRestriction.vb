''' <summary>
''' Ограничение на значение Bcode (номер группы объектов)
''' </summary>
Class ModelBcodeRestriction
    '<bcodeRestriction>
    '    <bcodeGroupId>22</bcodeGroupId>
    '    <bcodeGroupId>121</bcodeGroupId>
    '</bcodeRestriction>
    '------------------------------------------
    Public BcodeGroupIds As List(Of Integer)

    ''' <summary>
    ''' Построение объекта ограничения в Legal Bcode
    ''' </summary>
    Public Sub New(Optional _BcodeGroups As List(Of Integer) = Nothing)
        ' The list reference is kept, not copied, so later edits to the caller's list show here;
        ' Clone builds a separate list.
        Me.BcodeGroupIds = _BcodeGroups
    End Sub

    ''' <summary>
    ''' Сменение объекта ограничения в Legal Bcode по элементу xml
    ''' </summary>
    Public Sub New(root As XElement, myModel As ModelDef)
        Me.New()
        ' The list is created before xmlReadIntList is given it together with the bcodeGroupId
        ' name; whatever message that call returns replaces ErrTxt.
        Me.BcodeGroupIds = New List(Of Integer)()
        myModel.ErrTxt = ModelDef.xmlReadIntList(root, Me.BcodeGroupIds, "bcodeGroupId")
    End Sub

    ''' <summary>
    ''' A null list stays null in the copy; otherwise the ids are copied into a new list.
    ''' </summary>
    Function Clone() As ModelBcodeRestriction
        Dim bcoderestr As New ModelBcodeRestriction(Nothing)

        If Me.BcodeGroupIds IsNot Nothing Then
            Dim bcode As Integer
            bcoderestr.BcodeGroupIds = New List(Of Integer)
            For Each bcode In Me.BcodeGroupIds
                bcoderestr.BcodeGroupIds.Add(bcode)
            Next
        End If

        Return bcoderestr
    End Function


    ''' <summary>
    ''' Order does not matter: the counts must match and every own id must be found in the other
    ''' list, so {22,121} equals {121,22}. Two null lists are equal, but a null list against any
    ''' list, even an empty one, is not.
    ''' </summary>
    Function isEqual(restriction As ModelBcodeRestriction) As Boolean

        If Me.BcodeGroupIds Is Nothing Then
            If restriction.BcodeGroupIds IsNot Nothing Then Return False
        Else
            If restriction.BcodeGroupIds Is Nothing Then Return False
            If Me.BcodeGroupIds.Count <> restriction.BcodeGroupIds.Count Then Return False
            For Each bcode As Integer In Me.BcodeGroupIds
                If Not restriction.BcodeGroupIds.Contains(bcode) Then Return False
            Next
        End If
        Return True
    End Function

    ' пишется  в XML
    Function putXML() As XElement
        ' A null list and an empty list both give an element with no children, which the XML
        ' constructor reads back as an empty list.
        Dim elNew As XElement = New XElement(<bcodeRestriction></bcodeRestriction>)
        If Me.BcodeGroupIds IsNot Nothing Then
            For i As Integer = 0 To Me.BcodeGroupIds.Count - 1
                elNew.Add(New XElement("bcodeGroupId", Trim(Str(Me.BcodeGroupIds(i)))))
            Next
        End If
        Return elNew
    End Function

    ''' <summary>
    ''' Запись структуры в файл
    ''' </summary>
    ''' <param name="F">ссылка на файл</param>
    ''' <param name="obj">сурукрура</param>
    Shared Sub fPut(F As PutGet, obj As ModelBcodeRestriction)
        Dim i As Integer
        F.PutInt(ModelAddCondition.ModelConditionParameterType.ModelBcodeRestrictionClass)   ' номер типа
        ' fGet turns a negative header count into a null list and otherwise reads that many ints.
        If F.PutListHeader(obj.BcodeGroupIds) Then
            For i = 0 To obj.BcodeGroupIds.Count - 1
                F.PutInt(obj.BcodeGroupIds(i))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Reading starts after the type number, which ModelAddCondition.fGet has already consumed.
    ''' </summary>
    Shared Function fGet(F As PutGet) As ModelBcodeRestriction
        Dim _obj As New ModelBcodeRestriction(Nothing)

        _obj.BcodeGroupIds = Nothing
        Dim i As Integer, cnt As Integer = F.GetListHeader
        If cnt >= 0 Then
            _obj.BcodeGroupIds = New List(Of Integer)
            For i = 0 To cnt - 1
                _obj.BcodeGroupIds.Add(F.GetInt)
            Next
        End If
        Return _obj
    End Function

End Class
