' Holds one package definition (id, description, mandatory flag, base name, name template, themes
' and additional tables) and moves it between three forms: XML read by Fill, XML written by
' putXML, and a binary stream handled by fPut and fGet. fPut and fGet must read and write the
' fields in the same order. testErr checks the package against other packages of the same folder
' or of the component and returns the first problem as text. The lookup properties ask each theme
' or added table in turn and stop at the first match.
Imports System.Xml

Friend Class PackageDef
    'ПАКЕТ  (PACKAGE)
    '-------------------------------------------------------------------------------------------------------
    Public ID As Integer = 0
    Public Comment As String = ""
    Public MandatoryFlag As Boolean = False
    Public BaseName As String = ""
    ''' <summary>
    ''' Default template with no prefix and no postfix; Fill replaces it only when the XML has a
    ''' nameTemplate element.
    ''' </summary>
    Public NameTmpl As NameTemplate = New NameTemplate(NameTemplate.PrefixType.None, NameTemplate.MultiPostfixType.None)
    ''' <summary>
    ''' Both lists start out empty, so fGet can Add to them directly; Clone hands the same list
    ''' objects to the copy.
    ''' </summary>
    Public Themes As List(Of ThemeDef) = New List(Of ThemeDef)
    Public AddTables As List(Of ModelAddTable) = New List(Of ModelAddTable)
    '-------------------------------------------------------------------------------------------------------
    'считываение объекта
    Public Function Fill(ByVal root As Xml.Linq.XElement, ByVal myModel As ModelDef) As Boolean
        Dim ss As Xml.Linq.XElement = Nothing

        ' Each reader returns error text, which is stored in myModel.ErrTxt; Fill stops at the
        ' first non-empty text, so callers read ErrTxt after a False result. The comment and
        ' baseName reads are not checked.
        myModel.ErrTxt = ModelDef.xmlReadInt(ID, root, "id")
        If myModel.ErrTxt <> "" Then Return False

        Comment = ModelDef.xmlReadString(root, "comment")

        myModel.ErrTxt = ModelDef.xmlReadBool(MandatoryFlag, root, "mandatoryFlag")
        If myModel.ErrTxt <> "" Then Return False

        BaseName = ModelDef.xmlReadString(root, "baseName")

        ss = ModelDef.GetElByName(root, "nameTemplate")
        If ss IsNot Nothing Then
            ' The NameTemplate constructor reports failure through myModel.ErrTxt, so it is
            ' checked straight after. It is empty at this point because the previous read
            ' succeeded.
            NameTmpl = New NameTemplate(ss, myModel)
            If myModel.ErrTxt <> "" Then Return False
        End If

        If Not myModel.XmlReadObjectList(Of ThemeDef)(root, Themes, "themes", "theme", True) Then Return False
        If Not myModel.XmlReadObjectList(Of ModelAddTable)(root, AddTables, "addTables", "table", True) Then Return False

        Return True
    End Function
    '-------------------------------------------------------------------------------------------------------
    'проверка признаков связи объекта (неявно задает список)
    Default ReadOnly Property ClassUsedInThemeObjLink(ByVal ClassId As Integer) As Object
        Get
            ' Default property, so pk(classId) asks every theme in order and returns a boxed True
            ' at the first theme that reports the class.
            If Themes IsNot Nothing Then
                For Each th As ThemeDef In Themes
                    If th(ClassId) Then Return True
                Next
            End If
            Return False
        End Get
    End Property
    '-----------------------------------------------------------------------------------------------
    'проверка наличия свойств группы
    Public ReadOnly Property GroupUsed(ByVal GroupId As Integer) As Boolean
        Get
            ' Themes are searched first, then the added tables; the first hit returns True.
            If Themes IsNot Nothing Then
                For Each th As ThemeDef In Themes
                    If th.GroupUsed(GroupId) Then Return True
                Next
            End If
            If AddTables IsNot Nothing Then
                For Each md As ModelAddTable In AddTables
                    If md(GroupId) Then Return True
                Next
            End If
            Return False
        End Get
    End Property
    '-----------------------------------------------------------------------------------------------------
    ' проверка тождества
    Public ReadOnly Property isEqual(ByVal pack As PackageDef) As Boolean
        Get
            ' Compares exact, untrimmed, case-sensitive text and the name template. ID, Themes and
            ' AddTables are not compared. The template check is skipped when this package has no
            ' template.
            If Comment <> pack.Comment Then Return False
            If MandatoryFlag <> pack.MandatoryFlag Then Return False
            If BaseName <> pack.BaseName Then Return False
            If NameTmpl Is Nothing = False Then
                If NameTmpl(pack.NameTmpl) = False Then Return False
            End If
            Return True
        End Get
    End Property
    '-------------------------------------------------------------------------------------------------------
    Public ReadOnly Property testErr(ByVal srcComp As ComponentDef, ByVal srcSubComp As SubComponentDef,
                                     Optional ByVal srcPack As PackageDef = Nothing) As String
        Get
            'контроль непустых полей
            If Trim(Comment) = "" Then Return "Не задано текстовое описание пакета"
            ' Returns the first message found, or "" when all checks pass; the empty-field checks
            ' always come first.
            If Trim(BaseName) = "" Then Return "Не задано базовое имя пакета"
            '
            If srcSubComp IsNot Nothing Then
                ' In base-only mode a new package (no srcPack given) is refused at once.
                If srcSubComp.PackagesSrc = SubComponentDef.PackagesSrcType.Base AndAlso srcPack Is Nothing Then
                    Return "В описании папки компоненты задано использование только базовых пакетов"
                End If
                If srcSubComp.PackageDefs Is Nothing = False Then
                    For Each pk1 As PackageDef In srcSubComp.PackageDefs
                        ' srcPack is the package being edited; it is skipped by reference so that
                        ' it does not collide with itself.
                        If srcPack IsNot Nothing AndAlso pk1 Is srcPack Then
                            ' пропускаем пакет с котороы сравниваем
                        Else
                            '(в пределах папки) проверяем уникальность свойств пакета
                            If Trim(Comment) = Trim(pk1.Comment) Then
                                Return "Задано повторяющееся текстовое описание пакета в текущей папке"
                            End If
                            If Trim(BaseName).ToUpper = Trim(pk1.BaseName.ToUpper) Then
                                Return "Задано повторяющееся базовое имя пакета в текущей папке"
                            End If
                        End If
                    Next
                End If
                ' In BasePlus mode the folder's package must also differ from every base package
                ' of the component.
                If srcSubComp.PackagesSrc = SubComponentDef.PackagesSrcType.BasePlus Then
                    If srcComp.BasePackageDefs Is Nothing = False Then
                        For Each pk1 As PackageDef In srcComp.BasePackageDefs
                            If srcPack IsNot Nothing AndAlso pk1 Is srcPack Then
                                ' пропускаем пакет с котороы сравниваем
                            Else
                                '(в пределах папки) проверяем уникальность свойств пакета
                                If Trim(Comment) = Trim(pk1.Comment) Then
                                    Return "Совпадение текстового описания пакета в текущей папке с текстовым описанием базового пакета"
                                End If
                                If Trim(BaseName.ToUpper) = Trim(pk1.BaseName.ToUpper) Then
                                    Return "Совпадение имени пакета в текущей папке с именем базового пакета"
                                End If
                            End If
                        Next
                    End If
                End If
            Else
                ' проверка уникальности пакета на уровне компоненты
                'сначала проверяем базовые
                If srcComp.BasePackageDefs Is Nothing = False Then
                    ' With no folder, the package is first checked against the component's base
                    ' packages, skipping srcPack.
                    For Each pk1 As PackageDef In srcComp.BasePackageDefs
                        If srcPack IsNot Nothing AndAlso pk1 Is srcPack Then
                            ' пропускаем пакет с которым сравниваем
                        Else
                            'проверяем уникальность свойств пакета
                            If Trim(Comment) = Trim(pk1.Comment) Then
                                Return "Задано повторяющееся текстовое описание пакета в списке базовых пакетов компоненты"
                            End If
                            If Trim(BaseName.ToUpper) = Trim(pk1.BaseName.ToUpper) Then
                                Return "Задано повторяющееся имя пакета в списке базовых пакетов компоненты"
                            End If
                        End If
                    Next
                End If
                ' затем все объявленные пакеты во всех передъявленных папках с этим же именем
                For Each subc2 As SubComponentDef In srcComp.SubComponents
                    ' Only folders in BasePlus mode are compared; other modes fall into the empty
                    ' branch. srcPack is not skipped in this loop.
                    If subc2.PackagesSrc <> SubComponentDef.PackagesSrcType.BasePlus Then
                        '.. и при этом их надо проверять на совпадение со всеми передобъявленными на уровне объявления папки
                    Else
                        For Each pk2 As PackageDef In subc2.PackageDefs
                            If Trim(Comment) = Trim(pk2.Comment) Then
                                Return "Совпадение текстового описания базового пакета с текстовым описанием пакета папки " & subc2.BaseName
                            End If
                            If Trim(BaseName).ToUpper = Trim(pk2.BaseName.ToUpper) Then
                                Return "Совпадение имени базового пакета с именем пакета папки " & subc2.BaseName
                            End If
                        Next
                    End If
                Next
            End If
            Return ""
        End Get
    End Property
    '-------------------------------------------------------------------------------------------------------
    'поиск свободного номера
    Public ReadOnly Property FreeTheme_ID As Integer
        Get
            ' Gathers the ids in use and lets ComponentDef.FreeID choose the free number; a
            ' Nothing list gives an empty id list.
            Dim LL As List(Of Integer) = New List(Of Integer)
            If Themes Is Nothing = False Then
                For Each tm As ThemeDef In Themes
                    LL.Add(tm.ID)
                Next
            End If
            Return ComponentDef.FreeID(LL)
        End Get
    End Property

    Public ReadOnly Property FreeTable_ID As Integer
        Get
            ' Same approach as FreeTheme_ID, applied to the ids of the added tables.
            Dim LL As List(Of Integer) = New List(Of Integer)
            If AddTables Is Nothing = False Then
                For Each at As ModelAddTable In AddTables
                    LL.Add(at.Id)
                Next
            End If
            Return ComponentDef.FreeID(LL)
        End Get
    End Property
    '-----------------------------------------------------------------------------------------------
    Public Function Clone() As PackageDef
        Dim rez As PackageDef
        rez = New PackageDef
        rez.ID = ID
        ' The text fields are trimmed and the name template is cloned. Themes and AddTables are
        ' assigned by reference, so edits to either list through the copy also change the
        ' original.
        rez.Comment = Trim(Comment)
        rez.MandatoryFlag = MandatoryFlag
        rez.BaseName = Trim(BaseName)
        rez.NameTmpl = NameTmpl.Clone

        rez.Themes = Themes
        rez.AddTables = AddTables

        Return rez
    End Function
    '-------------------------------------------------------------------------------------------------------
    Public Function putXML() As Xml.Linq.XElement
        Dim d1 As Xml.Linq.XElement
        Dim xc As Xml.Linq.XElement
        Dim tmp As Xml.Linq.XElement = Nothing
        Dim lb1 As Integer
        Dim lb2 As Integer

        ' Skeleton literal; its placeholder values are overwritten below.
        d1 = <package>
                 <id>0</id>
                 <comment>Comment</comment>
                 <mandatoryFlag>false</mandatoryFlag>
                 <baseName>Base</baseName>
             </package>
        xc = New Xml.Linq.XElement(d1)
        ' Str puts a leading space before non-negative numbers, so Trim is needed: Str(5) gives "
        ' 5", which is written as "5".
        xc.<id>.Value = Trim(Str(ID))
        xc.<comment>.Value = Trim(Comment)
        xc.<mandatoryFlag>.Value = ComponentDef.boolean2XML(MandatoryFlag)
        xc.<baseName>.Value = Trim(BaseName)
        If NameTmpl IsNot Nothing Then
            xc.Add(NameTmpl.putXML)
        End If

        ' The container is attached before its children are added. It has no parent yet, so Add
        ' attaches this same element and the later tmp.Add calls fill it in place. An empty
        ' <themes/> is still written when there are no themes.
        tmp = <themes></themes>
        xc.Add(tmp)
        If Themes IsNot Nothing Then
            For lb1 = 0 To Themes.Count - 1
                tmp.Add(Themes(lb1).putXML)
            Next
        End If

        ' Same pattern for the addTables container, which is also written even when empty.
        tmp = <addTables></addTables>
        xc.Add(tmp)
        If AddTables IsNot Nothing Then
            For lb2 = 0 To AddTables.Count - 1
                tmp.Add(AddTables(lb2).putXML)
            Next
        End If

        Return xc
    End Function
    '-------------------------------------------------------------------------------------------------------
    Public Shared Function fPut(ByVal F As PutGet, ByVal obj As PackageDef) As Boolean
        Dim lb As Integer

        ' PutIsObjectNothing writes the null marker and returns True when obj is Nothing; fGet
        ' reads that marker first.
        If F.PutIsObjectNothing(obj) = True Then Return True
        ' The write order is ID, Comment, MandatoryFlag, BaseName, template, themes, tables, and
        ' it must match fGet exactly.
        F.PutInt(obj.ID)
        F.PutStr(obj.Comment)
        F.PutBol(obj.MandatoryFlag)
        F.PutStr(obj.BaseName)
        NameTemplate.fPut(F, obj.NameTmpl)

        ' PutListHeader tells whether elements follow; the items are written only then.
        If F.PutListHeader(obj.Themes) Then
            For lb = 0 To obj.Themes.Count - 1
                ThemeDef.fPut(F, obj.Themes(lb))
            Next
        End If
        If F.PutListHeader(obj.AddTables) Then
            For lb = 0 To obj.AddTables.Count - 1
                ModelAddTable.fPut(F, obj.AddTables(lb))
            Next
        End If

        ' Every non-Nothing object returns False here; only the Nothing case returns True.
        Return False
    End Function
    Public Shared Function fGet(ByVal F As PutGet) As PackageDef
        Dim obj As PackageDef
        Dim lb As Integer
        Dim l1 As Integer

        ' A null marker yields Nothing without reading any further fields.
        If F.GetIsObjectNothing Then Return Nothing
        obj = New PackageDef
        obj.ID = F.GetInt()
        obj.Comment = F.GetStr
        obj.MandatoryFlag = F.GetBol
        obj.BaseName = F.GetStr
        obj.NameTmpl = NameTemplate.fGet(F)

        ' A negative header means no list was written. A count of zero runs the loop zero times,
        ' so Themes stays as the empty list from the field initializer.
        l1 = F.GetListHeader
        If l1 >= 0 Then
            For lb = 0 To l1 - 1
                obj.Themes.Add(ThemeDef.fGet(F))
            Next
        End If
        ' Added tables follow the themes in the stream, and their header is handled the same way.
        l1 = F.GetListHeader
        If l1 >= 0 Then
            For lb = 0 To l1 - 1
                obj.AddTables.Add(ModelAddTable.fGet(F))
            Next
        End If

        Return obj
    End Function
    '-------------------------------------------------------------------------------------------------------
End Class
