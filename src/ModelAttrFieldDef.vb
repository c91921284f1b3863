''' <summary>
''' Defines the field definitions a model table can hold, one ModelAttrDef subclass per
''' ModelFieldType value used here: the Leg* fields, the MTText field, two identifier fields and the
''' Attr* fields. Each class has a short constructor that fixes the field type, the multi-field
''' flag, the role and the Russian comment text, hands Nothing for both condition lists to
''' ModelAttrDef, and only then attaches default or caller-given conditions. A full constructor
''' forwards every value unchanged. Clone always goes through that full constructor, so a copy keeps
''' its concrete subclass, has Name and Comment trimmed, and gets both condition lists passed
''' through CloneListOfConditions. ModelAttrLcodeRefFieldDef alone adds logic, gathering distinct
''' group ids from its restrictions.
''' </summary>
Friend Class ModelLegLcodeFieldDef
    Inherits ModelAttrDef

    Public Sub New()
        ' The short constructor makes L_code single-valued and Identifying, and gives it exactly
        ' one ObligateField condition with no parameters.
        MyBase.New("L_code", ModelFieldType.LegLcode, False, "Код класса в легенде", Nothing, FieldRoleType.Identifying, Nothing)
        ' AddConditions is used right after the base constructor received Nothing for it, so this
        ' line relies on the base leaving a list in place.
        AddConditions.Add(New ModelAddCondition(0, ModelAddCondition.FieldObligateType.ObligateField, Nothing))
    End Sub

    ''' <summary>
    ''' Clone uses this full constructor; it applies no defaults and adds no conditions, so the
    ''' caller decides everything, including the role.
    ''' </summary>
    Public Sub New(_Name As String, _FieldModelType As ModelFieldType, _MultiField As Boolean, _Comment As String, _Addconditions As List(Of ModelAddCondition), _FieldRole As FieldRoleType, _Addconditions1 As List(Of ModelAddCondition))
        MyBase.New(_Name, _FieldModelType, _MultiField, _Comment, _Addconditions, _FieldRole, _Addconditions1)
    End Sub

    ''' <summary>
    ''' Trim means a name stored as "L_code " comes back as "L_code" in the copy. Building through
    ''' the subclass constructor, rather than the base, keeps the copy a ModelLegLcodeFieldDef.
    ''' </summary>
    Public Overrides Function Clone() As ModelAttrDef
        Return New ModelLegLcodeFieldDef(Trim(Name), FieldModelType, MultiField, Trim(Comment), CloneListOfConditions(AddConditions), FieldRole, CloneListOfConditions(AddConditions1))
    End Function

End Class
Friend Class ModelLegBcodeFieldDef
    Inherits ModelAttrDef

    ''' <summary>
    ''' B_code is the only Classifying field in this file. CondPar becomes the parameter of its
    ''' single obligate ModelLegBcodeCondition, and when the argument is omitted that parameter is
    ''' Nothing.
    ''' </summary>
    Public Sub New(Optional CondPar As ModelBcodeRestriction = Nothing)
        MyBase.New("B_code", ModelFieldType.LegBcode, False, "Код УЗ по ЭБЗ в легенде", Nothing, FieldRoleType.Classifying, Nothing)
        AddConditions.Add(New ModelLegBcodeCondition(0, ModelAddCondition.FieldObligateType.ObligateField, CondPar))
    End Sub

    Public Sub New(_Name As String, _FieldModelType As ModelFieldType, _MultiField As Boolean, _Comment As String, _Addconditions As List(Of ModelAddCondition), _FieldRole As FieldRoleType, _Addconditions1 As List(Of ModelAddCondition))
        MyBase.New(_Name, _FieldModelType, _MultiField, _Comment, _Addconditions, _FieldRole, _Addconditions1)
    End Sub


    Public Overrides Function Clone() As ModelAttrDef
        ' As in every Clone here, both lists go through CloneListOfConditions. The short
        ' constructor is bypassed, so no second default B_code condition is added on top of the
        ' copied ones.
        Return New ModelLegBcodeFieldDef(Trim(Name), FieldModelType, MultiField, Trim(Comment), CloneListOfConditions(AddConditions), FieldRole, CloneListOfConditions(AddConditions1))
    End Function
