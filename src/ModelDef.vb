Imports System.Xml
Imports System.Xml.Linq

Class ModelDef


    ''' <summary>
    ''' The numeric values are explicit. Every member must also appear in TbType2String and
    ''' String2TbType with the same spelling.
    ''' </summary>
    Public Enum TbType
        AddTB_WithUniqueID = 10
        AddTB_WithNotUniqueID = 11
        CompTB = 20
        AggrTB = 30
        MT = 40
        LegendWithIndexAndIDF = 51
        LegendWithIndex = 52
        LegendWithoutAddFields = 53
        AttrTB = 60
    End Enum


    Public Comment As String
    Public Scale As Int32
    Public MyEBZ As EBZ
    Public ComponentDefs As List(Of ComponentDef)
    Public ErrTxt As String


    Sub New()
        Comment = ""
        Scale = 0
        MyEBZ = Nothing
        ComponentDefs = New List(Of ComponentDef)
        ErrTxt = ""
    End Sub


    Sub New(
             ByVal _Scale As Int32,
             ByVal _Comment As String,
             ByVal _MyEBZ As EBZ,
             Optional ByVal _ComponentDefs As List(Of ComponentDef) = Nothing
           )
        Comment = _Comment
        Scale = _Scale
        MyEBZ = _MyEBZ
        If _ComponentDefs Is Nothing Then
            ComponentDefs = New List(Of ComponentDef)
        Else
            ' The given list is kept as is, so later changes by the caller show up in this model.
            ComponentDefs = _ComponentDefs
        End If
        ErrTxt = ""
    End Sub


    Sub New(ByVal XMLpath As String)
        Me.New()
        Dim xroot As XElement
        Dim xx As XElement = Nothing
        ' The root element name is not checked. A missing file or malformed XML throws instead of
        ' setting ErrTxt.
        Dim XDoc As XDocument = XDocument.Load(XMLpath)
        xroot = XDoc.Root

        Comment = xmlReadString(xroot, "comment")

        ' A missing "scale" element gives "scale - не задано" and stops loading here.
        ErrTxt = xmlReadInt(Scale, xroot, "scale")
        If ErrTxt <> "" Then Exit Sub
        ' Allowed range is 1 to 10,000,000 inclusive. It is the same range testErr checks.
        If Scale <= 0 OrElse Scale > 10000000 Then ErrTxt = "scale - недопустимое значение" : Exit Sub

        xx = GetElByName(xroot, "myEBZ")
        If xx IsNot Nothing Then
            MyEBZ = New EBZ(xx, Me)
            ' The EBZ constructor receives Me and may set ErrTxt, so the check has to come after
            ' the constructor call.
            If ErrTxt <> "" Then Exit Sub
        End If

        ' Nothing stays here when there is no "components" element, so readers of ComponentDefs
        ' must check for Nothing, as GroupUsed does. When the element is present, even empty, this
        ' becomes a new list.
        ComponentDefs = Nothing
        XmlReadObjectList(xroot, ComponentDefs, "components", "component")

    End Sub


    ''' <summary>
    ''' Default property, so a(b) compares two models. Only Comment and Scale are compared. A
    ''' Nothing argument throws. VB string comparison treats Nothing and "" as equal.
    ''' </summary>
    Default ReadOnly Property isEqual(ByVal model As ModelDef) As Boolean
        Get
            If Me.Comment <> model.Comment Then Return False
            If Me.Scale <> model.Scale Then Return False
            Return True
        End Get
    End Property


    ''' <summary>
    ''' Returns the first problem found, or "" when the model is valid.
    ''' </summary>
    ReadOnly Property testErr As String
        Get
            If Trim(Comment) = "" Then Return "Не задано текстовое описание модели"
            If Scale <= 0 OrElse Scale > 10000000 Then Return "Задано недопустимое значение масштаба модели"
            Return ""
        End Get
    End Property


    ReadOnly Property GroupUsed(ByVal GroupId As Int32) As Boolean
        Get
            If ComponentDefs Is Nothing Then Return False
            For Each component In Me.ComponentDefs
                If component.GroupUsed(GroupId) Then Return True
            Next
            Return False
        End Get
    End Property


    ''' <summary>
    ''' True if the default indexed property of any component is True for ClassId. The result is
    ''' False when there are no components.
    ''' </summary>
    ReadOnly Property ClassUsedInThemeObjLink(ByVal ClassId As Int32)
        Get
            If ComponentDefs Is Nothing Then Return False
            For Each component In Me.ComponentDefs
                If component(ClassId) Then Return True
            Next
            Return False
        End Get
    End Property


    Function Test() As Boolean
        Dim res As Boolean = True
        If MyEBZ IsNot Nothing Then
            For Each simpleClass In MyEBZ.BcodeClasses
            Next
            For Each gr In MyEBZ.Groups
            Next
        End If
        If ComponentDefs IsNot Nothing Then
            For Each comp In ComponentDefs
                For Each pac In comp.BasePackageDefs
                Next
                For Each subComp In comp.SubComponents
                    For Each ppac In subComp.PackageDefs
                    Next
                Next
            Next
        End If
        Return res
    End Function


    ''' <summary>
    ''' The result holds the same ComponentDefs list instance as this model, so changes to that list
    ''' are seen through both. Only Comment is trimmed.
    ''' </summary>
    Function Clone() As ModelDef
        Dim res As New ModelDef
        res.Comment = Trim(Comment)
        res.Scale = Scale
        res.MyEBZ = MyEBZ
        res.ComponentDefs = ComponentDefs
        res.ErrTxt = ""
        Return res
    End Function


    Shared Function TbType2String(ByVal type As TbType) As String
        Select Case type
            Case ModelDef.TbType.AddTB_WithNotUniqueID
                Return "AddTB_WithNotUniqueID"
            Case ModelDef.TbType.AddTB_WithUniqueID
                Return "AddTB_WithUniqueID"
            Case ModelDef.TbType.AggrTB
                Return "AggrTB"
            Case ModelDef.TbType.AttrTB
                Return "AttrTB"
            Case ModelDef.TbType.CompTB
                Return "CompTB"
            Case ModelDef.TbType.LegendWithIndex
                Return "LegendWithIndex"
            Case ModelDef.TbType.LegendWithIndexAndIDF
                Return "LegendWithIndexAndIDF"
            Case ModelDef.TbType.LegendWithoutAddFields
                Return "LegendWithoutAddFields"
            Case ModelDef.TbType.MT
                Return "MT"
        End Select
        ' A value outside the enum gives "ERROR".
        Return "ERROR"
    End Function


    Shared Function String2TbType(ByVal val As String, ByRef FlagError As Boolean) As TbType
        FlagError = False
        Select Case Trim(val)
            Case "AddTB_WithNotUniqueID"
                Return ModelDef.TbType.AddTB_WithNotUniqueID
            Case "AddTB_WithUniqueID"
                Return ModelDef.TbType.AddTB_WithUniqueID
            Case "AggrTB"
                Return ModelDef.TbType.AggrTB
            Case "AttrTB"
                Return ModelDef.TbType.AttrTB
            Case "CompTB"
                Return ModelDef.TbType.CompTB
            Case "LegendWithIndex"
                Return ModelDef.TbType.LegendWithIndex
            Case "LegendWithIndexAndIDF"
                Return ModelDef.TbType.LegendWithIndexAndIDF
            Case "LegendWithoutAddFields"
                Return ModelDef.TbType.LegendWithoutAddFields
            Case "MT"
                Return ModelDef.TbType.MT
        End Select
        ' An unknown name still returns LegendWithoutAddFields, so callers must test FlagError
        ' rather than the result. Leading and trailing spaces are ignored.
        FlagError = True
        Return ModelDef.TbType.LegendWithoutAddFields
    End Function


    ' Функция заполняет ObjList объектами читаемыми из XML-представления
    ' Входные: root - элемент-предок, xmlListName - имя элемента, которому соответствует ObjList, 
    '          xmlElName - имя элементов, которые должны быть вложены в xmlListName (для проверки), 
    '          FlagObligate - флаг, что это поле не опциональное (если не найдено - это ошибка)
    ' Выходные: ObjList - заполняемый список объектов, ErrTxt - описание ошибки
    ' Возвращаемое: флаг, что ошибок не было
    Function XmlReadObjectList(Of elType As {Class, New})(ByVal root As XElement, ByRef ObjList As List(Of elType),
                                                          ByVal xmlListName As String, ByVal xmlElName As String,
                                                          Optional FlagObligate As Boolean = False) As Boolean
        Dim listEl As XElement = GetElByName(root, xmlListName)
        ' Missing list element: ObjList becomes Nothing. If FlagObligate is set, ErrTxt is set and
        ' the function ends without Return, so it gives False.
        If listEl Is Nothing Then
            ObjList = Nothing
            If FlagObligate Then
                ErrTxt = "не найден элемент " + xmlListName
            Else
                Return True
            End If
        Else
            ObjList = New List(Of elType)
            For Each el As XElement In listEl.Elements
                If el.Name.LocalName <> xmlElName Then
                    ' Items read before the bad child stay in ObjList.
                    ErrTxt = "элемент " + xmlListName + " содержит вложенные элементы отличные от " + xmlElName
                    Return False
                End If
                ' newObj is Object, so Fill is late-bound. elType must expose Fill(XElement,
                ' ModelDef) returning Boolean, or the call fails at run time.
                Dim newObj As Object = New elType
                If newObj.Fill(el, Me) Then
                    ObjList.Add(newObj)
                Else
                    Return False
                End If
            Next
            Return True
        End If
    End Function


    Shared Function string2int(ByVal srcValue As String, ByRef resValue As Int32) As String
        Try
            ' If CInt throws, resValue keeps its previous value.
            resValue = CInt(Trim(srcValue))
            Return ""
        Catch ex As Exception
            Return "ошибка в формате числа"
        End Try
    End Function


    Shared Function string2dbl(ByVal srcValue As String, ByRef resValue As Double) As String
        Try
            ' The comma is turned into a dot and the text is read in the invariant culture, so
            ' "1.5" and "1,5" both give 1.5 whatever the current culture.
            resValue = Double.Parse(Trim(srcValue.Replace(",", ".")), Globalization.CultureInfo.InvariantCulture)
            Return ""
        Catch ex As Exception
            Return "ошибка в формате числа"
        End Try
    End Function


    Shared Function string2bool(ByVal srcValue As String, ByRef resValue As Boolean) As String
        Select Case Trim(srcValue)
            ' Only the lowercase words match, so "True" is an error. On error resValue is left
            ' unchanged.
            Case "true"
                resValue = True
            Case "false"
                resValue = False
            Case Else
                Return "ошибка в формате"
        End Select
        Return ""
    End Function


    Shared Function GetElByName(ByVal root As XElement, ByVal Name As String) As XElement
        ' This returns only the first child with that name and no namespace. Nothing means the
        ' element is missing.
        Return root.Element(Name)
    End Function


    ' Функция заполняет Value значением из xml-элемента типа double (функция читает из XML-представления)
    ' Входные: root - элемент для опроса состояния xmlElement, Name - название xmlElement
    ' Выходные: Value - заполненное функцией значение, ErrTxt - описание ошибки
    ' Возвращаемое: тот же ErrTxt
    Shared Function xmlReadDbl(ByRef Value As Double, ByVal root As XElement, ByVal Name As String) As String
        Dim notSpec As Boolean = False
        Dim ErrTxt = xmlReadDblOrUndef(Value, notSpec, root, Name)
        If Not ErrTxt = "" Then Return ErrTxt
        ' A missing element is an error here, unlike the OrUndef variant.
        If notSpec Then Return Name + " - не задано"
        Return ""
    End Function


    ' Функция заполняет Value значением из xml-элемента типа double учитывающая "неуказанность" (функция читает из XML-представления)
    ' Входные: root - элемент для опроса состояния xmlElement, Name - название xmlElement
    ' Выходные: Value - заполненное функцией значение, notSpecified - признак, что xmlElement не указан
    '           ErrTxt - описание ошибки
    ' Возвращаемое: тот же ErrTxt
    Shared Function xmlReadDblOrUndef(ByRef Value As Double, ByRef notSpecified As Boolean,
                                      ByVal root As XElement, ByVal Name As String) As String
        Dim ValueEl As XElement = GetElByName(root, Name)
        If ValueEl IsNot Nothing Then
            notSpecified = False
            Dim ErrTxt As String = string2dbl(ValueEl.Value, Value)
            If ErrTxt <> "" Then Return Name + " - " + ErrTxt
        Else
            ' When the element is missing, Value is left untouched, so the caller's preset value
            ' acts as the default.
            notSpecified = True
        End If
        Return ""
    End Function


    ' Функция заполняет Value значением из xml-элемента типа int32 (функция читает из XML-представления)
    ' Входные: root - элемент для опроса состояния xmlElement, Name - название xmlElement
    ' Выходные: Value - заполненное функцией значение, ErrTxt - описание ошибки
    ' Возвращаемое: тот же ErrTxt
    Shared Function xmlReadInt(ByRef Value As Int32, ByVal root As XElement, ByVal Name As String) As String
        Dim notSpec As Boolean = False
        Dim ErrTxt = xmlReadIntOrUndef(Value, notSpec, root, Name)
        If Not ErrTxt = "" Then Return ErrTxt
        If notSpec Then Return Name + " - не задано"
        Return ""
    End Function


    ' Функция заполняет Value значением из xml-элемента типа int32 учитывающая "неуказанность" (функция читает из XML-представления)
    ' Входные: root - элемент для опроса состояния xmlElement, Name - название xmlElement
    ' Выходные: Value - заполненное функцией значение, notSpecified - признак, что xmlElement не указан
    '           ErrTxt - описание ошибки
    ' Возвращаемое: тот же ErrTxt
    Shared Function xmlReadIntOrUndef(ByRef Value As Int32, ByRef notSpecified As Boolean,
                                      ByVal root As XElement, ByVal Name As String) As String
        Dim ValueEl As XElement = GetElByName(root, Name)
        If ValueEl IsNot Nothing Then
            notSpecified = False
            Dim ErrTxt As String = string2int(ValueEl.Value, Value)
            If ErrTxt <> "" Then Return Name + " - " + ErrTxt
        Else
            notSpecified = True
        End If
        Return ""
    End Function


    ' Функция заполняет Value значением из xml-элемента типа bool (функция читает из XML-представления)
    ' Входные: root - элемент для опроса состояния xmlElement, Name - название xmlElement
    ' Выходные: Value - заполненное функцией значение, ErrTxt - описание ошибки (Name if Value not specified)
    ' Возвращаемое: тот же ErrTxt
    Shared Function xmlReadBool(ByRef Value As Boolean, ByVal root As XElement, ByVal Name As String) As String
        Dim notSpec As Boolean = False
        Dim ErrTxt = xmlReadBoolOrUndef(Value, notSpec, root, Name)
        If Not ErrTxt = "" Then Return ErrTxt
        If notSpec Then Return Name + " - не задано"
        Return ""
    End Function


    ' Функция заполняет Value значением из xml-элемента типа bool учитывающая "неуказанность" (функция читает из XML-представления)
    ' Входные: root - элемент для опроса состояния xmlElement, Name - название xmlElement
    ' Выходные: Value - заполненное функцией значение, notSpecified - признак, что xmlElement не указан
    '           ErrTxt - описание ошибки
    ' Возвращаемое: тот же ErrTxt
    Shared Function xmlReadBoolOrUndef(ByRef Value As Boolean, ByRef notSpecified As Boolean,
                                       ByVal root As XElement, ByVal Name As String) As String
        Dim ValueEl As XElement = GetElByName(root, Name)
        If ValueEl IsNot Nothing Then
            notSpecified = False
            Dim ErrTxt As String = string2bool(ValueEl.Value, Value)
            If ErrTxt <> "" Then Return Name + " - " + ErrTxt
        Else
            notSpecified = True
        End If
        Return ""
    End Function


    ' Функция возвращает строку из xml-дескриптора (функция читает из XML-представления)
    ' Входные: root - элемент для опроса состояния xmlElement, Name - название xmlElement
    ' Возвращаемое: строка
    Shared Function xmlReadString(ByVal root As XElement, ByVal Name As String) As String
        Dim ValueEl As XElement = GetElByName(root, Name)
        ' A missing element and an empty one both give "".
        If ValueEl IsNot Nothing Then Return Trim(ValueEl.Value)
        Return ""
    End Function


    ' Функция заполняет resList списком целых значений из вложенных xml-элементов root с именем elName (функция читает из XML-представления)
    ' Входные: root - элемент-предок для чтения, resList - заполняемый список, elName - имя вложенных элементов 
    ' Возвращаемое: ErrTxt
    Shared Function xmlReadIntList(ByVal root As XElement, ByVal resList As List(Of Int32), ByVal elName As String) As String
        ' resList must not be Nothing. Values read before an error stay in it. No children gives
        ' "" and adds nothing.
        For Each el As XElement In root.Elements
            If el.Name.LocalName <> elName Then Return "содержит вложенные элементы отличные от " + elName
            Dim Value As Int32 = 0
            Dim ErrTxt As String = string2int(el.Value, Value)
            If ErrTxt = "" Then
                resList.Add(Value)
            Else
                Return elName + " - " + ErrTxt
            End If
        Next
        Return ""
    End Function


    Sub XML_Put(ByVal xmlPath As String)
        Dim ns = XNamespace.Get("")
        Dim modelName = ns.GetName("model")
        Dim commentName = ns.GetName("comment")
        Dim scaleName = ns.GetName("scale")
        Dim ebzName = ns.GetName("myEBZ")
        Dim bcodeClassesName = ns.GetName("bcodeClasses")
        Dim bcodeGroupsName = ns.GetName("bcodeGroups")
        Dim bcodesName = ns.GetName("bcodes")
        Dim componentsName = ns.GetName("components")

        Dim xDoc = New XDocument(New XDeclaration("1.0", "utf-8", Nothing))
        With xDoc
            Dim el1 = New XElement(modelName)
            With el1
                Dim el As XElement
                el = New XElement(commentName) : el.Add("""""") : .Add(el)
                el = New XElement(scaleName) : el.Add("200") : .Add(el)
                el = New XElement(ebzName)
                    Dim el2 As XElement
                    el2 = New XElement(bcodeClassesName) : el2.Add("") : el.Add(el2)
                    el2 = New XElement(bcodeGroupsName) : el2.Add("") : el.Add(el2)
                    el2 = New XElement(bcodesName) : el2.Add("") : el.Add(el2)
                .Add(el)
                el = New XElement(componentsName) : el.Add("") : .Add(el)
            End With
            .Add(el1)
        End With
        ' The skeleton above only fixes element order. These lines overwrite its placeholder
        ' values. When ComponentDefs is Nothing an empty "components" element is still written, so
        ' reading the file back yields an empty list, not Nothing.
        With xDoc.Root
            Dim xx As XElement = Nothing
            .<comment>.Value = Trim(Comment)
            ' Str puts a leading space before non-negative numbers, e.g. Str(200) gives " 200", so
            ' Trim is needed to write "200".
            .<scale>.Value = Trim(Str(Scale))
            If MyEBZ IsNot Nothing Then
                xx = .Element("myEBZ")
                MyEBZ.XML_Put(xx)
            End If
            If ComponentDefs IsNot Nothing Then
                xx = .Element("components")
                Dim i As Int32
                For i = 0 To ComponentDefs.Count - 1
                    xx.Add(ComponentDefs(i).putXML)
                Next
            End If
        End With
        xDoc.Save(xmlPath)
    End Sub


    ''' <summary>
    ''' The write order (comment, scale, EBZ, list header, components) must match fGet exactly. The
    ''' result is True only when obj is Nothing and just the null marker was written.
    ''' </summary>
    Shared Function fPut(ByVal F As PutGet, ByVal obj As ModelDef) As Boolean
        If F.PutIsObjectNothing(obj) Then Return True
        F.PutStr(obj.Comment)
        F.PutInt(obj.Scale)
        EBZ.fPut(F, obj.MyEBZ)
        If F.PutListHeader(obj.ComponentDefs) Then
            For i = 0 To obj.ComponentDefs.Count - 1
                ComponentDef.fPut(F, obj.ComponentDefs(i))
            Next
        End If
        Return False
    End Function


    Shared Function fGet(ByVal F As PutGet) As ModelDef
        If F.GetIsObjectNothing Then Return Nothing
        Dim res = New ModelDef
        res.Comment = F.GetStr
        res.Scale = F.GetInt
        res.MyEBZ = EBZ.fGet(F)
        Dim cnt As Int32 = F.GetListHeader
        ' A negative header leaves ComponentDefs as the empty list made by New(), never Nothing.
        If cnt >= 0 Then
            For i = 0 To cnt - 1
                res.ComponentDefs.Add(ComponentDef.fGet(F))
            Next
        End If
        Return res
    End Function

End Class
