' Describes a theme of a model package: its naming, geometry, role, attributes and optional border
' links to object classes. Fill builds it from XML and stops at the first error, leaving the text
' in the model's ErrTxt; putXML writes the matching elements, and fPut/fGet stream the same fields
' through PutGet in a fixed order. ThemeAllowedBcodeClasses combines the classifying attribute
' with an EBZ catalogue to work out which Bcode classes the theme's objects may take. BorderRefs
' holds Nothing rather than an empty link set, a rule that Fill, DeleteNullRefs, isEqual and
' putXML follow.
Imports System.Xml.Linq
Class ThemeDef
    Public ID As Integer = 0 'id
    Public Comment As String = ""
    Public MandatoryFlag As Boolean = False 'как правило=true Class Mandatory Theme Flag {X (1),»
    Public BaseName As String = ""
    Public NameTmpl As New NameTemplate(NameTemplate.PrefixType.None, NameTemplate.MultiPostfixType.None) 'шаблон имен создаваемых тем для конкретных объектов
    Public GeomType As ThemeGeomType = ThemeGeomType.Point   'Class geometry {Point (1),»
    Public Role As ThemeRole = ThemeRole.GeoObjects 'Class role {"GeoObjects» (0),»
    Public FlagServiceObjects As Boolean = False 'Class service Objects Flag {no (0), yes (1), when there are orders of elements of this section {no (0)},»
    Public Attributes As New List(Of ModelAttrDef) 'Class attributes
    ''' <summary>
    ''' Nothing means the theme has no border links; Fill and DeleteNullRefs reset it to Nothing
    ''' instead of keeping an empty set.
    ''' </summary>
    Public BorderRefs As ThemeAllObjLinks = Nothing 'границы чтобы не использовал функцию создания объектов за границами их распространения subsection border’s signs {yes, no} Class is not mandatory

    ''' <summary>
    ''' Reads id, comment, mandatoryFlag, baseName, the optional nameTemplate, geometryType, role,
    ''' serviceObjectsFlag, attributes and borders. It returns False at the first failure, with the
    ''' message left in myModel.ErrTxt.
    ''' </summary>
    Public Function Fill(root As XElement, myModel As ModelDef) As Boolean
        Dim GeomTypeFlagError As Boolean = False, RoleFlagError As Boolean = False
        Dim el As XElement = Nothing

        myModel.ErrTxt = ModelDef.XmlReadInt(ID, root, "id")
        If myModel.ErrTxt <> "" Then Return False

        Comment = ModelDef.XmlReadString(root, "comment")
        myModel.ErrTxt = ModelDef.XmlReadBool(MandatoryFlag, root, "mandatoryFlag")
        If myModel.ErrTxt <> "" Then Return False
        BaseName = ModelDef.XmlReadString(root, "baseName")

        ' Without a nameTemplate element, the default template from the field initializer is kept.
        el = ModelDef.GetElByName(root, "nameTemplate")
        If el IsNot Nothing Then
            NameTmpl = New NameTemplate(el, myModel)
            If myModel.ErrTxt <> "" Then Return False
        End If

        ' The converters report unknown text only through their ByRef flag and still return Point
        ' or GeoObjects. The flag, not the returned value, decides whether reading failed.
        GeomType = String2ThemeGeomType(ModelDef.XmlReadString(root, "geometryType"), GeomTypeFlagError)
        If GeomTypeFlagError Then
            myModel.ErrTxt = "Неверное значение параметра geometryType"
            Return False
        End If
        Role = String2ThemeRole(ModelDef.XmlReadString(root, "role"), RoleFlagError)
        If RoleFlagError Then
            myModel.ErrTxt = "Неверное значение параметра role"
            Return False
        End If
        myModel.ErrTxt = ModelDef.XmlReadBool(FlagServiceObjects, root, "serviceObjectsFlag")
        If myModel.ErrTxt <> "" Then Return False
        ' The attribute list is replaced only when an attributes element exists. ErrTxt is checked
        ' after each element because getXML reports its errors there.
        el = ModelDef.GetElByName(root, "attributes")
        If el IsNot Nothing Then
            Attributes = New List(Of ModelAttrDef)
            For Each oEl In el.Elements
                Attributes.Add(ModelAttrDef.getXML(oEl, myModel))
                If myModel.ErrTxt <> "" Then Return False
            Next
        End If

        ' A fresh link set receives the borders list. When ObjLinks is still Nothing after the
        ' read, BorderRefs itself is set to Nothing.
        BorderRefs = New ThemeAllObjLinks
        If Not myModel.XmlReadObjectList(Of ThemeObjLink)(root, BorderRefs.ObjLinks, "borders", "themeObjLink", False) Then Return False
        If BorderRefs.ObjLinks Is Nothing Then BorderRefs = Nothing
        Return True
    End Function
    ''' <summary>
    ''' Default indexer returning Object: whatever the border set's own indexer gives for the class
    ''' id, or False when the theme has no borders.
    ''' </summary>
    Default Public ReadOnly Property ClassUsedInThemeObjLink(ClassId As Integer) As Object
        Get
            If BorderRefs IsNot Nothing Then
                Return BorderRefs(ClassId)
            Else
                Return False
            End If
        End Get
    End Property
    ''' <summary>
    ''' True when any attribute reports the group id through its default indexer; a Nothing or empty
    ''' list gives False.
    ''' </summary>
    Public ReadOnly Property GroupUsed(GroupId As Integer) As Boolean
        Get
            If Attributes IsNot Nothing Then
                For Each a In Attributes
                    If a(GroupId) Then Return True
                Next
            End If
            Return False
        End Get
    End Property
    ''' <summary>
    ''' ID and Attributes are not compared, and the text fields are compared exactly, without
    ''' trimming or case folding. NameTmpl is compared through its default indexer. Border sets
    ''' count as equal when both are Nothing or when BorderRefs.isEqual holds.
    ''' </summary>
    Public ReadOnly Property isEqual(theme As ThemeDef) As Boolean
        Get
            If Comment = theme.Comment AndAlso
                MandatoryFlag = theme.MandatoryFlag AndAlso
                BaseName = theme.BaseName AndAlso
                NameTmpl(theme.NameTmpl) AndAlso
                GeomType = theme.GeomType AndAlso
                Role = theme.Role AndAlso
                FlagServiceObjects = theme.FlagServiceObjects Then
                If BorderRefs Is Nothing Then
                    Return theme.BorderRefs Is Nothing
                Else
                    If theme.BorderRefs Is Nothing Then Return False Else Return BorderRefs.isEqual(theme.BorderRefs)
                End If
            End If
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Returns an empty string when the theme is valid, otherwise the first message. Base names
    ''' must be non-blank and unique within srcPack.Themes, compared trimmed and case-insensitively;
    ''' the theme passed as srcTheme is skipped by reference.
    ''' </summary>
    Public ReadOnly Property testErr(srcComp As ComponentDef,
            srcSubComp As SubComponentDef,
            srcPack As PackageDef, Optional srcTheme As ThemeDef = Nothing) As String
        Get
            testErr = "" 'Считаем, что ошибок нет
            If Trim(BaseName) = "" Then Return "Не задано базовое имя темы"
            If srcPack.Themes IsNot Nothing Then
                For Each a In srcPack.Themes
                    If srcTheme IsNot Nothing AndAlso a Is srcTheme Then Continue For 'Проверка чобы не проверял сам себя
                    If Trim(BaseName).ToUpper = Trim(a.BaseName.ToUpper) Then Return "Задано повторяющееся базовое имя темы в текущем пакете"
                Next
            End If
        End Get
    End Property
    Public ReadOnly Property FindFirstAttributeByRole(TagRole As ModelAttrDef.FieldRoleType) As ModelAttrDef
        Get
            ' Returns the first attribute in list order that has the given role, or Nothing when
            ' none has it.
            For Each a In Attributes
                If a.FieldRole = TagRole Then Return a
            Next
            Return Nothing
        End Get
    End Property
    '''<summary>Если Нотхинг, значит Тема предопределенная и классифицируется единым классом (или запретом к классифицированию). 
    '''  Если тема не Нотхинг-должен быть в ней один классификационный ообязательный атрибут 18 национальных или 37 служебный Коды классификаций́, по нему и идет привязка нименклатуры</summary>
    Public ReadOnly Property FindFirstClassifyingAttribute As ModelAttrLcodeRefFieldDef
        Get
            ' Only attributes with the Classifying role and the AttrLcodeRef field type match,
            ' which the cast relies on.
            For Each a In Attributes
                If a.FieldRole = ModelAttrDef.FieldRoleType.Classifying AndAlso a.FieldModelType = ModelAttrDef.ModelFieldType.AttrLcodeRef Then Return CType(a, ModelAttrLcodeRefFieldDef)
            Next
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Returns Nothing when there is no classifying attribute, and otherwise a list that may be
    ''' empty. If any added condition of that attribute carries a ModelLcodeRestriction, the classes
    ''' come from the restricted groups. Otherwise the result is every class in MyEBZ.BcodeClasses
    ''' whose geometry matches the theme.
    ''' </summary>
    Public ReadOnly Property ThemeAllowedBcodeClasses(MyEBZ As EBZ) As List(Of BcodeClass)
        Get
            Dim A = FindFirstClassifyingAttribute 'Если ничего нет, значит классифицируется единым классом
            If A Is Nothing Then Return Nothing
            Dim af As New List(Of BcodeClass)
            Dim HasFlag = False
            ' HasFlag becomes True only when AddConditions exists and holds a
            ' ModelLcodeRestriction. For that reason, the else branch below can iterate
            ' AddConditions without a Nothing check.
            If A.AddConditions IsNot Nothing Then
                For Each a1 In A.AddConditions
                    If a1.ConditionParameters IsNot Nothing AndAlso
                        TypeOf a1.ConditionParameters Is ModelLcodeRestriction Then
                        HasFlag = True
                        Exit For
                    End If
                Next
            End If
            If Not HasFlag Then
                Dim TypeOfClass As EBZel.GeometryType
                ' Coverage maps to Area classes, so a Coverage theme and an Area theme get the
                ' same class list.
                Select Case GeomType
                    Case ThemeGeomType.Point
                        TypeOfClass = EBZel.GeometryType.Point
                    Case ThemeGeomType.Line
                        TypeOfClass = EBZel.GeometryType.Line
                    Case ThemeGeomType.Area
                        TypeOfClass = EBZel.GeometryType.Area
                    Case ThemeGeomType.Coverage
                        TypeOfClass = EBZel.GeometryType.Area
                End Select
                If MyEBZ.BcodeClasses IsNot Nothing Then
                    For Each gx In MyEBZ.BcodeClasses
                        If gx.ClassGeomType = TypeOfClass Then
                            af.Add(gx)
                        End If
                    Next
                End If
            Else
                ' Group ids are gathered from all restricting conditions without duplicates, in
                ' first-seen order. For example, restrictions listing groups 3,5 and 5,7 give
                ' 3,5,7.
                Dim af0 As New List(Of Integer)
                For Each a1 In A.AddConditions
                    If a1.ConditionParameters IsNot Nothing AndAlso
                        TypeOf a1.ConditionParameters Is ModelLcodeRestriction Then
                        For Each gid In CType(a1.ConditionParameters, ModelLcodeRestriction).BcodeGroupIds
                            If af0.Contains(gid) Then Continue For
                            af0.Add(gid)
                        Next
                    End If
                Next
                ' Each group is resolved through MyEBZ's default indexer, and each of its class
                ' ids through BcodeClassById. Missing groups, groups without class ids and
                ' unresolved classes are skipped, and a class shared by two groups is added once.
                For Each gid In af0
                    Dim t = MyEBZ(gid)
                    If t Is Nothing OrElse t.ClassIds Is Nothing Then Continue For
                    For Each ClassId In t.ClassIds
                        Dim b = MyEBZ.BcodeClassById(ClassId)
                        If b Is Nothing OrElse af.Contains(b) Then Continue For
                        af.Add(b)
                    Next
                Next
            End If
            Return af
        End Get
    End Property

    Public Function Clone() As ThemeDef
        Dim af As New ThemeDef
        af.ID = ID
        ' Comment and BaseName are trimmed in the copy. NameTmpl and BorderRefs get their own
        ' clones, while the Attributes list object is shared with the source.
        af.Comment = Trim(Comment)
        af.MandatoryFlag = MandatoryFlag
        af.BaseName = Trim(BaseName)
        af.NameTmpl = NameTmpl.Clone

        af.GeomType = GeomType
        af.Role = Role
        af.FlagServiceObjects = FlagServiceObjects
        af.Attributes = Attributes
        af.BorderRefs = Nothing
        If BorderRefs IsNot Nothing Then af.BorderRefs = BorderRefs.Clone
        Return af
    End Function
    ''' <summary>
    ''' Lets the link set drop its null references, then sets BorderRefs to Nothing when no links
    ''' remain, keeping the Nothing-for-no-borders rule.
    ''' </summary>
    Public Sub DeleteNullRefs()
        If BorderRefs Is Nothing Then Return
        BorderRefs.DeleteNullRefs()
        If BorderRefs.ObjLinks.Count = 0 Then BorderRefs = Nothing
    End Sub

    Public Enum ThemeRole
        GeoObjects = 0
        Directions = 1
    End Enum
    ''' <summary>
    ''' An out-of-range value gives "ERROR", which String2ThemeRole does not accept.
    ''' </summary>
    Public Shared Function ThemeRole2String(val As ThemeRole) As String
        Select Case val
            Case ThemeRole.Directions
                Return "Dir"
            Case ThemeRole.GeoObjects
                Return "GeoObjects"
            Case Else
                Return "ERROR"
        End Select
    End Function
    ''' <summary>
    ''' Matching is case-sensitive after trimming; any other text sets FlagError and returns
    ''' GeoObjects.
    ''' </summary>
    Public Shared Function String2ThemeRole(val As String, ByRef FlagError As Boolean) As ThemeRole
        FlagError = False
        Select Case Trim(val)
            Case "Dir"
                Return ThemeRole.Directions
            Case "GeoObjects"
                Return ThemeRole.GeoObjects
            Case Else
                FlagError = True
                Return ThemeRole.GeoObjects
        End Select
    End Function
    Public Enum ThemeGeomType
        Point = 0
        Line = 1
        Area = 2
        Coverage = 3
    End Enum
    Public Shared Function ThemeGeomType2String(val As ThemeGeomType) As String
        Select Case val
            Case ThemeGeomType.Area
                Return "Area"
            Case ThemeGeomType.Coverage
                Return "Coverage"
            Case ThemeGeomType.Line
                Return "Line"
            Case ThemeGeomType.Point
                Return "Point"
            Case Else
                Return "ERROR"
        End Select
    End Function
    ''' <summary>
    ''' Matching is case-sensitive after trimming; unknown text sets FlagError and falls back to
    ''' Point.
    ''' </summary>
    Public Shared Function String2ThemeGeomType(val As String, ByRef FlagError As Boolean) As ThemeGeomType
        FlagError = False
        Select Case Trim(val)
            Case "Area"
                Return ThemeGeomType.Area
            Case "Coverage"
                Return ThemeGeomType.Coverage
            Case "Line"
                Return ThemeGeomType.Line
            Case "Point"
                Return ThemeGeomType.Point
            Case Else
                FlagError = True
                Return ThemeGeomType.Point
        End Select
    End Function

    ''' <summary>
    ''' Every text value in the template is overwritten, and nameTemplate is appended after baseName
    ''' when present. An attributes element is always written, even when it is empty.
    ''' </summary>
    Public Function putXML() As XElement
        Dim x As XElement = Nothing, x1 As XElement = Nothing, x2 As XElement = Nothing
        x1 = <theme>
                 <id>0</id>
                 <comment>Comment</comment>
                 <mandatoryFlag>false</mandatoryFlag>
                 <geometryType></geometryType>
                 <role></role>
                 <serviceObjectsFlag></serviceObjectsFlag>
                 <baseName>Base</baseName>
             </theme>
        x = New XElement(x1)
        With x
            .<id>.Value = Trim(Str(ID))
            .<comment>.Value = Trim(Comment)
            .<mandatoryFlag>.Value = ComponentDef.boolean2XML(MandatoryFlag)
            .<geometryType>.Value = ThemeGeomType2String(GeomType)
            .<role>.Value = ThemeRole2String(Role)
            .<serviceObjectsFlag>.Value = ComponentDef.boolean2XML(FlagServiceObjects)
            .<baseName>.Value = Trim(BaseName)
            If NameTmpl IsNot Nothing Then .Add(NameTmpl.putXML)
        End With

        x2 = New XElement(XNamespace.Get("") + "attributes")
        x.Add(x2)
        For i = 0 To Attributes.Count - 1
            x2.Add(Attributes(i).putXML)
        Next

        ' Borders are written only when at least one link exists, so an empty set produces no
        ' element, as Fill expects.
        If BorderRefs IsNot Nothing AndAlso BorderRefs.ObjLinks.Count > 0 Then
            x2 = New XElement(XNamespace.Get("") + "borders")
            x.Add(x2)
            For i = 0 To BorderRefs.ObjLinks.Count - 1
                x2.Add(BorderRefs.ObjLinks(i).putXML)
            Next
        End If
        Return x
    End Function
    ''' <summary>
    ''' Field order must match fGet, and enums are written as integers. The name template and
    ''' borders are written by their own classes, with borders last.
    ''' </summary>
    Public Shared Function fPut(ByVal F As PutGet, ByVal obj As ThemeDef) As Boolean
        If F.PutIsObjectNothing(obj) Then Return True
        F.PutInt(obj.ID)
        F.PutStr(obj.Comment)
        F.PutBol(obj.MandatoryFlag)
        F.PutStr(obj.BaseName)
        NameTemplate.fPut(F, obj.NameTmpl)
        F.PutInt(obj.GeomType)
        F.PutInt(obj.Role)
        F.PutBol(obj.FlagServiceObjects)
        If F.PutListHeader(obj.Attributes) Then
            For Index As Integer = 0 To obj.Attributes.Count - 1
                ModelAttrDef.fPut(F, obj.Attributes(Index))
            Next
        End If
        ThemeAllObjLinks.fPut(F, obj.BorderRefs)
    End Function
    ''' <summary>
    ''' Returns Nothing when the stream marks the object as Nothing. Fields are read in fPut's
    ''' order, and a negative list header leaves the empty Attributes list from the initializer.
    ''' </summary>
    Public Shared Function fGet(ByVal F As PutGet) As ThemeDef
        If F.GetIsObjectNothing Then Exit Function
        Dim i As Integer
        Dim obj As ThemeDef
        obj = New ThemeDef
        obj.ID = F.GetInt()
        obj.Comment = F.GetStr()
        obj.MandatoryFlag = F.GetBol()
        obj.BaseName = F.GetStr()
        obj.NameTmpl = NameTemplate.fGet(F)
        obj.GeomType = F.GetInt()
        obj.Role = F.GetInt()
        obj.FlagServiceObjects = F.GetBol()
        i = F.GetListHeader
        If i >= 0 Then
            For Index As Integer = 0 To i - 1
                obj.Attributes.Add(ModelAttrDef.fGet(F))
            Next
        End If
        obj.BorderRefs = ThemeAllObjLinks.fGet(F)
        Return obj
    End Function

End Class