End Class
Friend Class ModelLegIdfFieldDef
    Inherits ModelAttrDef

    ''' <summary>
    ''' Unlike L_code and B_code, idF gets no built-in condition; whatever the caller passes is
    ''' applied through SetConditions after base construction.
    ''' </summary>
    Public Sub New(Optional _AddConditions As List(Of ModelAddCondition) = Nothing)
        MyBase.New("idF", ModelFieldType.LegIdF, False, "Ссылка на описание металлотекта в легенде", Nothing, FieldRoleType.Ordinary, Nothing)
        SetConditions(_AddConditions)
    End Sub
    Public Sub New(_Name As String, _FieldModelType As ModelFieldType, _MultiField As Boolean, _Comment As String, _Addconditions As List(Of ModelAddCondition), _FieldRole As FieldRoleType, _Addconditions1 As List(Of ModelAddCondition))
        MyBase.New(_Name, _FieldModelType, _MultiField, _Comment, _Addconditions, _FieldRole, _Addconditions1)
    End Sub

    Public Overrides Function Clone() As ModelAttrDef
        Return New ModelLegIdfFieldDef(Trim(Name), FieldModelType, MultiField, Trim(Comment), CloneListOfConditions(AddConditions), FieldRole, CloneListOfConditions(AddConditions1))
    End Function
End Class
Friend Class ModelLegTypefFieldDef
    Inherits ModelAttrDef

    ''' <summary>
    ''' typeF follows the same pattern as idF: an Ordinary, single-valued field whose conditions
    ''' come only from the caller.
    ''' </summary>
    Public Sub New(Optional _AddConditions As List(Of ModelAddCondition) = Nothing)
        MyBase.New("typeF", ModelFieldType.LegTypeF, False, "Код типа металлотекта в легенде", Nothing, FieldRoleType.Ordinary, Nothing)
        SetConditions(_AddConditions)
    End Sub

    Public Sub New(_Name As String, _FieldModelType As ModelFieldType, _MultiField As Boolean, _Comment As String, _Addconditions As List(Of ModelAddCondition), _FieldRole As FieldRoleType, _Addconditions1 As List(Of ModelAddCondition))
        MyBase.New(_Name, _FieldModelType, _MultiField, _Comment, _Addconditions, _FieldRole, _Addconditions1)
    End Sub


    Public Overrides Function Clone() As ModelAttrDef
        Return New ModelLegTypefFieldDef(Trim(Name), FieldModelType, MultiField, Trim(Comment), CloneListOfConditions(AddConditions), FieldRole, CloneListOfConditions(AddConditions1))
    End Function
End Class
Friend Class ModelLegIndexFieldDef
    Inherits ModelAttrDef

    ''' <summary>
    ''' Index takes ModelTextCondition items, so it uses SetTextConditions rather than
    ''' SetConditions; it is the only Leg* field configured that way without a default condition.
    ''' </summary>
    Public Sub New(Optional _AddTextConditions As List(Of ModelTextCondition) = Nothing)
        MyBase.New("Index", ModelFieldType.LegIndex, False, "Индекс в легенде", Nothing, FieldRoleType.Ordinary, Nothing)
        SetTextConditions(_AddTextConditions)
    End Sub
    Public Sub New(_Name As String, _FieldModelType As ModelFieldType, _MultiField As Boolean, _Comment As String, _Addconditions As List(Of ModelAddCondition), _FieldRole As FieldRoleType, _Addconditions1 As List(Of ModelAddCondition))
        MyBase.New(_Name, _FieldModelType, _MultiField, _Comment, _Addconditions, _FieldRole, _Addconditions1)
    End Sub

    Public Overrides Function Clone() As ModelAttrDef
        Return New ModelLegIndexFieldDef(Trim(Name), FieldModelType, MultiField, Trim(Comment), CloneListOfConditions(AddConditions), FieldRole, CloneListOfConditions(AddConditions1))
    End Function

