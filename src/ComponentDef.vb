' ComponentDef describes one component of a model: its text, scale, flags, base name, name
' template and legend table settings, plus the subcomponents and base packages it contains. Fill
' builds it from XML and putXML writes it back; fPut and fGet do the same for a PutGet stream and
' must keep the same field order. Fill reports errors through myModel.ErrTxt, while testErr
' returns its message as a string. The indexer and GroupUsed search the nested subcomponents and
' packages. FreeSubcomponent_ID and FreePackage_ID pass the IDs in use to FreeID to find the next
' free one.
Imports MapTools
Imports System.Xml.Linq
Imports System.Math
Friend Class ComponentDef
    Public Comment As String = ""         'комментарий к компоненте
    Public Scale As Integer = 0
    Public MandatoryFlag As Boolean = False
    Public TopoFlag As Boolean = False

    Public BaseName As String = ""        'базовое имя компоненты (по нему формируется имя таблицы)
    Public NameTmpl As NameTemplate = New NameTemplate(NameTemplate.PrefixType.None, NameTemplate.MultiPostfixType.None)

    Public LegendType As ModelDef.TbType = ModelDef.TbType.LegendWithoutAddFields 'тип таблицы слоя легенда
    Public LegendBcodeRestriction As ModelBcodeRestriction = Nothing             '!ограниечие на значения кодов БК, которые должны быть в таблицы для этого вида КМРЗ
    ''' <summary>
    ''' Nothing and an empty list are treated differently. Fill creates the list only when the
    ''' legendIndexConditions element exists, isEqual finds Nothing unequal to an empty list, and
    ''' testErr rejects even an empty list for LegendWithoutAddFields.
    ''' </summary>
    Public LegendIndexConditions As List(Of ModelTextCondition) = Nothing       'условия для проверки текстового поля Index таблицы Legend, эл. этого списка объед. по "И"
    ''' <summary>
    ''' Both lists are created with the object. fGet appends to them, so after fGet they are empty
    ''' rather than Nothing.
    ''' </summary>
    Public SubComponents As New List(Of SubComponentDef)        'вхожд. в комп подкомп
    Public BasePackageDefs As New List(Of PackageDef)           'вхожд. в комп. пакеты
    '!!Function, заполняющая описание компоненты из XML-элемента root
    Public Function Fill(root As XElement, myModel As ModelDef) As Boolean
        ' Fields are read in a fixed order, and Fill returns False at the first failure. When the
        ' nameTemplate, bcodeRestriction or legendIndexConditions element is absent, the field
        ' keeps its default: a template with no prefix or postfix, or Nothing.
        Dim errFlag As Boolean
        Dim el As XElement = Nothing
        errFlag = False
        Comment = ModelDef.xmlReadString(root, "comment")
        ' xmlReadInt and xmlReadBool return error text instead of a flag; an empty string means
        ' success. Each read is therefore followed by a check of ErrTxt.
        myModel.ErrTxt = ModelDef.xmlReadInt(Scale, root, "scale")
        If myModel.ErrTxt <> "" Then Return False
        myModel.ErrTxt = ModelDef.xmlReadBool(MandatoryFlag, root, "mandatoryFlag")
        If myModel.ErrTxt <> "" Then Return False
        myModel.ErrTxt = ModelDef.xmlReadBool(TopoFlag, root, "topoFlag")
        If myModel.ErrTxt <> "" Then Return False
        BaseName = ModelDef.xmlReadString(root, "baseName")
        el = ModelDef.GetElByName(root, "nameTemplate")
        If el IsNot Nothing Then
            ' The NameTemplate constructor reports problems only through myModel.ErrTxt. The check
            ' right after it works because the earlier checks guarantee ErrTxt is empty at this
            ' point.
            NameTmpl = New NameTemplate(el, myModel)
            If myModel.ErrTxt <> "" Then Return False
        End If
        Dim legendTypeStr As String = ModelDef.xmlReadString(root, "legendType")
        LegendType = ModelDef.String2TbType(legendTypeStr, errFlag)
        ' errFlag is passed to String2TbType and then checked here, so an unrecognised legendType
        ' text fails the whole Fill.
        If errFlag Then
            myModel.ErrTxt = "Ошибка в значении параметра legendType в описании компоненты"
            Return False
        End If
        el = ModelDef.GetElByName(root, "bcodeRestriction")
        If el IsNot Nothing Then
            LegendBcodeRestriction = New ModelBcodeRestriction(el, myModel)
            If myModel.ErrTxt <> "" Then Return False
        End If
        el = ModelDef.GetElByName(root, "legendIndexConditions")
        If el IsNot Nothing Then
            LegendIndexConditions = New List(Of ModelTextCondition)
            For Each condEl As XElement In el.Elements
                If condEl.Name.LocalName <> "textCondition" Then
                    myModel.ErrTxt = "В группе legendIndexConditions присутствует элемент отличный от textCondition"
                End If
                ' Conditions are added in document order. isEqual compares them position by
                ' position, so reordering them in the XML makes two otherwise equal components
                ' differ.
                LegendIndexConditions.Add(ModelAddCondition.getXML(condEl, myModel))
                If myModel.ErrTxt <> "" Then Return False
            Next
        End If
        If Not myModel.XmlReadObjectList(Of SubComponentDef)(root, SubComponents, "subComponents", "subComponent", False) Then Return False
        If Not myModel.XmlReadObjectList(Of PackageDef)(root, BasePackageDefs, "basePackages", "package", False) Then Return False
        Return True
    End Function
    '!!Индексатор, определяющий, используется ли класс объектов с номером ClassId в данной структуре
    Default Public ReadOnly Property ClassUsedInThemeObjLink(ClassId As Integer)
        Get
            ' Direct subcomponents are searched first, then base packages, and the first match
            ' returns True. Packages held inside a subcomponent are left to SubComponentDef's own
            ' indexer.
            If SubComponents IsNot Nothing Then
                For Each SubcompDef As SubComponentDef In SubComponents
                    If SubcompDef(ClassId) Then Return True
                Next
            End If
            If BasePackageDefs IsNot Nothing Then
                For Each pacDef As PackageDef In BasePackageDefs
                    If pacDef(ClassId) Then Return True
                Next
            End If
            Return False
        End Get
    End Property
    'Свойство, определяющее, используется ли соответствующая данной группа ссылочных объектов в данном разделе
    Public ReadOnly Property GroupUsed(GroupId As Integer) As Boolean
        Get
            ' A group counts as used if the legend restriction lists its ID, or if any
            ' subcomponent or base package reports it.
            If LegendBcodeRestriction IsNot Nothing AndAlso LegendBcodeRestriction.BcodeGroupIds.Contains(GroupId) Then Return True
            If SubComponents IsNot Nothing Then
                For Each subcompDef As SubComponentDef In SubComponents
                    If subcompDef.GroupUsed(GroupId) Then Return True
                Next
            End If
            If BasePackageDefs IsNot Nothing Then
                For Each packageDef As PackageDef In BasePackageDefs
                    If packageDef.GroupUsed(GroupId) Then Return True
                Next
            End If
            Return False
        End Get
    End Property
    '!!property, задающий, совпадает ли комп с определ текстом comp XML
    Public ReadOnly Property isEqual(comp As ComponentDef) As Boolean
        Get
            ' NameTmpl(comp.NameTmpl) calls NameTemplate's default property to compare the two
            ' templates. Comment is compared exactly here, without the trimming testErr uses.
            ' SubComponents and BasePackageDefs take no part in the comparison.
            If (Comment <> comp.Comment) OrElse (Scale <> comp.Scale) OrElse (MandatoryFlag <> comp.MandatoryFlag) OrElse (TopoFlag <> comp.TopoFlag) OrElse
               (BaseName <> comp.BaseName) OrElse (NameTmpl(comp.NameTmpl) = False) OrElse (LegendType <> comp.LegendType) Then Return False
            ' If only one side has a restriction, the components are unequal; if both are Nothing,
            ' this part counts as equal.
            If LegendBcodeRestriction Is Nothing Then
                If comp.LegendBcodeRestriction IsNot Nothing Then Return False
            Else
                If comp.LegendBcodeRestriction Is Nothing OrElse LegendBcodeRestriction.isEqual(comp.LegendBcodeRestriction) = False Then Return False
            End If
            If LegendIndexConditions Is Nothing Then
                If comp.LegendIndexConditions IsNot Nothing Then Return False
            Else
                If comp.LegendIndexConditions Is Nothing Then Return False
                ' The condition lists are equal only when they have the same length and each pair
                ' at the same index is equal.
                If LegendIndexConditions.Count <> comp.LegendIndexConditions.Count Then Return False
                For I As Integer = 0 To LegendIndexConditions.Count - 1
                    If LegendIndexConditions(I).isEqual(comp.LegendIndexConditions(I)) = False Then Return False
                Next
            End If

            Return True
        End Get
    End Property

    '!!Свойство, проверяющее описание компоненты на корректность
    Public ReadOnly Property testErr(myModel As ModelDef, Optional srcComp As ComponentDef = Nothing) As String
        Get
            ' testErr returns the first problem it finds as text, or an empty string when none is
            ' found. Both the text and the base name must be non-blank after trimming.
            If Trim(Comment) = "" Then Return "Не задано текстовое описание компоненты"
            If Trim(BaseName) = "" Then Return "Не задано базовое имя компоненты"
            If LegendType = ModelDef.TbType.LegendWithoutAddFields Then
                If LegendIndexConditions IsNot Nothing Then Return "Для легенды без поля Index не должны быть заданы условия проверки этого поля"
            End If
            ' Uniqueness is checked against every component in the model. srcComp is skipped by
            ' reference, so a component being edited does not clash with its stored original. If
            ' this instance is itself in ComponentDefs, it must be passed as srcComp, or it
            ' matches its own Comment. Comments are compared case-sensitively, base names
            ' case-insensitively, and at most one component may have TopoFlag set.
            For Each comp As ComponentDef In myModel.ComponentDefs
                If srcComp IsNot Nothing AndAlso comp Is srcComp Then Continue For
                If Trim(Comment) = Trim(comp.Comment) Then Return "Задано повторяющееся текстовое описание компоненты в модели"
                If Trim(BaseName).ToUpper = Trim(comp.BaseName).ToUpper Then Return "Задано повторяющееся базовое имя компоненты в модели"
                If TopoFlag AndAlso comp.TopoFlag Then Return "В модели не может быть задано более одной компоненты типа ""Топооснова"""
            Next

            Return ""
        End Get
    End Property
    '!!Свойство, возвращающее минимально свободный ID новой SubComponent
    Public ReadOnly Property FreeSubcomponent_ID As Integer
        Get
            ' Only direct subcomponents supply IDs, so subcomponent IDs are unique within this
            ' component only.
            Dim sc As SubComponentDef
            Dim IDList As New List(Of Integer)
            If SubComponents IsNot Nothing Then
                For Each sc In SubComponents
                    IDList.Add(sc.ID)
                Next
            End If
            Return FreeID(IDList)
        End Get
    End Property
    '!!Свойство, возвращающее минимально свободный ID нового пакета
    Public ReadOnly Property FreePackage_ID As Integer
        Get
            ' Package IDs come from both the base packages and the packages of every subcomponent,
            ' so a new package ID is unique across the whole component.
            Dim bpd As PackageDef
            Dim sc As SubComponentDef
            Dim pd As PackageDef
            Dim IDList As New List(Of Integer)
            If BasePackageDefs IsNot Nothing Then
                For Each bpd In BasePackageDefs
                    IDList.Add(bpd.ID)
                Next
            End If
            If SubComponents IsNot Nothing Then
                For Each sc In SubComponents
                    If sc.PackageDefs IsNot Nothing Then
                        For Each pd In sc.PackageDefs
                            IDList.Add(pd.ID)
                        Next
                    End If
                Next
            End If
            Return FreeID(IDList)
        End Get
    End Property
    '!!Function clone, возвращающая копию компоненты
    Public Function Clone() As ComponentDef
        ' Comment and BaseName are trimmed on copy. The template, restriction and conditions are
        ' cloned, but SubComponents and BasePackageDefs are assigned by reference, so the copy and
        ' the original share the same two list objects.
        Dim ccomp As New ComponentDef
        With ccomp
            .Comment = Trim(Comment)
            .Scale = Scale
            .MandatoryFlag = MandatoryFlag
            .TopoFlag = TopoFlag
            .BaseName = Trim(BaseName)
            .NameTmpl = NameTmpl.Clone
            .LegendType = LegendType
            If LegendBcodeRestriction IsNot Nothing Then .LegendBcodeRestriction = LegendBcodeRestriction.Clone
            If LegendIndexConditions IsNot Nothing Then
                .LegendIndexConditions = New List(Of ModelTextCondition)
                For Each cond As ModelTextCondition In LegendIndexConditions
                    .LegendIndexConditions.Add(cond.Clone)
                Next
            End If
            .SubComponents = SubComponents
            .BasePackageDefs = BasePackageDefs
        End With
        Return ccomp
    End Function
    '!!Function, переводящая логическое значение в текст для XML-файла описания модели
    Public Shared Function boolean2XML(value As Boolean) As String
        ' The output is lowercase, unlike Boolean.ToString, which gives "True" or "False".
        If value Then
            Return "true"
        Else
            Return "false"
        End If
    End Function
    '!!Function, возвращающая минимально свободный id из списка idList целых чисел
    Public Shared Function FreeID(idList As List(Of Integer)) As Integer
        ' FreeID sorts the caller's list in place and returns the first gap after 1. For example,
        ' [4,1,2] sorts to [1,2,4]: i=1, then 2 matches i+1 so i=2, then 4 differs from 3 so 3 is
        ' returned. [2,5] returns 1 at once, and [1,2,3] falls through and returns 4.
        If idList.Count = 0 Then Return 1
        idList.Sort()
        Dim i As Integer = idList(0)
        If i > 1 Then Return 1 'если 1 не занято, то она сразу и вернется
        For j As Integer = 1 To idList.Count - 1
            If idList(j) <> i + 1 Then Return i + 1
            i = idList(j)
        Next
        Return idList.Last + 1
    End Function
    '!!Метод, добавляющий в XML.Document моделдеф элементы таблиц
    Public Function putXML() As XElement
        Dim idcond, idsub, idpac As Integer

        Dim subcomps As XElement = Nothing

        ' The literal fixes the order of the child elements, and every placeholder value is
        ' overwritten below. New XElement copies the template. The nameTemplate element is added
        ' at the end, after legendType, which is harmless because Fill looks up children by name.
        Dim xmlpart As XElement = <component> <comment>Comment</comment> <scale>0</scale>
                                      <mandatoryFlag>false</mandatoryFlag> <topoFlag>false</topoFlag>
                                      <baseName>Base</baseName> <legendType>LegendWithIndexAndIDF</legendType>
                                  </component>

        Dim xmlcomp As XElement = New XElement(xmlpart)

        xmlcomp.<comment>.Value = Trim(Comment)
        ' Str puts a leading space before non-negative numbers, and Trim removes it.
        xmlcomp.<scale>.Value = Trim(Str(Scale))
        xmlcomp.<mandatoryFlag>.Value = boolean2XML(MandatoryFlag)
        xmlcomp.<topoFlag>.Value = boolean2XML(TopoFlag)
        xmlcomp.<baseName>.Value = Trim(BaseName)
        If NameTmpl IsNot Nothing Then xmlcomp.Add(NameTmpl.putXML)
        xmlcomp.<legendType>.Value = ModelDef.TbType2String(LegendType)

        ' A restriction is written only if it has at least one group ID, so a restriction without
        ' groups becomes Nothing after an XML round trip.
        If LegendBcodeRestriction IsNot Nothing AndAlso LegendBcodeRestriction.BcodeGroupIds IsNot Nothing AndAlso LegendBcodeRestriction.BcodeGroupIds.Count > 0 Then xmlcomp.Add(LegendBcodeRestriction.putXML)

        ' An empty condition list is not written, and Fill then reads it back as Nothing. The
        ' subcomps variable is reused for each container, and every container is attached to
        ' xmlcomp before its children are added.
        If LegendIndexConditions IsNot Nothing AndAlso LegendIndexConditions.Count > 0 Then
            subcomps = <legendIndexConditions></legendIndexConditions>
            xmlcomp.Add(subcomps)
            For idcond = 0 To LegendIndexConditions.Count - 1
                subcomps.Add(LegendIndexConditions(idcond).putXML)
            Next
        End If

        '!!!!!!!!!!!!!subcomponents
        If SubComponents IsNot Nothing AndAlso SubComponents.Count > 0 Then
            subcomps = _
            <subComponents>
            </subComponents>
            xmlcomp.Add(subcomps)
            For idsub = 0 To SubComponents.Count - 1
                subcomps.Add(SubComponents(idsub).putXML)
            Next
        End If
        '!!!packages
        If BasePackageDefs IsNot Nothing AndAlso BasePackageDefs.Count > 0 Then
            subcomps = _
            <basePackages>
            </basePackages>
            xmlcomp.Add(subcomps)
            For idpac = 0 To BasePackageDefs.Count - 1
                subcomps.Add(BasePackageDefs(idpac).putXML)
            Next
        End If
        Return xmlcomp
    End Function
    '!!Fput, заносит объект в структуру
    Public Shared Function fPut(F As PutGet, obj As ComponentDef) As Boolean
        ' A Nothing object is written as a marker alone, and the function returns True. Otherwise
        ' it writes structure version 0, then the fields in exactly the order fGet reads them, and
        ' returns False.
        If F.PutIsObjectNothing(obj) Then Return True
        Dim v As Integer = 0
        Dim i, j, k As Integer
        F.PutInt(v) 'номер версии структуры
        F.PutStr(obj.Comment)
        F.PutInt(obj.Scale)
        F.PutBol(obj.MandatoryFlag)
        F.PutBol(obj.TopoFlag)
        F.PutStr(obj.BaseName)
        NameTemplate.fPut(F, obj.NameTmpl)
        F.PutInt(obj.LegendType)
        ' After the presence marker, fGet expects a condition-type integer and then the
        ' restriction's own data.
        If Not F.PutIsObjectNothing(obj.LegendBcodeRestriction) Then ModelBcodeRestriction.fPut(F, obj.LegendBcodeRestriction)
        ' Each list is preceded by a header. fGet treats a negative header count as a Nothing
        ' list.
        If F.PutListHeader(obj.LegendIndexConditions) Then
            For i = 0 To obj.LegendIndexConditions.Count - 1
                ModelAddCondition.fPut(F, obj.LegendIndexConditions(i))
            Next
        End If
        If F.PutListHeader(obj.SubComponents) Then
            For j = 0 To obj.SubComponents.Count - 1
                SubComponentDef.fPut(F, obj.SubComponents(j))
            Next
        End If
        If F.PutListHeader(obj.BasePackageDefs) Then
            For k = 0 To obj.BasePackageDefs.Count - 1
                PackageDef.fPut(F, obj.BasePackageDefs(k))
            Next
        End If
        Return False
    End Function
    '!!fget
    Public Shared Function fGet(F As PutGet) As ComponentDef
        ' fGet mirrors fPut. The version is read but does not change how the rest is parsed.
        ' LegendType is converted directly from the stored integer.
        If F.GetIsObjectNothing Then Return Nothing
        Dim n, i, j, k, v As Integer
        Dim obj As New ComponentDef
        v = F.GetInt 'версия структуры
        obj.Comment = F.GetStr
        obj.Scale = F.GetInt
        obj.MandatoryFlag = F.GetBol
        obj.TopoFlag = F.GetBol
        obj.BaseName = F.GetStr
        obj.NameTmpl = NameTemplate.fGet(F)
        obj.LegendType = F.GetInt
        obj.LegendBcodeRestriction = Nothing
        If Not F.GetIsObjectNothing Then
            Dim cpt As ModelAddCondition.ModelConditionParameterType = F.GetInt
            ' A wrong type code only shows a critical message box, and reading continues with
            ' ModelBcodeRestriction.fGet.
            If cpt <> ModelAddCondition.ModelConditionParameterType.ModelBcodeRestrictionClass Then _
                MsgBox("ComponentDef.fGet: Нарушена структура описания элемента LegendBcodeRestriction", MsgBoxStyle.Critical)
            obj.LegendBcodeRestriction = ModelBcodeRestriction.fGet(F)
        End If
        obj.LegendIndexConditions = Nothing
        n = F.GetListHeader
        ' The condition list is created even for a zero count, so an empty list survives a binary
        ' round trip, unlike the XML path.
        If n >= 0 Then
            obj.LegendIndexConditions = New List(Of ModelTextCondition)
            For i = 0 To n - 1
                obj.LegendIndexConditions.Add(ModelAddCondition.fGet(F))
            Next
        End If
        n = F.GetListHeader
        If n >= 0 Then
            For j = 0 To n - 1
                ' Subcomponents and packages are appended to the lists the constructor created, so
                ' a negative header leaves them empty rather than Nothing.
                obj.SubComponents.Add(SubComponentDef.fGet(F))
            Next
        End If
        n = F.GetListHeader
        If n >= 0 Then
            For k = 0 To n - 1
                obj.BasePackageDefs.Add(PackageDef.fGet(F))
            Next
        End If
        Return obj
    End Function
End Class
