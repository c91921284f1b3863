' Describes one additional table of a model package: its id, table type, name suffix, mandatory
' flag and attribute list. Fill loads these values from an XElement and stops at the first
' problem, leaving the error text in the model's ErrTxt; putXML writes the same elements back.
' fPut and fGet stream the fields through a PutGet in one fixed order that both must keep.
' testPackageTableErr checks the table against its siblings in PackageDef.AddTables, and BaseName
' builds the physical table name from a parent name plus the suffix.
Imports System.Xml.Linq
Class ModelAddTable
    Public Id As Integer = 0
    Public TabType As ModelDef.TbType = ModelDef.TbType.AddTB_WithUniqueID
    Public NameSuffix As String = "d"
    Public MandatoryFlag As Boolean = False
    Public Attributes As New List(Of ModelAttrDef)
#Region "Читает из файла"
    ''' <summary>
    ''' Reads id, type, suffix, mandatoryFlag and attributes in that order. Each read helper returns
    ''' its error text, with an empty string meaning success, so ErrTxt is tested after every step
    ''' and False is returned at the first failure.
    ''' </summary>
    Public Function Fill(root As XElement, myModel As ModelDef) As Boolean
        Dim StrTbFlagError As Boolean = False
        Dim el As XElement = Nothing
        myModel.ErrTxt = ModelDef.XmlReadInt(Id, root, "id")
        If myModel.ErrTxt <> "" Then Return False
        ' An unknown type string is reported only through StrTbFlagError, so the message has to be
        ' written here.
        TabType = ModelDef.String2TbType(ModelDef.XmlReadString(root, "type"), StrTbFlagError)
        If StrTbFlagError Then
            myModel.ErrTxt = "table: ошибка в значении элемента type"
            Return False
        End If

        NameSuffix = ModelDef.XmlReadString(root, "suffix")
        myModel.ErrTxt = ModelDef.XmlReadBool(MandatoryFlag, root, "mandatoryFlag")
        If myModel.ErrTxt <> "" Then Return False
        el = ModelDef.GetElByName(root, "attributes")
        ' The attribute list is replaced only when an attributes element exists; otherwise the
        ' previous list stays. getXML reports errors through ErrTxt, so ErrTxt is checked after
        ' each element.
        If el IsNot Nothing Then
            Attributes = New List(Of ModelAttrDef)
            For Each oEl In el.Elements
                Attributes.Add(ModelAttrDef.getXML(oEl, myModel))
                If myModel.ErrTxt <> "" Then Return False
            Next
        End If

        Return True
    End Function
#End Region
    ''' <summary>
    ''' Default indexer: True as soon as any attribute reports the group id through its own default
    ''' indexer; a Nothing or empty list gives False.
    ''' </summary>
    Default Public ReadOnly Property GroupUsed(GroupId As Integer) As Boolean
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
    ''' Id and Attributes are ignored. Suffixes match case-insensitively after trimming, so " D"
    ''' equals "d".
    ''' </summary>
    Public ReadOnly Property isEqual(table As ModelAddTable) As Boolean
        Get
            If TabType = table.TabType AndAlso
                MandatoryFlag = table.MandatoryFlag AndAlso
                Trim(NameSuffix).ToUpper = Trim(table.NameSuffix).ToUpper Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    ''' <summary>
    ''' Returns an empty string when the table is valid, otherwise the first error found. The table
    ''' passed as srcTable is skipped by reference, so an edited table is not compared with its own
    ''' entry. Besides duplicate suffixes, a package may hold at most one CompTB table and one
    ''' AggrTB table.
    ''' </summary>
    Public ReadOnly Property testPackageTableErr(srcComp As ComponentDef,
            srcSubComp As SubComponentDef,
            srcPack As PackageDef, Optional srcTable As ModelAddTable = Nothing) As String
        Get
            testPackageTableErr = "" 'Считаем, что ошибок нет
            If Trim(NameSuffix) = "" Then Return "Не задан суффикс таблицы"

            If srcPack.AddTables IsNot Nothing Then
                For Each a In srcPack.AddTables
                    If srcTable IsNot Nothing AndAlso a Is srcTable Then Continue For 'Проверка чобы не проверял сам себя
                    If Trim(NameSuffix).ToUpper = Trim(a.NameSuffix.ToUpper) Then Return "Задан повторяющийся суффикс таблицы в текущем пакете"
                    If TabType = ModelDef.TbType.CompTB AndAlso
                        a.TabType = ModelDef.TbType.CompTB Then Return "В текущем пакете может быть задана только одна таблица компонент"
                    If TabType = ModelDef.TbType.AggrTB AndAlso
                        a.TabType = ModelDef.TbType.AggrTB Then Return "В текущем пакете может быть задана только одна таблица составных объектов"
                Next
            End If
        End Get
    End Property
    Public ReadOnly Property BaseName(ParentName As String) As String
        Get
            Dim NameAddition As String = ""
            Dim NamePrefix As String = ""
            ' Only MT tables get the mt_ prefix, and NameAddition stays empty. With ParentName
            ' "road" and suffix "d", an MT table gives "mt_roadd" and any other type gives
            ' "roadd"; the suffix is used untrimmed.
            Select Case TabType
                Case ModelDef.TbType.AggrTB
                Case ModelDef.TbType.CompTB
                Case ModelDef.TbType.AddTB_WithNotUniqueID
                Case ModelDef.TbType.AddTB_WithUniqueID
                Case ModelDef.TbType.MT
                    NamePrefix = "mt_"
            End Select
            Return NamePrefix + ParentName + NameAddition + NameSuffix
        End Get
    End Property
    Public ReadOnly Property FindFirstAttributeByRole(TagRole As ModelAttrDef.FieldRoleType) As ModelAttrDef
        Get
            For Each a In Attributes
                If a.FieldRole = TagRole Then Return a
            Next
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property FindFirstClassifyingAttribute As ModelAttrLcodeRefFieldDef
        Get
            For Each a In Attributes
                ' Matches only attributes whose role is Classifying and whose field type is
                ' AttrLcodeRef, which the cast to ModelAttrLcodeRefFieldDef relies on.
                If a.FieldRole = ModelAttrDef.FieldRoleType.Classifying AndAlso a.FieldModelType = ModelAttrDef.ModelFieldType.AttrLcodeRef Then Return CType(a, ModelAttrLcodeRefFieldDef)
            Next
            Return Nothing
        End Get
    End Property
    Public Function Clone() As ModelAddTable
        Dim af As New ModelAddTable
        af.Id = Id
        af.TabType = TabType
        af.NameSuffix = NameSuffix
        af.MandatoryFlag = MandatoryFlag
        ' The copy shares the same Attributes list object, so adding or removing attributes
        ' through either instance affects both.
        af.Attributes = Attributes
        Return af
    End Function
    Public Function putXML() As XElement
        Dim x As XElement = Nothing, x1 As XElement = Nothing, x2 As XElement = Nothing
        x1 = <table>
                 <id>0</id>
                 <type></type>
                 <suffix></suffix>
                 <mandatoryFlag></mandatoryFlag>
             </table>
        x = New XElement(x1)
        With x
            .<id>.Value = Trim(Str(Id))
            .<type>.Value = ModelDef.TbType2String(TabType)
            .<suffix>.Value = Trim(NameSuffix)
            .<mandatoryFlag>.Value = ComponentDef.boolean2XML(MandatoryFlag)
        End With
        ' The attributes element is emitted only when the list is not Nothing. An empty list
        ' yields an empty element.
        If Attributes IsNot Nothing Then
            x2 = New XElement(XNamespace.Get("") + "attributes")
            x.Add(x2)
            For i As Integer = 0 To Attributes.Count - 1
                x2.Add(Attributes(i).putXML)
            Next
        End If
        Return x
    End Function
    ''' <summary>
    ''' Field order must match fGet exactly, and TabType is written as its integer value. Each
    ''' attribute is written by ModelAttrDef.fPut after the list header.
    ''' </summary>
    Public Shared Function fPut(ByVal F As PutGet, ByVal obj As ModelAddTable) As Boolean
        If F.PutIsObjectNothing(obj) Then Return True
        F.PutInt(obj.Id)
        F.PutInt(obj.TabType)
        F.PutStr(obj.NameSuffix)
        F.PutBol(obj.MandatoryFlag)
        If F.PutListHeader(obj.Attributes) Then
            For Index As Integer = 0 To obj.Attributes.Count - 1
                ModelAttrDef.fPut(F, obj.Attributes(Index))
            Next
        End If
    End Function
    ''' <summary>
    ''' Returns Nothing when the stream marks the object as Nothing. A negative list header adds no
    ''' items, leaving the empty list created by the field initializer.
    ''' </summary>
    Public Shared Function fGet(ByVal F As PutGet) As ModelAddTable
        If F.GetIsObjectNothing Then Exit Function
        Dim i As Integer
        Dim obj As ModelAddTable
        obj = New ModelAddTable
        obj.Id = F.GetInt
        obj.TabType = F.GetInt
        obj.NameSuffix = F.GetStr
        obj.MandatoryFlag = F.GetBol
        i = F.GetListHeader
        If i >= 0 Then
            For Index As Integer = 0 To i - 1
                obj.Attributes.Add(ModelAttrDef.fGet(F))
            Next
        End If

        Return obj
    End Function

End Class