End Class
Friend Class ModelLegTextFieldDef
    Inherits ModelAttrDef

    ''' <summary>
    ''' Text is created multi-valued (MultiField True) with one OptionalField condition wrapping
    ''' CondPar; with no argument that format parameter is Nothing.
    ''' </summary>
    Public Sub New(Optional CondPar As ModelTxtFormat = Nothing)
        MyBase.New("Text", ModelFieldType.LegText, True, "Текстовое описание класса в легенде", Nothing, FieldRoleType.Ordinary, Nothing)
        ' This local AddConditions shadows the inherited member of the same name. The new
        ' condition therefore goes into the local list and reaches the field only through
        ' SetTextConditions two lines down.
        Dim AddConditions As List(Of ModelTextCondition) = New List(Of ModelTextCondition)
        AddConditions.Add(New ModelTextCondition(0, ModelAddCondition.FieldObligateType.OptionalField, CondPar))
        SetTextConditions(AddConditions)
    End Sub

    ''' <summary>
    ''' This six-argument overload matches the full constructor but always passes Nothing as the
    ''' second condition list.
    ''' </summary>
    Public Sub New(_Name As String, _FieldModelType As ModelFieldType, _MultiField As Boolean, _Comment As String, _Addconditions As List(Of ModelAddCondition), _FieldRole As FieldRoleType)
        MyBase.New(_Name, _FieldModelType, _MultiField, _Comment, _Addconditions, _FieldRole, Nothing)
    End Sub


    Public Sub New(_Name As String, _FieldModelType As ModelFieldType, _MultiField As Boolean, _Comment As String, _Addconditions As List(Of ModelAddCondition), _FieldRole As FieldRoleType, _Addconditions1 As List(Of ModelAddCondition))
        MyBase.New(_Name, _FieldModelType, _MultiField, _Comment, _Addconditions, _FieldRole, _Addconditions1)
    End Sub

    Public Overrides Function Clone() As ModelAttrDef
        ' Clone picks the seven-argument overload, so a copy keeps the second list as it was
        ' rather than getting Nothing as the six-argument form would give.
        Return New ModelLegTextFieldDef(Trim(Name), FieldModelType, MultiField, Trim(Comment), CloneListOfConditions(AddConditions), FieldRole, CloneListOfConditions(AddConditions1))
    End Function
End Class
Friend Class ModelMTTextFieldDef
    Inherits ModelAttrDef

    ''' <summary>
    ''' Built exactly like the Leg Text field: MultiField True with one optional text condition. It
    ''' differs only in ModelFieldType.MTText and its comment text.
    ''' </summary>
    Public Sub New(Optional CondPar As ModelTxtFormat = Nothing)
        MyBase.New("Text", ModelFieldType.MTText, True, "Текстовое описание металлотекта", Nothing, FieldRoleType.Ordinary, Nothing)
        Dim AddConditions As List(Of ModelTextCondition) = New List(Of ModelTextCondition)
        AddConditions.Add(New ModelTextCondition(0, ModelAddCondition.FieldObligateType.OptionalField, CondPar))
        SetTextConditions(AddConditions)
    End Sub
    Public Sub New(_Name As String, _FieldModelType As ModelFieldType, _MultiField As Boolean, _Comment As String, _Addconditions As List(Of ModelAddCondition), _FieldRole As FieldRoleType, _Addconditions1 As List(Of ModelAddCondition))
        MyBase.New(_Name, _FieldModelType, _MultiField, _Comment, _Addconditions, _FieldRole, _Addconditions1)
    End Sub

    Public Overrides Function Clone() As ModelAttrDef
        Return New ModelMTTextFieldDef(Trim(Name), FieldModelType, MultiField, Trim(Comment), CloneListOfConditions(AddConditions), FieldRole, CloneListOfConditions(AddConditions1))
    End Function
End Class
Friend Class ModelIdFieldDef
    Inherits ModelAttrDef

    ''' <summary>
    ''' The caller supplies the name, and the role is Identifying. Like L_code, it gets one
    ''' ObligateField condition with no parameters.
    ''' </summary>
    Public Sub New(Optional _Name As String = "")
        MyBase.New(_Name, ModelFieldType.Id, False, "Идентификатор строки таблицы", Nothing, FieldRoleType.Identifying, Nothing)
        AddConditions.Add(New ModelAddCondition(0, ModelAddCondition.FieldObligateType.ObligateField, Nothing))
    End Sub

    Public Sub New(_Name As String, _FieldModelType As ModelFieldType, _MultiField As Boolean, _Comment As String, _Addconditions As List(Of ModelAddCondition), _FieldRole As FieldRoleType, _Addconditions1 As List(Of ModelAddCondition))
        MyBase.New(_Name, _FieldModelType, _MultiField, _Comment, _Addconditions, _FieldRole, _Addconditions1)
    End Sub

    Public Overrides Function Clone() As ModelAttrDef
        Return New ModelIdFieldDef(Trim(Name), FieldModelType, MultiField, Trim(Comment), CloneListOfConditions(AddConditions), FieldRole, CloneListOfConditions(AddConditions1))
    End Function
