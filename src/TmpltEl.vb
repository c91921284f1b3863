''' <summary>
''' Вспомогательные элементы шаблона
''' </summary>
Friend Class TmpltEl_NN
    Inherits TmpltEl

    ''' <summary>
    ''' Prefix and Obligate are the only data of this element. Clone, isEqual and putXML each handle
    ''' exactly these two fields.
    ''' </summary>
    Public Prefix As String
    Public Obligate As Boolean

    Public Sub New(Optional ByVal _Prefix As String = "",
                   Optional ByVal _Obligate As Boolean = True)
        MyBase.New()
        Prefix = _Prefix
        Obligate = _Obligate
    End Sub

    ''' <summary>
    ''' Конструктор по узлу XML
    ''' </summary>
    ''' <param name="root"></param>
    ''' <param name="myModel">Модель-владелец (для вывода сообщения об ошибке)</param>
    Public Sub New(ByVal root As XElement, ByVal myModel As ModelDef)
        ' Starts from the defaults, an empty Prefix and Obligate True, before reading. A missing
        ' obligate value leaves True in place if xmlReadBool does not assign it.
        Me.New("", True)
        Prefix = ModelDef.xmlReadString(root, "prefix")
        ' ErrTxt is replaced by the result of the bool read, so the caller must check it after
        ' construction. The prefix read does not report errors here.
        myModel.ErrTxt = ModelDef.xmlReadBool(Obligate, root, "obligate")
    End Sub

    Public Overrides Function Clone() As TmpltEl
        Dim res As New TmpltEl_NN("", True)
        ' Clone trims Prefix but isEqual compares it untrimmed. For example, " a" clones to "a",
        ' and isEqual between the original and its clone then returns False.
        res.Prefix = Trim(Prefix)
        res.Obligate = Obligate
        Return res
    End Function

    Public Overrides Function isEqual(ByVal tmpEl As TmpltEl) As Boolean
        ' Only another TmpltEl_NN with the same Prefix and Obligate counts as equal. The type test
        ' comes first, so the DirectCast calls cannot fail.
        If Not (TypeOf tmpEl Is TmpltEl_NN) Then Return False
        If Prefix <> DirectCast(tmpEl, TmpltEl_NN).Prefix Then Return False
        If Obligate <> DirectCast(tmpEl, TmpltEl_NN).Obligate Then Return False
        Return True
    End Function

    Public Overrides Function putXML() As XElement
        'XML-схема (пример)
        Dim res1 = _
            <tmpltEl_NN>
                    <prefix>prefix</prefix>
                    <obligate>true</obligate>
                </tmpltEl_NN>
        Dim res = New XElement(res1)

        ' The template is copied and its two children are overwritten. The prefix is trimmed the
        ' same way Clone trims it.
        res.Elements("prefix").Value = Trim(Prefix)
        res.Elements("obligate").Value = ComponentDef.boolean2XML(Obligate)

        Return res
    End Function
End Class

Friend Class TmpltEl_Scale
    Inherits TmpltEl

    Public Prefix As String
    Public Obligate As Boolean

    Public Sub New(Optional ByVal _Prefix As String = "",
                   Optional ByVal _Obligate As Boolean = True)
        MyBase.New()
        Prefix = _Prefix
        Obligate = _Obligate
    End Sub

    Public Sub New(ByVal root As XElement, ByVal myModel As ModelDef)
        ' Same reading as TmpltEl_NN: the defaults first, then prefix, then obligate, with the
        ' error text left in myModel.ErrTxt.
        Me.New("", True)
        Prefix = ModelDef.xmlReadString(root, "prefix")
        myModel.ErrTxt = ModelDef.xmlReadBool(Obligate, root, "obligate")
    End Sub

    Public Overrides Function Clone() As TmpltEl
        Dim res As New TmpltEl_Scale("", True)
        ' Trimming here means the clone may not equal the original under isEqual when Prefix has
        ' outer spaces.
        res.Prefix = Trim(Prefix)
        res.Obligate = Obligate
        Return res
    End Function

    Public Overrides Function isEqual(ByVal tmpEl As TmpltEl) As Boolean
        If Not (TypeOf tmpEl Is TmpltEl_Scale) Then Return False
        If Prefix <> DirectCast(tmpEl, TmpltEl_Scale).Prefix Then Return False
        If Obligate <> DirectCast(tmpEl, TmpltEl_Scale).Obligate Then Return False
        Return True
    End Function

    Public Overrides Function putXML() As XElement
        'XML-схема (пример)
        Dim res1 = _
            <tmpltEl_Scale>
                    <prefix>prefix</prefix>
                    <obligate>true</obligate>
                </tmpltEl_Scale>
        Dim res = New XElement(res1)

        res.Elements("prefix").Value = Trim(Prefix)
        res.Elements("obligate").Value = ComponentDef.boolean2XML(Obligate)

        Return res
    End Function

