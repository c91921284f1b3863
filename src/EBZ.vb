''' <summary>
''' Keeps a set of badge code elements together with their badge groups and classes, and moves that
''' set between in-memory lists, an XML tree and a PutGet stream. Each element's group membership
''' comes from the groups' ClassIds. The list constructor links every element to each group whose
''' ClassIds contain the element's class id, and the XML reader passes Groups into each EBZel. XML
''' reading and binary reading both handle classes, then groups, then elements, and groups must
''' exist before elements are built. BcodeGroup reads and writes itself in both formats for the
''' outer class.
''' </summary>
Friend Class EBZ
    Public Els As New EBZlist(Nothing)
    Public Groups As New List(Of BcodeGroup)
    Public BcodeClasses As New List(Of BcodeClass)

    Public Sub New()
    End Sub

    ''' <summary>
    ''' A list replaces the matching default only when it is given. Elements are then sorted by
    ''' code, and each element's BcodeGroups is rebuilt from scratch, so any groups it carried
    ''' before are dropped. An element whose class id is in no group's ClassIds ends with an empty
    ''' list.
    ''' </summary>
    Public Sub New(Optional _Els As EBZlist = Nothing, Optional _Groups As List(Of BcodeGroup) = Nothing, Optional _Classes As List(Of BcodeClass) = Nothing)
        Me.New()

        If _Classes IsNot Nothing Then BcodeClasses = _Classes
        If _Els IsNot Nothing Then Els = _Els
        If _Groups IsNot Nothing Then Groups = _Groups

        Els.SortByBcode()

        For Each el In Els.Els
            el.BcodeGroups = New List(Of BcodeGroup)
            For Each gr In Groups
                If gr.ClassIds.Contains(el.BcodeClassId) Then el.BcodeGroups.Add(gr)
            Next
        Next
    End Sub


    ''' <summary>
    ''' Reads the sections classes, groups, bcodes in that order, and a section that is missing is
    ''' skipped. Groups must be read before bcodes because every EBZel receives the Groups list. A
    ''' foreign child element sets ErrTxt and stops at once, leaving the lists partly filled. Unlike
    ''' the list constructor, Els is not sorted here.
    ''' </summary>
    Public Sub New(root As XElement, myModel As ModelDef)
        Me.New()

        Dim el As XElement = Nothing

        el = ModelDef.GetElByName(root, "bcodeClasses")
        Dim i1, i2, i3 As XElement
        If el IsNot Nothing Then
            For Each i1 In el.Elements
                If i1.Name.LocalName <> "bcodeClass" Then
                    myModel.ErrTxt = "элемент bcodeClasses содержит вложенные элементы отличные от bcodeClass"
                    Exit Sub
                End If
                BcodeClasses.Add(New BcodeClass(i1, myModel))
                ' Child constructors report failure through myModel.ErrTxt instead of throwing, so
                ' the text is checked after each one.
                If myModel.ErrTxt <> "" Then Exit Sub
            Next
        End If

        el = ModelDef.GetElByName(root, "bcodeGroups")
        If el IsNot Nothing Then
            For Each i2 In el.Elements
                If i2.Name.LocalName <> "bcodeGroup" Then
                    myModel.ErrTxt = "элемент bcodeGroups содержит вложенные элементы отличные от bcodeGroup"
                    Exit Sub
                End If
                Groups.Add(New BcodeGroup(i2, myModel))
                If myModel.ErrTxt <> "" Then Exit Sub
            Next
        End If

        el = ModelDef.GetElByName(root, "bcodes")

        If el IsNot Nothing Then
            For Each i3 In el.Elements
                If i3.Name.LocalName <> "bcodeDef" Then
                    myModel.ErrTxt = "элемент bcodes содержит вложенные элементы отличные от bcodeDef"
                    Exit Sub
                End If
                Els.Els.Add(New EBZel(i3, myModel, Groups))
                If myModel.ErrTxt <> "" Then Exit Sub
            Next
        End If

    End Sub

    ''' <summary>
    ''' Collects the IDs of all classes and returns whatever ComponentDef.FreeID picks for them.
    ''' When BcodeClasses is Nothing, FreeID gets an empty list.
    ''' </summary>
    Public ReadOnly Property BcodeClasses_ID() As Integer
        Get
            Dim res As New List(Of Integer)
            If BcodeClasses IsNot Nothing Then
                For Each c In BcodeClasses
                    res.Add(c.ID)
                Next
            End If
            Return ComponentDef.FreeID(res)
        End Get
    End Property

    Public ReadOnly Property Groups_ID() As Integer
        Get
            Dim res As New List(Of Integer)
            If Groups IsNot Nothing Then
                For Each p In Groups
                    res.Add(p.Id)
                Next
            End If
            Return ComponentDef.FreeID(res)
        End Get
    End Property

    ''' <summary>
    ''' Default property, so ebz(5) is the group with Id 5. The linear search returns the first
    ''' match, which makes any later group with the same Id unreachable. It gives Nothing when
    ''' nothing matches or Groups is Nothing.
    ''' </summary>
    Default Public ReadOnly Property GroupById(ByVal Id As Integer) As BcodeGroup
        Get
            If Groups Is Nothing Then
                Return Nothing
            End If
            For Each p In Groups
                If p.Id = Id Then Return p
            Next
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property BcodeClassById(ByVal Id As Integer) As BcodeClass
        Get
            If BcodeClasses Is Nothing Then
                Return Nothing
            End If
            For Each p In BcodeClasses
                If p.ID = Id Then Return p
            Next
            Return Nothing
        End Get
    End Property

    Public Function EBZelByBcode(ByVal Bcode As Integer) As EBZel
        Return Els.FindElByBcode(Bcode)
    End Function

    Public Function EBZelIndxByBcode(ByVal Bcode As Integer) As Integer
        Return Els.FindIndxByBcode(Bcode)
    End Function

    ''' <summary>
    ''' Returns a new list copied from the element's BcodeGroups, so a caller can change it without
    ''' touching the element. If no element has that code, the list is empty.
    ''' </summary>
    Public Function GroupsByBcode(ByVal Bcode As Integer) As List(Of BcodeGroup)
        Dim res As New List(Of BcodeGroup)
        Dim el = Els.FindElByBcode(Bcode)
        If el IsNot Nothing Then
            For i = 0 To el.BcodeGroups.Count - 1
                res.Add(el.BcodeGroups(i))
            Next
        End If
        Return res
    End Function

    Public Function GroupIdsByBcode(ByVal Bcode As Integer) As List(Of Integer)
        Dim g = GroupsByBcode(Bcode)
        Dim res As New List(Of Integer)
        For Each p In g
            res.Add(p.Id)
        Next
        Return res
    End Function


    ''' <summary>
    ''' Appends into the bcodes, bcodeGroups and bcodeClasses children, which must already exist
    ''' under rootEBZ. Nothing is cleared first, so a second call writes every entry twice.
    ''' </summary>
    Public Sub XML_Put(ByVal rootEBZ As XElement)
        Dim i, j, k As Integer
        Dim el As XElement = Nothing

        If Els IsNot Nothing AndAlso Els.Els IsNot Nothing Then
            el = rootEBZ.Element("bcodes")
            For i = 0 To Els.Els.Count - 1
                el.Add(Els.Els(i).putXML)
            Next
        End If

        If Groups IsNot Nothing Then
            el = rootEBZ.Element("bcodeGroups")
            For j = 0 To Groups.Count - 1
                el.Add(Groups(j).putXML)
            Next
        End If

        If BcodeClasses IsNot Nothing Then
            el = rootEBZ.Element("bcodeClasses")
            For k = 0 To BcodeClasses.Count - 1
                el.Add(BcodeClasses(k).putXML)
            Next
        End If

    End Sub

    ''' <summary>
    ''' The write order is classes, then groups, then elements, and fGet reads in that same order,
    ''' so the two must change together. It returns True only when obj is Nothing and just the null
    ''' marker was written.
    ''' </summary>
    Shared Function fPut(ByVal F As PutGet, ByVal obj As EBZ) As Boolean
        If F.PutIsObjectNothing(obj) Then Return True
        Dim k As Integer
        If F.PutListHeader(obj.BcodeClasses) Then
            For k = 0 To obj.BcodeClasses.Count - 1
                BcodeClass.fPut(F, obj.BcodeClasses(k))
            Next
        End If
        If F.PutListHeader(obj.Groups) Then
            For k = 0 To obj.Groups.Count - 1
                BcodeGroup.fPut(F, obj.Groups(k))
            Next
        End If
        EBZlist.fPut(F, obj.Els, obj.Groups)
        Return False
    End Function

    Shared Function fGet(ByVal F As PutGet) As EBZ
        If F.GetIsObjectNothing() Then Return Nothing
        Dim res As New EBZ
        Dim k, n As Integer

        ' Each list is set to Nothing first so that a negative list header restores Nothing, while
        ' a header of 0 gives an empty list.
        res.BcodeClasses = Nothing
        n = F.GetListHeader()
        If n >= 0 Then
            res.BcodeClasses = New List(Of BcodeClass)
            For k = 0 To n - 1
                res.BcodeClasses.Add(BcodeClass.fGet(F))
            Next
        End If

        res.Groups = Nothing
        n = F.GetListHeader()
        If n >= 0 Then
            res.Groups = New List(Of BcodeGroup)
            For k = 0 To n - 1
                res.Groups.Add(BcodeGroup.fGet(F))
            Next
        End If

        ' Elements are read last and given the groups just read, in step with fPut passing
        ' obj.Groups.
        res.Els = EBZlist.fGet(F, res.Groups)

        Return res
    End Function

End Class

''' <summary>
''' группа бэйджей
''' </summary>
''' <remarks></remarks>
Friend Class BcodeGroup
    Public Id As Integer
    Public Name As String
    Friend ClassIds As List(Of Integer)

    ''' <summary>
    ''' Copies _ClassIds item by item so the group never shares the caller's list, and ClassIds is
    ''' never Nothing after this constructor.
    ''' </summary>
    Public Sub New(Optional _ClassIds As List(Of Integer) = Nothing, Optional _Id As Integer = 0, Optional _Name As String = "")
        Id = _Id
        Name = _Name
        ClassIds = New List(Of Integer)
        If _ClassIds IsNot Nothing Then
            For i = 0 To _ClassIds.Count - 1
                ClassIds.Add(_ClassIds(i))
            Next
        End If
    End Sub

    ''' <summary>
    ''' On a bad id, reading stops before the name. The name is read without an error check. The
    ''' classIds element is optional, and its error text is prefixed with the element name.
    ''' </summary>
    Public Sub New(root As XElement, myModel As ModelDef)
        Me.New()
        myModel.ErrTxt = ModelDef.xmlReadInt(Id, root, "id")
        If myModel.ErrTxt <> "" Then Exit Sub

        Name = ModelDef.xmlReadString(root, "name")

        Dim el As XElement = ModelDef.GetElByName(root, "classIds")
        If el IsNot Nothing Then
            myModel.ErrTxt = ModelDef.xmlReadIntList(el, ClassIds, "id")
            If myModel.ErrTxt <> "" Then myModel.ErrTxt = "элемент classIds: " & myModel.ErrTxt
        End If

    End Sub

    ''' <summary>
    ''' Builds a template with empty id, name and classIds children, copies it, then fills in the
    ''' values. Str puts a leading space before non-negative numbers, and Trim removes it: Str(12)
    ''' is " 12", which is stored as "12". Each class id becomes its own id child.
    ''' </summary>
    Public Function putXML() As XElement
        Dim res As XElement
        Dim s1 As XElement

        Dim ns As XNamespace = XNamespace.Get("")
        s1 = New XElement(ns.GetName("bcodeGroup"))
        s1.Add(New XElement(ns.GetName("id"), "0"))
        s1.Add(New XElement(ns.GetName("name"), ""))
        s1.Add(New XElement(ns.GetName("classIds"), ""))

        Dim x As XElement
        res = s1
        s1 = New XElement(res)
        s1.<id>.Value = Trim(Str(Id))
        s1.<name>.Value = Trim(Name)

        If ClassIds IsNot Nothing Then
            x = s1.Element("classIds")
            For k = 0 To ClassIds.Count - 1
                x.Add(New XElement("id", Trim(Str(ClassIds(k)))))
            Next
        End If

        Return s1
    End Function

    Shared Function fPut(ByVal F As PutGet, ByVal obj As BcodeGroup) As Boolean
        If F.PutIsObjectNothing(obj) Then Return True
        F.PutInt(obj.Id)
        F.PutStr(obj.Name)
        Dim k As Integer
        If F.PutListHeader(obj.ClassIds) Then
            For k = 0 To obj.ClassIds.Count - 1
                F.PutInt(obj.ClassIds(k))
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' Mirrors fPut by reading Id, then Name, then the ClassIds list. A negative header leaves
    ''' ClassIds as Nothing, unlike the constructors, which always create a list.
    ''' </summary>
    Shared Function fGet(ByVal F As PutGet) As BcodeGroup
        If F.GetIsObjectNothing() Then Return Nothing

        Dim res As New BcodeGroup
        res.Id = F.GetInt()
        res.Name = F.GetStr()

        Dim k, n As Integer
        res.ClassIds = Nothing
        n = F.GetListHeader()
        If n >= 0 Then
            res.ClassIds = New List(Of Integer)
            For k = 0 To n - 1
                res.ClassIds.Add(F.GetInt())
            Next
        End If

        Return res
    End Function
End Class