End Class
Friend Class ModelAttrIdFieldDef
    Inherits ModelAttrDef

    ''' <summary>
    ''' AttrId is Identifying like Id, but its short constructor attaches no condition at all.
    ''' </summary>
    Public Sub New(Optional _Name As String = "")
        MyBase.New(_Name, ModelFieldType.AttrId, False, "Идентификатор строки атрибутивного файла", Nothing, FieldRoleType.Identifying, Nothing)
    End Sub
    Public Sub New(_Name As String, _FieldModelType As ModelFieldType, _MultiField As Boolean, _Comment As String, _Addconditions As List(Of ModelAddCondition), _FieldRole As FieldRoleType, _Addconditions1 As List(Of ModelAddCondition))
        MyBase.New(_Name, _FieldModelType, _MultiField, _Comment, _Addconditions, _FieldRole, _Addconditions1)
    End Sub

    Public Overrides Function Clone() As ModelAttrDef
        Return New ModelAttrIdFieldDef(Trim(Name), FieldModelType, MultiField, Trim(Comment), CloneListOfConditions(AddConditions), FieldRole, CloneListOfConditions(AddConditions1))
    End Function
End Class
Friend Class ModelAttrIdRefFieldDef
    Inherits ModelAttrDef
    ''' <summary>
    ''' RefTableID is extra state kept outside ModelAttrDef. It is 0 when the short constructor is
    ''' called without it.
    ''' </summary>
    Public RefTableID As Integer

    ''' <summary>
    ''' Conditions are applied through SetConditions first, and only then is RefTableID stored. This
    ''' is the only short constructor here that takes the second condition list as a parameter.
    ''' </summary>
    Public Sub New(Optional _Name As String = "", Optional _RefTableID As Integer = 0, Optional _Comment As String = "", Optional _AddConditions As List(Of ModelAddCondition) = Nothing, Optional _AddConditions1 As List(Of ModelAddCondition) = Nothing)
        MyBase.New(_Name, ModelFieldType.AttrIdRef, False, _Comment, Nothing, FieldRoleType.Ordinary, Nothing)
        SetConditions(_AddConditions)
        RefTableID = _RefTableID
    End Sub
    ''' <summary>
    ''' The eight-argument form exists because RefTableID must survive cloning; the base constructor
    ''' has no slot for it.
    ''' </summary>
    Public Sub New(_Name As String, _FieldModelType As ModelFieldType, _MultiField As Boolean, _Comment As String, _Addconditions As List(Of ModelAddCondition), _FieldRole As FieldRoleType, _Addconditions1 As List(Of ModelAddCondition), _RefTableID As Integer)
        MyBase.New(_Name, _FieldModelType, _MultiField, _Comment, _Addconditions, _FieldRole, _Addconditions1)
        RefTableID = _RefTableID
    End Sub

    Public Overrides Function Clone() As ModelAttrDef
        ' RefTableID is passed explicitly; without it the copy would have no way to receive the
        ' value, since ModelAttrDef does not carry it.
        Return New ModelAttrIdRefFieldDef(Trim(Name), FieldModelType, MultiField, Trim(Comment), CloneListOfConditions(AddConditions), FieldRole, CloneListOfConditions(AddConditions1), RefTableID)
    End Function
End Class

Friend Class ModelAttrLcodeRefFieldDef
    Inherits ModelAttrDef

    ''' <summary>
    ''' This short constructor takes ModelLcodeCondition items and applies them with
    ''' SetLcodeConditions. Restrictions later reads them back out of the base condition lists.
    ''' </summary>
    Public Sub New(Optional _Name As String = "", Optional _Comment As String = "", Optional _AddConditions As List(Of ModelLcodeCondition) = Nothing)
        MyBase.New(_Name, ModelFieldType.AttrLcodeRef, False, _Comment, Nothing, FieldRoleType.Ordinary, Nothing)
        SetLcodeConditions(_AddConditions)
    End Sub
    Public Sub New(_Name As String, _FieldModelType As ModelFieldType, _MultiField As Boolean, _Comment As String, _Addconditions As List(Of ModelAddCondition), _FieldRole As FieldRoleType, _Addconditions1 As List(Of ModelAddCondition))
        MyBase.New(_Name, _FieldModelType, _MultiField, _Comment, _Addconditions, _FieldRole, _Addconditions1)
    End Sub

    Public Overrides Function Clone() As ModelAttrDef
        ' The copy keeps its ModelLcodeRestriction parameters only as far as CloneListOfConditions
        ' carries them, and Restrictions on the copy reads whatever that produced.
        Return New ModelAttrLcodeRefFieldDef(Trim(Name), FieldModelType, MultiField, Trim(Comment), CloneListOfConditions(AddConditions), FieldRole, CloneListOfConditions(AddConditions1))
    End Function

    ''' <summary>
    ''' Returns the distinct BcodeGroupIds found in both condition lists, scanning AddConditions
    ''' before AddConditions1 and keeping the order of first appearance. For example, ids {3,5} in
    ''' AddConditions and {5,7} in AddConditions1 give [3,5,7]. If there are no lists or no
    ''' restrictions, the result is an empty list, never Nothing.
    ''' </summary>
    Public Function Restrictions() As List(Of Integer)
        Dim res As New List(Of Integer)
        AddRestriction(res, AddConditions)
        AddRestriction(res, AddConditions1)
        Return res
    End Function

    ''' <summary>
    ''' Appends into the caller's res, so both calls share one result list. Duplicates are therefore
    ''' suppressed across both lists, not just within one.
    ''' </summary>
    Private Sub AddRestriction(res As List(Of Integer), Conditions As List(Of ModelAddCondition))
        ' Either list may be Nothing, because the short constructors pass Nothing to the base. A
        ' missing list simply contributes nothing.
        If Conditions Is Nothing Then Exit Sub
        For Each Cond In Conditions
            ' OrElse short-circuits, so the type test runs only on non-Nothing parameters.
            ' Conditions carrying any other parameter type are skipped silently.
            If Cond.ConditionParameters Is Nothing OrElse Not TypeOf Cond.ConditionParameters Is ModelLcodeRestriction Then Continue For
            For Each BcodeGroupId In CType(Cond.ConditionParameters, ModelLcodeRestriction).BcodeGroupIds
                ' Contains is a linear scan per id, which keeps the first occurrence and its
                ' position.
                If res.Contains(BcodeGroupId) Then Continue For
                res.Add(BcodeGroupId)
            Next
        Next
    End Sub

End Class

Friend Class ModelAttrMarkerFieldDef
    Inherits ModelAttrDef

    ''' <summary>
    ''' The marker field is Ordinary and single-valued; its conditions come only from the caller
    ''' through SetConditions.
    ''' </summary>
    Public Sub New(Optional _Name As String = "", Optional _Comment As String = "", Optional _AddConditions As List(Of ModelAddCondition) = Nothing)
        MyBase.New(_Name, ModelFieldType.AttrMarker, False, _Comment, Nothing, FieldRoleType.Ordinary, Nothing)
        SetConditions(_AddConditions)
    End Sub
    Public Sub New(_Name As String, _FieldModelType As ModelFieldType, _MultiField As Boolean, _Comment As String, _Addconditions As List(Of ModelAddCondition), _FieldRole As FieldRoleType, _Addconditions1 As List(Of ModelAddCondition))
        MyBase.New(_Name, _FieldModelType, _MultiField, _Comment, _Addconditions, _FieldRole, _Addconditions1)
    End Sub

    Public Overrides Function Clone() As ModelAttrDef
        Return New ModelAttrMarkerFieldDef(Trim(Name), FieldModelType, MultiField, Trim(Comment), CloneListOfConditions(AddConditions), FieldRole, CloneListOfConditions(AddConditions1))
    End Function
End Class
Friend Class ModelAttrAzimuthFieldDef
    Inherits ModelAttrDef

    ''' <summary>
    ''' The azimuth field is built the same way as the marker field; only ModelFieldType.AttrAzimuth
    ''' sets it apart.
    ''' </summary>
    Public Sub New(Optional _Name As String = "", Optional _Comment As String = "", Optional _AddConditions As List(Of ModelAddCondition) = Nothing)
        MyBase.New(_Name, ModelFieldType.AttrAzimuth, False, _Comment, Nothing, FieldRoleType.Ordinary, Nothing)
        SetConditions(_AddConditions)
    End Sub
    Public Sub New(_Name As String, _FieldModelType As ModelFieldType, _MultiField As Boolean, _Comment As String, _Addconditions As List(Of ModelAddCondition), _FieldRole As FieldRoleType, _Addconditions1 As List(Of ModelAddCondition))
        MyBase.New(_Name, _FieldModelType, _MultiField, _Comment, _Addconditions, _FieldRole, _Addconditions1)
    End Sub

    Public Overrides Function Clone() As ModelAttrDef
        Return New ModelAttrAzimuthFieldDef(Trim(Name), FieldModelType, MultiField, Trim(Comment), CloneListOfConditions(AddConditions), FieldRole, CloneListOfConditions(AddConditions1))
    End Function
End Class
Friend Class ModelAttrCellFieldDef
    Inherits ModelAttrDef

    ''' <summary>
    ''' The cell field follows the same caller-conditions pattern, with ModelFieldType.AttrCell.
    ''' </summary>
    Public Sub New(Optional _Name As String = "", Optional _Comment As String = "", Optional _AddConditions As List(Of ModelAddCondition) = Nothing)
        MyBase.New(_Name, ModelFieldType.AttrCell, False, _Comment, Nothing, FieldRoleType.Ordinary, Nothing)
        SetConditions(_AddConditions)
    End Sub
    Public Sub New(_Name As String, _FieldModelType As ModelFieldType, _MultiField As Boolean, _Comment As String, _Addconditions As List(Of ModelAddCondition), _FieldRole As FieldRoleType, _Addconditions1 As List(Of ModelAddCondition))
        MyBase.New(_Name, _FieldModelType, _MultiField, _Comment, _Addconditions, _FieldRole, _Addconditions1)
    End Sub

    Public Overrides Function Clone() As ModelAttrDef
        Return New ModelAttrCellFieldDef(Trim(Name), FieldModelType, MultiField, Trim(Comment), CloneListOfConditions(AddConditions), FieldRole, CloneListOfConditions(AddConditions1))
    End Function
