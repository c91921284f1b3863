''' <summary>
''' Defines one attribute (field) of a model: its name, comment, multi-value flag, field type, role,
''' and two lists of conditions that decide whether the field is included for a given group.
''' Instances can be compared, cloned and checked for duplicate names among sibling attributes. They
''' can be written to and read from XML and a PutGet binary stream. On write, the XML element tag
''' comes from the object's runtime subclass. On binary read, the subclass is rebuilt from the
''' stored FieldModelType. The ModelAttrIdRefFieldDef subclass also carries a RefTableID, which
''' equality and both serializers handle as a special case.
''' </summary>
Class ModelAttrDef
    ''' <summary>
    ''' Class tag used only inside putXML and getXML to remember which subclass matched; the only
    ''' value that changes the output is AttrIdRefFieldDefClass, which adds a refTableId element.
    ''' </summary>
    Enum ModelAttrDefType
        AttrDefClass
        LegLcodeFieldDefClass
        LegBcodeFieldDefClass
        LegIdfFieldDefClass
        LegTypefFieldDefClass
        LegIndexFieldDefClass
        LegTextFieldDefClass
        MTTextFieldDefClass
        IdFieldDefClass
        AttrIdFieldDefClass
        AttrIdRefFieldDefClass
        AttrLcodeRefFieldDefClass
        AttrMarkerFieldDefClass
        AttrAzimuthFieldDefClass
        AttrCellFieldDefClass
        AttrIntFieldDefClass
        AttrDblFieldDefClass
        AttraDblFieldDefClass
        AttrTextFieldDefClass
        AttrIdObjFieldDefClass
    End Enum
    ''' <summary>
    ''' Kept in FieldModelType. fPut writes it as a raw integer and fGet casts it back, so inserting
    ''' or reordering members changes how previously written binary data is read.
    ''' </summary>
    Public Enum ModelFieldType
        Id
        AttrId
        AttrLcodeRef
        AttrIdRef
        AttrMarker
        AttrAzimuth
        AttrCell
        AttrInt
        AttrDbl
        AttraDbl
        AttrText
        LegLcode
        LegBcode
        LegIdF
        LegTypeF
        LegIndex
        LegText
        MTText
        AttrIdObj
    End Enum
    ''' <summary>
    ''' Used here only by the two txtFormatType conversion helpers below.
    ''' </summary>
    Enum txtFormatType
        NoFormattedText
        RestrictedFormattedText
        FullFormattedText
    End Enum
    ''' <summary>
    ''' Stored as a raw integer by fPut like ModelFieldType, so the member order is part of the
    ''' binary format.
    ''' </summary>
    Public Enum FieldRoleType
        Ordinary
        Classifying
        Identifying
        Classifying1 ' помечает поле, классифицирующее объекты некоторого типа
    End Enum
    Public Comment As String
    Public Name As String
    Public MultiField As Boolean
    Public FieldModelType As ModelFieldType
    Public FieldRole As FieldRoleType
    ''' <summary>
    ''' Replaced wholesale by SetConditions and the typed Set*Conditions methods; AddConditionByFlag
    ''' and DeleteConditionById edit it in place.
    ''' </summary>
    Public AddConditions As List(Of ModelAddCondition) ' дополнительные условия, определяющие необходимость включения поля в схему
    ''' <summary>
    ''' Unlike AddConditions, the constructor leaves this Nothing when no list is passed. putXML
    ''' then omits the conditions_1 element, and the binary header written by fPut keeps the Nothing
    ''' state.
    ''' </summary>
    Public AddConditions1 As List(Of ModelAddCondition) ' дополнительные условия, определяющие необходимость включения поля в схему

    ''' <summary>
    ''' Condition lists passed in are stored by reference, so the caller and this object share them.
    ''' Clone passes freshly copied lists to avoid that sharing.
    ''' </summary>
    Sub New(Optional _Name As String = "", Optional _FieldModelType As ModelFieldType = ModelFieldType.AttrText, Optional _MultiField As Boolean = False, Optional _Comment As String = "", Optional _Addconditions As List(Of ModelAddCondition) = Nothing, Optional _FieldRole As FieldRoleType = FieldRoleType.Ordinary, Optional _Addconditions1 As List(Of ModelAddCondition) = Nothing)
        Name = _Name
        Comment = _Comment
        MultiField = _MultiField
        FieldModelType = _FieldModelType
        FieldRole = _FieldRole
        ' AddConditions is never Nothing right after construction; a missing argument becomes an
        ' empty list.
        If _Addconditions IsNot Nothing Then
            AddConditions = _Addconditions
        Else
            AddConditions = New List(Of ModelAddCondition)()
        End If
        ' AddConditions1 keeps Nothing when omitted, so callers and the methods below must check
        ' it before use.
        AddConditions1 = _Addconditions1
    End Sub
    ''' <summary>
    ''' Default property, so attr(5) means attr.GroupUsed(5). It returns True as soon as any
    ''' condition in AddConditions, then AddConditions1, reports True for the group. With an empty
    ''' AddConditions and a Nothing AddConditions1 the result is False.
    ''' </summary>
    Default ReadOnly Property GroupUsed(GroupId As Integer) As Boolean
        Get
            If AddConditions IsNot Nothing Then
                For Each cond As ModelAddCondition In AddConditions
                    If cond(GroupId) Then
                        Return True
                    End If
                Next
            End If
            If AddConditions1 IsNot Nothing Then
                For Each cond As ModelAddCondition In AddConditions1
                    If cond(GroupId) Then
                        Return True
                    End If
                Next
            End If
            Return False
        End Get
    End Property



    ''' <summary>
    ''' Requires the exact same runtime type, equal scalar fields and element-by-element equal
    ''' condition lists. Conditions are compared in order, so the same conditions in a different
    ''' order count as unequal.
    ''' </summary>
    ReadOnly Property IsEqual(attr As ModelAttrDef) As Boolean
        Get
            If Me.GetType() IsNot attr.GetType() Then Return False
            If Comment <> attr.Comment Then Return False
            If Name <> attr.Name Then Return False
            If MultiField <> attr.MultiField Then Return False
            If FieldModelType <> attr.FieldModelType Then Return False
            If FieldRole <> attr.FieldRole Then Return False
            If Not IsEqualListOfConditions(AddConditions, attr.AddConditions) Then Return False
            If Not IsEqualListOfConditions(AddConditions1, attr.AddConditions1) Then Return False
            ' The exact-type check above guarantees attr is also a ModelAttrIdRefFieldDef here, so
            ' the DirectCast cannot fail.
            If TypeOf Me Is ModelAttrIdRefFieldDef Then
                If (CType(Me, ModelAttrIdRefFieldDef).RefTableID <> DirectCast(attr, ModelAttrIdRefFieldDef).RefTableID) Then Return False
            End If
            Return True
        End Get
    End Property

    ' проверка корректности атрибыт
    ' если проверяется атрибут темы, задается scrTheme и srcAttr
    ReadOnly Property testErr(scrTheme As ThemeDef, srcTable As ModelAddTable, Optional srcAttr As ModelAttrDef = Nothing) As String
        Get
            ' Returns an error message, or "" when the attribute passes. A blank or
            ' whitespace-only name is rejected before the sibling list is looked at.
            If Trim(Name) = "" Then Return "Не задано базовое имя атрибута"
            Dim allAttrs As List(Of ModelAttrDef)
            ' A theme's attribute list takes precedence; srcTable is used only when scrTheme is
            ' Nothing, so at least one of them must be supplied.
            If scrTheme IsNot Nothing Then
                allAttrs = scrTheme.Attributes
            Else
                allAttrs = srcTable.Attributes
            End If
            For Each attr As ModelAttrDef In allAttrs
                ' The attribute under test is skipped by reference identity, not by name, so it is
                ' not reported as a duplicate of itself.
                If srcAttr IsNot Nothing AndAlso attr Is srcAttr Then Continue For  ' проверяемый атрибут пропускается
                ' The comparison is trimmed and case-insensitive: " Depth" and "depth" collide.
                If Trim(Name).ToUpper = Trim(attr.Name).ToUpper Then
                    Return "Задано повторяющеся имя атрибута"
                End If
                If Me.GetType() Is attr.GetType() Then
                    ' проверка полей объектов
                    Continue For
                End If
            Next
            Return ""
        End Get
    End Property


    ''' <summary>
    ''' FlagAddCondition1 selects AddConditions1 (True) or AddConditions (False). Returns the first
    ''' condition whose IdCondition equals Id, or Nothing when there is none or the selected list is
    ''' Nothing.
    ''' </summary>
    Public ReadOnly Property ConditionById(Id As Integer, FlagAddCondition1 As Boolean) As ModelAddCondition
        Get
            Dim cc As List(Of ModelAddCondition)
            If FlagAddCondition1 Then
                cc = Me.AddConditions1
            Else
                cc = Me.AddConditions
            End If
            If cc Is Nothing Then Return Nothing
            For i As Integer = 0 To cc.Count - 1
                If cc.Item(i).IdCondition = Id Then Return cc(i)
            Next
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' The selected list is used without a Nothing check, so it must exist before this is called.
    ''' Only the first condition with a matching IdCondition is removed.
    ''' </summary>
    Public Sub DeleteConditionById(Id As Integer, FlagAddCondition1 As Boolean)
        Dim cc As List(Of ModelAddCondition)
        If FlagAddCondition1 Then
            cc = Me.AddConditions1
        Else
            cc = Me.AddConditions
        End If
        For i As Integer = 0 To cc.Count - 1
            If cc.Item(i).IdCondition = Id Then
                cc.RemoveAt(i)
                ' Leaving right after RemoveAt matters: the loop bound was fixed at the old count,
                ' so continuing would step past the end of the shortened list.
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Creates the selected list on first use, so this works even when AddConditions1 was left
    ''' Nothing by the constructor.
    ''' </summary>
    Public Sub AddConditionByFlag(FlagAddCondition1 As Boolean, Condition As ModelAddCondition)
        If FlagAddCondition1 Then
            If Me.AddConditions1 Is Nothing Then Me.AddConditions1 = New System.Collections.Generic.List(Of ModelAddCondition)()
            Me.AddConditions1.Add(Condition)
        Else
            If Me.AddConditions Is Nothing Then Me.AddConditions = New System.Collections.Generic.List(Of ModelAddCondition)()
            Me.AddConditions.Add(Condition)
        End If
    End Sub

    ''' <summary>
    ''' The base version always builds a plain ModelAttrDef with trimmed Name and Comment and
    ''' deep-copied conditions. Subclass type and extra data such as RefTableID survive only where a
    ''' subclass overrides this.
    ''' </summary>
    Public Overridable Function Clone() As ModelAttrDef
        Return New ModelAttrDef(Trim(Name), FieldModelType, MultiField, Trim(Comment), CloneListOfConditions(AddConditions), FieldRole, CloneListOfConditions(AddConditions1))
    End Function

    ''' <summary>
    ''' Nothing stays Nothing rather than becoming an empty list, which keeps
    ''' IsEqualListOfConditions and putXML behaving the same on the copy. Each condition is copied
    ''' through its own Clone.
    ''' </summary>
    Protected Function CloneListOfConditions(srcList As List(Of ModelAddCondition)) As List(Of ModelAddCondition)
        If srcList Is Nothing Then Return Nothing
        Dim res As New List(Of ModelAddCondition)()
        For Each cond As ModelAddCondition In srcList
            res.Add(cond.Clone())
        Next
        Return res
    End Function

    ''' <summary>
    ''' Nothing equals only Nothing, so an empty list and Nothing are unequal. Otherwise counts must
    ''' match and each pair at the same index must satisfy isEqual.
    ''' </summary>
    Protected Function IsEqualListOfConditions(list1 As List(Of ModelAddCondition), list2 As List(Of ModelAddCondition)) As Boolean
        If list1 Is Nothing Then Return list2 Is Nothing
        If list2 Is Nothing OrElse list1.Count <> list2.Count Then Return False
        For i As Integer = 0 To list1.Count - 1
            If Not list1(i).isEqual(list2(i)) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Builds a new list holding the same condition objects, not copies. A Nothing argument leaves
    ''' an empty list; AddConditions1 is not touched.
    ''' </summary>
    Public Sub SetConditions(_AddConditions As List(Of ModelAddCondition))
        Me.AddConditions = New List(Of ModelAddCondition)()
        If _AddConditions Is Nothing Then Return
        For i As Integer = 0 To _AddConditions.Count - 1
            Me.AddConditions.Add(_AddConditions(i))
        Next
    End Sub
    ''' <summary>
    ''' Same as SetConditions for a list of text conditions; each item is stored in AddConditions as
    ''' a ModelAddCondition.
    ''' </summary>
    Public Sub SetTextConditions(_AddTextConditions As List(Of ModelTextCondition))
        Me.AddConditions = New List(Of ModelAddCondition)()
        If _AddTextConditions Is Nothing Then Return
        For i As Integer = 0 To _AddTextConditions.Count - 1
            Me.AddConditions.Add(_AddTextConditions(i))
        Next
    End Sub

    ''' <summary>
    ''' Same as SetConditions for a list of Lcode conditions.
    ''' </summary>
    Public Sub SetLcodeConditions(_AddLcodeConditions As List(Of ModelLcodeCondition))
        Me.AddConditions = New List(Of ModelAddCondition)()
        If _AddLcodeConditions Is Nothing Then Return
        For i As Integer = 0 To _AddLcodeConditions.Count - 1
            Me.AddConditions.Add(_AddLcodeConditions(i))
        Next
    End Sub

    ''' <summary>
    ''' Same as SetConditions for a list of numeric conditions.
    ''' </summary>
    Public Sub SetNumConditions(_AddNumConditions As List(Of ModelNumCondition))
        Me.AddConditions = New List(Of ModelAddCondition)()
        If _AddNumConditions Is Nothing Then Return
        For i As Integer = 0 To _AddNumConditions.Count - 1
            Me.AddConditions.Add(_AddNumConditions(i))
        Next
    End Sub

    ''' <summary>
    ''' The texts must match String2txtFormatType exactly, including the spelling "FullFormated".
    ''' Values outside the enum yield "ERROR".
    ''' </summary>
    Public Shared Function txtFormatType2String(val As txtFormatType) As String
        Select Case val
            Case txtFormatType.FullFormattedText : Return "FullFormated"
            Case txtFormatType.NoFormattedText : Return "NoFormatted"
            Case txtFormatType.RestrictedFormattedText : Return "RestrictedFormatted"
            Case Else : Return "ERROR"
        End Select
    End Function

    ''' <summary>
    ''' Matching is exact and case-sensitive after trimming, so " NoFormatted " parses but
    ''' "noformatted" does not. On failure FlagError is set and NoFormattedText is returned only as
    ''' a placeholder.
    ''' </summary>
    Public Shared Function String2txtFormatType(val As String, ByRef FlagError As Boolean) As txtFormatType
        FlagError = False
        Dim s As String = Trim(val)
        If s = "FullFormated" Then Return txtFormatType.FullFormattedText
        If s = "NoFormatted" Then Return txtFormatType.NoFormattedText
        If s = "RestrictedFormatted" Then Return txtFormatType.RestrictedFormattedText
        FlagError = True
        Return txtFormatType.NoFormattedText
    End Function


    ''' <summary>
    ''' No return type is declared, so the result is typed Object. The texts must stay in step with
    ''' String2ModelFieldType and with the element tags in putXML and getXML; MTText maps to
    ''' "MtText".
    ''' </summary>
    Public Shared Function ModelFieldType2String(val As ModelFieldType)
        Select Case val
            Case ModelFieldType.LegLcode : Return "LegLcode"
            Case ModelFieldType.LegBcode : Return "LegBcode"
            Case ModelFieldType.LegIdF : Return "LegIdF"
            Case ModelFieldType.LegTypeF : Return "LegTypeF"
            Case ModelFieldType.LegIndex : Return "LegIndex"
            Case ModelFieldType.LegText : Return "LegText"
            Case ModelFieldType.MTText : Return "MtText"
            Case ModelFieldType.Id : Return "Id"
            Case ModelFieldType.AttrId : Return "IdField"
            Case ModelFieldType.AttrIdRef : Return "IdRefField"
            Case ModelFieldType.AttrLcodeRef : Return "LcodeRefField"
            Case ModelFieldType.AttrMarker : Return "MarkerField"
            Case ModelFieldType.AttrAzimuth : Return "AzimuthField"
            Case ModelFieldType.AttrCell : Return "CellField"
            Case ModelFieldType.AttrInt : Return "IntField"
            Case ModelFieldType.AttrDbl : Return "DblField"
            Case ModelFieldType.AttraDbl : Return "aDblField"
            Case ModelFieldType.AttrText : Return "TextField"
            Case ModelFieldType.AttrIdObj : Return "IdObjField"
            Case Else : Return "ERROR"
        End Select
    End Function

    ''' <summary>
    ''' Exact, case-sensitive match after trimming. An unknown text sets FlagError and returns Id,
    ''' which callers must not use.
    ''' </summary>
    Public Shared Function String2ModelFieldType(val As String, ByRef FlagError As Boolean) As ModelFieldType
        FlagError = False
        Dim s As String = Trim(val)
        If s = "LegLcode" Then Return ModelFieldType.LegLcode
        If s = "LegBcode" Then Return ModelFieldType.LegBcode
        If s = "LegIdF" Then Return ModelFieldType.LegIdF
        If s = "LegTypeF" Then Return ModelFieldType.LegTypeF
        If s = "LegIndex" Then Return ModelFieldType.LegIndex
        If s = "LegText" Then Return ModelFieldType.LegText
        If s = "MtText" Then Return ModelFieldType.MTText
        If s = "Id" Then Return ModelFieldType.Id
        If s = "IdField" Then Return ModelFieldType.AttrId
        If s = "IdRefField" Then Return ModelFieldType.AttrIdRef
        If s = "LcodeRefField" Then Return ModelFieldType.AttrLcodeRef
        If s = "MarkerField" Then Return ModelFieldType.AttrMarker
        If s = "AzimuthField" Then Return ModelFieldType.AttrAzimuth
        If s = "CellField" Then Return ModelFieldType.AttrCell
        If s = "IntField" Then Return ModelFieldType.AttrInt
        If s = "DblField" Then Return ModelFieldType.AttrDbl
        If s = "aDblField" Then Return ModelFieldType.AttraDbl
        If s = "TextField" Then Return ModelFieldType.AttrText
        If s = "IdObjField" Then Return ModelFieldType.AttrIdObj
        FlagError = True
        Return ModelFieldType.Id
    End Function

    ''' <summary>
    ''' Texts are the inverse of String2FieldRoleType; Classifying1 is written as "classifying_1".
    ''' </summary>
    Public Shared Function FieldRoleType2String(val As FieldRoleType) As String
        Select Case val
            Case FieldRoleType.Classifying1 : Return "classifying_1"
            Case FieldRoleType.Classifying : Return "classifying"
            Case FieldRoleType.Identifying : Return "identifying"
            Case FieldRoleType.Ordinary : Return "ordinary"
            Case Else : Return "ERROR"
        End Select
    End Function

    ''' <summary>
    ''' Each test is a whole-string equality, so "classifying_1" and "classifying" cannot be
    ''' confused. Unknown text sets FlagError and returns Ordinary.
    ''' </summary>
    Public Shared Function String2FieldRoleType(val As String, ByRef FlagError As Boolean) As FieldRoleType
        FlagError = False
        Dim s As String = Trim(val)
        If s = "classifying_1" Then Return FieldRoleType.Classifying1
        If s = "classifying" Then Return FieldRoleType.Classifying
        If s = "identifying" Then Return FieldRoleType.Identifying
        If s = "ordinary" Then Return FieldRoleType.Ordinary
        FlagError = True
        Return FieldRoleType.Ordinary
    End Function

    ''' <summary>
    ''' TypeOf also matches derived types, so the first branch that fits decides the tag and
    ''' ClassId. A runtime type not listed is written with the tag "Attr", which getXML reads back
    ''' as a plain ModelAttrDef.
    ''' </summary>
    Public Function putXML() As XElement

        Dim ClassId As ModelAttrDefType = ModelAttrDefType.AttrDefClass
        Dim xmlTag As String = "Attr"
        If TypeOf Me Is ModelLegLcodeFieldDef Then
            ClassId = ModelAttrDefType.LegLcodeFieldDefClass : xmlTag = "LegLcode"
        ElseIf TypeOf Me Is ModelLegBcodeFieldDef Then
            ClassId = ModelAttrDefType.LegBcodeFieldDefClass : xmlTag = "LegBcode"
        ElseIf TypeOf Me Is ModelLegIdfFieldDef Then
            ClassId = ModelAttrDefType.LegIdfFieldDefClass : xmlTag = "LegIdF"
        ElseIf TypeOf Me Is ModelLegTypefFieldDef Then
            ClassId = ModelAttrDefType.LegTypefFieldDefClass : xmlTag = "LegTypeF"
        ElseIf TypeOf Me Is ModelLegIndexFieldDef Then
            ClassId = ModelAttrDefType.LegIndexFieldDefClass : xmlTag = "LegIndex"
        ElseIf TypeOf Me Is ModelLegTextFieldDef Then
            ClassId = ModelAttrDefType.LegTextFieldDefClass : xmlTag = "LegText"
        ElseIf TypeOf Me Is ModelMTTextFieldDef Then
            ClassId = ModelAttrDefType.MTTextFieldDefClass : xmlTag = "MtText"
        ElseIf TypeOf Me Is ModelIdFieldDef Then
            ClassId = ModelAttrDefType.IdFieldDefClass : xmlTag = "Id"
        ElseIf TypeOf Me Is ModelAttrIdFieldDef Then
            ClassId = ModelAttrDefType.AttrIdFieldDefClass : xmlTag = "IdField"
        ElseIf TypeOf Me Is ModelAttrIdRefFieldDef Then
            ClassId = ModelAttrDefType.AttrIdRefFieldDefClass : xmlTag = "IdRefField"
        ElseIf TypeOf Me Is ModelAttrLcodeRefFieldDef Then
            ClassId = ModelAttrDefType.AttrLcodeRefFieldDefClass : xmlTag = "LcodeRefField"
        ElseIf TypeOf Me Is ModelAttrMarkerFieldDef Then
            ClassId = ModelAttrDefType.AttrMarkerFieldDefClass : xmlTag = "MarkerField"
        ElseIf TypeOf Me Is ModelAttrAzimuthFieldDef Then
            ClassId = ModelAttrDefType.AttrAzimuthFieldDefClass : xmlTag = "AzimuthField"
        ElseIf TypeOf Me Is ModelAttrCellFieldDef Then
            ClassId = ModelAttrDefType.AttrCellFieldDefClass : xmlTag = "CellField"
        ElseIf TypeOf Me Is ModelAttrIntFieldDef Then
            ClassId = ModelAttrDefType.AttrIntFieldDefClass : xmlTag = "IntField"
        ElseIf TypeOf Me Is ModelAttrDblFieldDef Then
            ClassId = ModelAttrDefType.AttrDblFieldDefClass : xmlTag = "DblField"
        ElseIf TypeOf Me Is ModelAttraDblFieldDef Then
            ClassId = ModelAttrDefType.AttraDblFieldDefClass : xmlTag = "aDblField"
        ElseIf TypeOf Me Is ModelAttrTextFieldDef Then
            ClassId = ModelAttrDefType.AttrTextFieldDefClass : xmlTag = "TextField"
        ElseIf TypeOf Me Is ModelAttrIdObjFieldDef Then
            ClassId = ModelAttrDefType.AttrIdObjFieldDefClass : xmlTag = "IdObjField"
        End If

        Dim curEl As XElement
        Dim rootEl As XElement = Nothing

        ' Children are written in this order: comment, name, multiField, type, role, refTableId
        ' only for id-reference fields, conditions, and conditions_1 only when present.
        rootEl = New XElement(xmlTag)
        rootEl.Add(New XElement("comment", Trim(Comment)))
        rootEl.Add(New XElement("name", Trim(Name)))
        rootEl.Add(New XElement("multiField", ComponentDef.boolean2XML(MultiField)))
        rootEl.Add(New XElement("type", ModelFieldType2String(FieldModelType)))
        rootEl.Add(New XElement("role", FieldRoleType2String(FieldRole)))
        If ClassId = ModelAttrDefType.AttrIdRefFieldDefClass Then
            ' Str puts a leading space before non-negative numbers, so Trim is needed: Str(5)
            ' gives " 5", which becomes "5".
            rootEl.Add(New XElement("refTableId", Trim(Str(DirectCast(Me, ModelAttrIdRefFieldDef).RefTableID))))
        End If

        ' The conditions element is written even when AddConditions is Nothing. getXML then
        ' creates an empty list, so after an XML round trip Nothing becomes an empty list here.
        curEl = New XElement("conditions")
        rootEl.Add(curEl)
        If AddConditions IsNot Nothing Then
            Dim i As Integer
            For i = 0 To AddConditions.Count - 1
                curEl.Add(AddConditions(i).putXML())
            Next
        End If


        ' conditions_1 is written only for a non-Nothing list, so getXML leaves AddConditions1
        ' Nothing when the element is absent and the Nothing-versus-list distinction survives a
        ' round trip.
        If AddConditions1 IsNot Nothing Then
            curEl = New XElement("conditions_1")
            rootEl.Add(curEl)
            Dim i As Integer
            For i = 0 To AddConditions1.Count - 1
                curEl.Add(AddConditions1(i).putXML())
            Next
        End If

        Return rootEl
    End Function


    ''' <summary>
    ''' The element's local name alone picks the subclass and ClassId; the "type" child only fills
    ''' FieldModelType. On any error it sets myModel.ErrTxt and returns Nothing, and success leaves
    ''' ErrTxt empty.
    ''' </summary>
    Public Shared Function getXML(root As XElement, myModel As ModelDef) As ModelAttrDef
        Dim res As ModelAttrDef

        Dim namecl As String = root.Name.LocalName
        Dim ClassId As ModelAttrDefType
        ' Constructor arguments are placeholders; every common field is overwritten from the XML
        ' below.
        If namecl = "Attr" Then
            ClassId = ModelAttrDefType.AttrDefClass
            res = New ModelAttrDef()
        ElseIf namecl = "LegLcode" Then
            ClassId = ModelAttrDefType.LegLcodeFieldDefClass
            res = New ModelLegLcodeFieldDef()
        ElseIf namecl = "LegBcode" Then
            ClassId = ModelAttrDefType.LegBcodeFieldDefClass
            res = New ModelLegBcodeFieldDef(Nothing)
        ElseIf namecl = "LegIdF" Then
            ClassId = ModelAttrDefType.LegIdfFieldDefClass
            res = New ModelLegIdfFieldDef(Nothing)
        ElseIf namecl = "LegTypeF" Then
            ClassId = ModelAttrDefType.LegTypefFieldDefClass
            res = New ModelLegTypefFieldDef(Nothing)
        ElseIf namecl = "LegIndex" Then
            ClassId = ModelAttrDefType.LegIndexFieldDefClass
            res = New ModelLegIndexFieldDef(Nothing)
        ElseIf namecl = "LegText" Then
            ClassId = ModelAttrDefType.LegTextFieldDefClass
            res = New ModelLegTextFieldDef(Nothing)
        ElseIf namecl = "MtText" Then
            ClassId = ModelAttrDefType.MTTextFieldDefClass
            res = New ModelMTTextFieldDef(Nothing)
        ElseIf namecl = "Id" Then
            ClassId = ModelAttrDefType.IdFieldDefClass
            res = New ModelIdFieldDef("")
        ElseIf namecl = "IdField" Then
            ClassId = ModelAttrDefType.AttrIdFieldDefClass
            res = New ModelAttrIdFieldDef("")
        ElseIf namecl = "IdRefField" Then
            ClassId = ModelAttrDefType.AttrIdRefFieldDefClass
            res = New ModelAttrIdRefFieldDef("", 0, "", Nothing, Nothing)
        ElseIf namecl = "LcodeRefField" Then
            ClassId = ModelAttrDefType.AttrLcodeRefFieldDefClass
            res = New ModelAttrLcodeRefFieldDef("", "", Nothing)
        ElseIf namecl = "MarkerField" Then
            ClassId = ModelAttrDefType.AttrMarkerFieldDefClass
            res = New ModelAttrMarkerFieldDef("", "", Nothing)
        ElseIf namecl = "AzimuthField" Then
            ClassId = ModelAttrDefType.AttrAzimuthFieldDefClass
            res = New ModelAttrAzimuthFieldDef("", "", Nothing)
        ElseIf namecl = "CellField" Then
            ClassId = ModelAttrDefType.AttrCellFieldDefClass
            res = New ModelAttrCellFieldDef("", "", Nothing)
        ElseIf namecl = "IntField" Then
            ClassId = ModelAttrDefType.AttrIntFieldDefClass
            res = New ModelAttrIntFieldDef("", "", Nothing)
        ElseIf namecl = "DblField" Then
            ClassId = ModelAttrDefType.AttrDblFieldDefClass
            res = New ModelAttrDblFieldDef("", "", Nothing)
        ElseIf namecl = "aDblField" Then
            ClassId = ModelAttrDefType.AttraDblFieldDefClass
            res = New ModelAttraDblFieldDef("", "", Nothing)
        ElseIf namecl = "TextField" Then
            ClassId = ModelAttrDefType.AttrTextFieldDefClass
            res = New ModelAttrTextFieldDef("", "", Nothing)
        ElseIf namecl = "IdObjField" Then
            ClassId = ModelAttrDefType.AttrIdObjFieldDefClass
            res = New ModelAttrIdObjFieldDef("", "", Nothing, Nothing)
        Else
            ' An unrecognised tag stops the read at once, before any child element is parsed.
            myModel.ErrTxt = "Недопустимый элемент в списке AttrDefs"
            Return Nothing
        End If
        Dim FlagError As Boolean = False ' признак ошибки при чтении 
        res.Comment = ModelDef.xmlReadString(root, "comment")
        res.Name = ModelDef.xmlReadString(root, "name")
        ' xmlReadBool is given res.MultiField to fill and returns an error text, empty on success.
        ' The assignment also clears any earlier ErrTxt.
        myModel.ErrTxt = ModelDef.xmlReadBool(res.MultiField, root, "multiField")
        If myModel.ErrTxt <> "" Then Return Nothing
        ' FlagError is reused for the role check below; each parser resets it to False on entry.
        res.FieldModelType = String2ModelFieldType(ModelDef.xmlReadString(root, "type"), FlagError)
        If FlagError Then
            myModel.ErrTxt = "Недопустимое значение параметра type в элементе " & root.Name.LocalName
            Return Nothing
        End If

        res.FieldRole = String2FieldRoleType(ModelDef.xmlReadString(root, "role"), FlagError)
        If FlagError Then
            myModel.ErrTxt = "Недопустимое значение параметра role в элементе " & root.Name.LocalName
            Return Nothing
        End If


        ' refTableId is read only for the IdRefField tag, matching what putXML writes.
        If ClassId = ModelAttrDefType.AttrIdRefFieldDefClass Then
            myModel.ErrTxt = ModelDef.xmlReadInt(DirectCast(res, ModelAttrIdRefFieldDef).RefTableID, root, "refTableId")
            If myModel.ErrTxt <> "" Then Return Nothing
        End If


        ' чтение условий
        Dim curEl As XElement
        ' Because every earlier failure has already returned, ErrTxt is empty here. A non-empty
        ' value after a condition read therefore means that read failed, and the partly built
        ' result is discarded.
        curEl = ModelDef.GetElByName(root, "conditions")
        If curEl IsNot Nothing Then
            res.AddConditions = New List(Of ModelAddCondition)()
            For Each subEl As XElement In curEl.Elements()
                res.AddConditions.Add(ModelAddCondition.getXML(subEl, myModel))
                If myModel.ErrTxt <> "" Then
                    Return Nothing
                End If
            Next
        End If

        ' чтение условий AddConditions1
        curEl = ModelDef.GetElByName(root, "conditions_1")
        ' When conditions_1 is missing, AddConditions1 stays as the constructor left it.
        If curEl IsNot Nothing Then
            res.AddConditions1 = New List(Of ModelAddCondition)()
            For Each subEl As XElement In curEl.Elements()
                res.AddConditions1.Add(ModelAddCondition.getXML(subEl, myModel))
                If myModel.ErrTxt <> "" Then
                    Return Nothing
                End If
            Next
        End If
        Return res
    End Function

    ''' <summary>
    ''' Writes a Nothing marker first and returns True when obj is Nothing; otherwise it writes the
    ''' fields in the exact order fGet reads them and returns False.
    ''' </summary>
    Public Shared Function fPut(F As PutGet, obj As ModelAttrDef) As Boolean
        Dim i As Integer
        If F.PutIsObjectNothing(obj) Then Return True
        F.PutStr(obj.Comment)
        F.PutStr(obj.Name)
        F.PutBol(obj.MultiField)
        F.PutInt(obj.FieldModelType)
        F.PutInt(obj.FieldRole)
        ' RefTableID is written by runtime type, but fGet reads it by FieldModelType = AttrIdRef.
        ' An id-reference object must therefore carry that field type, or the stream falls out of
        ' step.
        If TypeOf obj Is ModelAttrIdRefFieldDef Then
            F.PutInt(DirectCast(obj, ModelAttrIdRefFieldDef).RefTableID)
        End If
        ' Each list header is written even for Nothing; items follow only when PutListHeader
        ' returns True. fGet turns a negative header count back into Nothing.
        If F.PutListHeader(obj.AddConditions) Then
            For i = 0 To obj.AddConditions.Count - 1
                ModelAddCondition.fPut(F, obj.AddConditions(i))
            Next
        End If

        If F.PutListHeader(obj.AddConditions1) Then
            For i = 0 To obj.AddConditions1.Count - 1
                ModelAddCondition.fPut(F, obj.AddConditions1(i))
            Next
        End If
 
        Return False
    End Function

    ''' <summary>
    ''' Reads the values in fPut's order and then builds the subclass from FieldModelType, not from
    ''' any stored class tag.
    ''' </summary>
    Public Shared Function fGet(F As PutGet) As ModelAttrDef
        If F.GetIsObjectNothing Then Return Nothing
        Dim scomment As String = F.GetStr()
        Dim sname As String = F.GetStr()
        Dim bMultiField As Boolean = F.GetBol()
        Dim FieldModelType As ModelFieldType = F.GetInt()
        Dim FieldRole As FieldRoleType = F.GetInt()
        Dim RefTableId As Integer = 0

        If FieldModelType = ModelFieldType.AttrIdRef Then
            RefTableId = F.GetInt()
        End If


        Dim i As Integer
        Dim CountOfElements As Integer
        Dim conditions As List(Of ModelAddCondition) = Nothing
        CountOfElements = F.GetListHeader()
        ' A count of zero gives an empty list; only a negative count keeps Nothing, mirroring how
        ' fPut wrote the header.
        If CountOfElements >= 0 Then
            conditions = New List(Of ModelAddCondition)()
            For i = 0 To CountOfElements - 1
                conditions.Add(ModelAddCondition.fGet(F))
            Next
        End If

        Dim conditions1 As List(Of ModelAddCondition) = Nothing
        CountOfElements = F.GetListHeader()
        If CountOfElements >= 0 Then
            conditions1 = New List(Of ModelAddCondition)()
            For i = 0 To CountOfElements - 1
                conditions1.Add(ModelAddCondition.fGet(F))
            Next
        End If

        ' No branch builds a plain ModelAttrDef. A base object written with its default AttrText
        ' type therefore reads back as a ModelAttrTextFieldDef.
        Select Case FieldModelType
            Case ModelFieldType.Id
                Return New ModelIdFieldDef(sname, FieldModelType, bMultiField, scomment, conditions, FieldRole, conditions1)
            Case ModelFieldType.AttrId
                Return New ModelAttrIdFieldDef(sname, FieldModelType, bMultiField, scomment, conditions, FieldRole, conditions1)
            Case ModelFieldType.AttrLcodeRef
                Return New ModelAttrLcodeRefFieldDef(sname, FieldModelType, bMultiField, scomment, conditions, FieldRole, conditions1)
            ' RefTableId was read from the stream earlier only for this type and is passed as the
            ' last argument.
            Case ModelFieldType.AttrIdRef
                ' Fixup 01-11-2014 пропулен аргумент RefTableId
                Return New ModelAttrIdRefFieldDef(sname, FieldModelType, bMultiField, scomment, conditions, FieldRole, conditions1, RefTableId)
            Case ModelFieldType.AttrMarker
                Return New ModelAttrMarkerFieldDef(sname, FieldModelType, bMultiField, scomment, conditions, FieldRole, conditions1)
            Case ModelFieldType.AttrAzimuth
                Return New ModelAttrAzimuthFieldDef(sname, FieldModelType, bMultiField, scomment, conditions, FieldRole, conditions1)
            Case ModelFieldType.AttrCell
                Return New ModelAttrCellFieldDef(sname, FieldModelType, bMultiField, scomment, conditions, FieldRole, conditions1)
            Case ModelFieldType.AttrInt
                Return New ModelAttrIntFieldDef(sname, FieldModelType, bMultiField, scomment, conditions, FieldRole, conditions1)
            Case ModelFieldType.AttrDbl
                Return New ModelAttrDblFieldDef(sname, FieldModelType, bMultiField, scomment, conditions, FieldRole, conditions1)
            Case ModelFieldType.AttraDbl
                Return New ModelAttraDblFieldDef(sname, FieldModelType, bMultiField, scomment, conditions, FieldRole, conditions1)
            Case ModelFieldType.AttrText
                Return New ModelAttrTextFieldDef(sname, FieldModelType, bMultiField, scomment, conditions, FieldRole, conditions1)
            Case ModelFieldType.LegLcode
                Return New ModelLegLcodeFieldDef(sname, FieldModelType, bMultiField, scomment, conditions, FieldRole, conditions1)
            Case ModelFieldType.LegBcode
                Return New ModelLegBcodeFieldDef(sname, FieldModelType, bMultiField, scomment, conditions, FieldRole, conditions1)
            Case ModelFieldType.LegIdF
                Return New ModelLegIdfFieldDef(sname, FieldModelType, bMultiField, scomment, conditions, FieldRole, conditions1)
            Case ModelFieldType.LegTypeF
                Return New ModelLegTypefFieldDef(sname, FieldModelType, bMultiField, scomment, conditions, FieldRole, conditions1)
            Case ModelFieldType.LegIndex
                Return New ModelLegIndexFieldDef(sname, FieldModelType, bMultiField, scomment, conditions, FieldRole, conditions1)
            Case ModelFieldType.MTText
                Return New ModelMTTextFieldDef(sname, FieldModelType, bMultiField, scomment, conditions, FieldRole, conditions1)
            Case ModelFieldType.LegText
                Return New ModelLegTextFieldDef(sname, FieldModelType, bMultiField, scomment, conditions, FieldRole, conditions1)
            Case ModelFieldType.AttrIdObj
                Return New ModelAttrIdObjFieldDef(sname, FieldModelType, bMultiField, scomment, conditions, FieldRole, conditions1)
            ' An unknown type code returns Nothing, even though all of this object's data has
            ' already been consumed from the stream.
            Case Else
                Return Nothing
        End Select
    End Function
End Class