End Class

Friend Class TmpltEl_CompName
    Inherits TmpltEl

    Public Prefix As String
    Public Obligate As Boolean

    Public Sub New(Optional ByVal _Prefix As String = "",
                   Optional ByVal _Obligate As Boolean = True)
        MyBase.New()
        Prefix = _Prefix
        Obligate = _Obligate
    End Sub

    Public Sub New(ByVal root As XElement, ByVal myModel As ModelDef)
        ' Same pattern as the other template elements. Obligate defaults to True, and the caller
        ' checks myModel.ErrTxt afterwards.
        Me.New("", True)
        Prefix = ModelDef.xmlReadString(root, "prefix")
        myModel.ErrTxt = ModelDef.xmlReadBool(Obligate, root, "obligate")
    End Sub

    Public Overrides Function Clone() As TmpltEl
        Dim res As New TmpltEl_CompName("", True)
        res.Prefix = Trim(Prefix)
        res.Obligate = Obligate
        Return res
    End Function

    Public Overrides Function isEqual(ByVal tmpEl As TmpltEl) As Boolean
        ' The type test guards the casts, so only a TmpltEl_CompName with identical Prefix and
        ' Obligate counts as equal.
        If Not (TypeOf tmpEl Is TmpltEl_CompName) Then Return False
        If Prefix <> DirectCast(tmpEl, TmpltEl_CompName).Prefix Then Return False
        If Obligate <> DirectCast(tmpEl, TmpltEl_CompName).Obligate Then Return False
        Return True
    End Function

    Public Overrides Function putXML() As XElement
        'XML-схема (пример)
        Dim res1 = _
            <tmpltEl_CompName>
                    <prefix>prefix</prefix>
                    <obligate>true</obligate>
                </tmpltEl_CompName>
        Dim res = New XElement(res1)

        res.Elements("prefix").Value = Trim(Prefix)
        res.Elements("obligate").Value = ComponentDef.boolean2XML(Obligate)

        Return res
    End Function
End Class


Friend Class TmpltParameters

    Public Prefix As String
    Public NN As List(Of Integer)
    Public Scale As Integer
    Public CompName As String

    Public Sub New(Optional ByVal _NN As List(Of Integer) = Nothing,
                   Optional ByVal _Scale As Integer = 0,
                   Optional ByVal _CompName As String = "",
                   Optional ByVal _Prefix As String = "")
        If _NN Is Nothing Then
            NN = New List(Of Integer)
        Else
            ' A supplied list is stored as the same reference, not copied, so later changes by the
            ' caller show up here. Passing Nothing gives a new empty list.
            NN = _NN
        End If
        Scale = _Scale
        CompName = _CompName
        Prefix = _Prefix
    End Sub

    Public Function Clone() As TmpltParameters
        Dim _NN As New List(Of Integer)
        For i As Integer = 0 To NN.Count - 1
            _NN.Add(NN(i))
        Next i
        ' NN is copied item by item, so the clone's list is independent. The strings and the
        ' Integer are shared or copied as values.
        Clone = New TmpltParameters(_NN, Scale, CompName, Prefix)
    End Function

    'запись
    Public Sub fPut(ByVal F As PutGet)
        ' The write order is Prefix, NN header, NN items, Scale, CompName. fGet reads in exactly
        ' this order, so the two methods must change together.
        F.PutStr(Prefix)
        F.PutListHeader(NN)
        ' The items are written for NN.Count whatever PutListHeader returns, so NN must be
        ' non-Nothing here.
        For i As Integer = 0 To NN.Count - 1
            F.PutInt(NN(i))
        Next
        F.PutInt(Scale)
        F.PutStr(CompName)
    End Sub

    'чтение
    Public Sub fGet(ByVal F As PutGet)
        Dim cnt As Integer
        Prefix = F.GetStr()
        NN = Nothing
        cnt = F.GetListHeader()
        ' A negative count leaves NN Nothing, unlike the constructor, which always creates a list.
        ' Clone and fPut both dereference NN.
        If cnt >= 0 Then
            NN = New List(Of Integer)
            For i As Integer = 0 To cnt - 1
                NN.Add(F.GetInt())
            Next i
        End If
        Scale = F.GetInt()
        CompName = F.GetStr()
    End Sub
End Class