End Class
Friend Class ModelAttrIntFieldDef
    Inherits ModelAttrDef

    ''' <summary>
    ''' The numeric fields take ModelNumCondition items through SetNumConditions. The Int, Dbl and
    ''' aDbl classes differ only in the ModelFieldType they pass.
    ''' </summary>
    Public Sub New(Optional _Name As String = "", Optional _Comment As String = "", Optional _AddConditions As List(Of ModelNumCondition) = Nothing)
        MyBase.New(_Name, ModelFieldType.AttrInt, False, _Comment, Nothing, FieldRoleType.Ordinary, Nothing)
        SetNumConditions(_AddConditions)
    End Sub
    Public Sub New(_Name As String, _FieldModelType As ModelFieldType, _MultiField As Boolean, _Comment As String, _Addconditions As List(Of ModelAddCondition), _FieldRole As FieldRoleType, _Addconditions1 As List(Of ModelAddCondition))
        MyBase.New(_Name, _FieldModelType, _MultiField, _Comment, _Addconditions, _FieldRole, _Addconditions1)
    End Sub

    Public Overrides Function Clone() As ModelAttrDef
        Return New ModelAttrIntFieldDef(Trim(Name), FieldModelType, MultiField, Trim(Comment), CloneListOfConditions(AddConditions), FieldRole, CloneListOfConditions(AddConditions1))
    End Function
End Class
Friend Class ModelAttrDblFieldDef
    Inherits ModelAttrDef

    ''' <summary>
    ''' Same construction as the Int field, with ModelFieldType.AttrDbl.
    ''' </summary>
    Public Sub New(Optional _Name As String = "", Optional _Comment As String = "", Optional _AddConditions As List(Of ModelNumCondition) = Nothing)
        MyBase.New(_Name, ModelFieldType.AttrDbl, False, _Comment, Nothing, FieldRoleType.Ordinary, Nothing)
        SetNumConditions(_AddConditions)
    End Sub
    Public Sub New(_Name As String, _FieldModelType As ModelFieldType, _MultiField As Boolean, _Comment As String, _Addconditions As List(Of ModelAddCondition), _FieldRole As FieldRoleType, _Addconditions1 As List(Of ModelAddCondition))
        MyBase.New(_Name, _FieldModelType, _MultiField, _Comment, _Addconditions, _FieldRole, _Addconditions1)
    End Sub
    Public Overrides Function Clone() As ModelAttrDef
        Return New ModelAttrDblFieldDef(Trim(Name), FieldModelType, MultiField, Trim(Comment), CloneListOfConditions(AddConditions), FieldRole, CloneListOfConditions(AddConditions1))
    End Function
End Class
Friend Class ModelAttraDblFieldDef
    Inherits ModelAttrDef

    Public Sub New(Optional _Name As String = "", Optional _Comment As String = "", Optional _AddConditions As List(Of ModelNumCondition) = Nothing)
        ' Same construction as the Dbl field, but with ModelFieldType.AttraDbl, which is a
        ' separate enum value from AttrDbl.
        MyBase.New(_Name, ModelFieldType.AttraDbl, False, _Comment, Nothing, FieldRoleType.Ordinary, Nothing)
        SetNumConditions(_AddConditions)
    End Sub
    Public Sub New(_Name As String, _FieldModelType As ModelFieldType, _MultiField As Boolean, _Comment As String, _Addconditions As List(Of ModelAddCondition), _FieldRole As FieldRoleType, _Addconditions1 As List(Of ModelAddCondition))
        MyBase.New(_Name, _FieldModelType, _MultiField, _Comment, _Addconditions, _FieldRole, _Addconditions1)
    End Sub
    Public Overrides Function Clone() As ModelAttrDef
        Return New ModelAttraDblFieldDef(Trim(Name), FieldModelType, MultiField, Trim(Comment), CloneListOfConditions(AddConditions), FieldRole, CloneListOfConditions(AddConditions1))
    End Function
End Class
Friend Class ModelAttrTextFieldDef
    Inherits ModelAttrDef

    ''' <summary>
    ''' The attribute text field uses text conditions like Index, but it is single-valued
    ''' (MultiField False), unlike the two Text fields above.
    ''' </summary>
    Public Sub New(Optional _Name As String = "", Optional _Comment As String = "", Optional _AddConditions As List(Of ModelTextCondition) = Nothing)
        MyBase.New(_Name, ModelFieldType.AttrText, False, _Comment, Nothing, FieldRoleType.Ordinary, Nothing)
        SetTextConditions(_AddConditions)
    End Sub
    Public Sub New(_Name As String, _FieldModelType As ModelFieldType, _MultiField As Boolean, _Comment As String, _Addconditions As List(Of ModelAddCondition), _FieldRole As FieldRoleType, _Addconditions1 As List(Of ModelAddCondition))
        MyBase.New(_Name, _FieldModelType, _MultiField, _Comment, _Addconditions, _FieldRole, _Addconditions1)
    End Sub
    Public Overrides Function Clone() As ModelAttrDef
        Return New ModelAttrTextFieldDef(Trim(Name), FieldModelType, MultiField, Trim(Comment), CloneListOfConditions(AddConditions), FieldRole, CloneListOfConditions(AddConditions1))
    End Function
End Class
Friend Class ModelAttrIdObjFieldDef
    Inherits ModelAttrDef

    ''' <summary>
    ''' The short constructor passes only _AddConditions to SetConditions; the field is Ordinary and
    ''' single-valued, like the other Attr* reference-style fields.
    ''' </summary>
    Public Sub New(Optional _Name As String = "", Optional _Comment As String = "", Optional _AddConditions As List(Of ModelAddCondition) = Nothing, Optional _AddConditions1 As List(Of ModelAddCondition) = Nothing)
        MyBase.New(_Name, ModelFieldType.AttrIdObj, False, _Comment, Nothing, FieldRoleType.Ordinary, Nothing)
        SetConditions(_AddConditions)
    End Sub
    Public Sub New(_Name As String, _FieldModelType As ModelFieldType, _MultiField As Boolean, _Comment As String, _Addconditions As List(Of ModelAddCondition), _FieldRole As FieldRoleType, _Addconditions1 As List(Of ModelAddCondition))
        MyBase.New(_Name, _FieldModelType, _MultiField, _Comment, _Addconditions, _FieldRole, _Addconditions1)
    End Sub

    Public Overrides Function Clone() As ModelAttrDef
        ' Like every Clone here, this rebuilds through the seven-argument constructor, so both
        ' lists are carried over and no short-constructor defaults are reapplied.
        Return New ModelAttrIdObjFieldDef(Trim(Name), FieldModelType, MultiField, Trim(Comment), CloneListOfConditions(AddConditions), FieldRole, CloneListOfConditions(AddConditions1))
    End Function
End Class
