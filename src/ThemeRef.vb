''' <summary>
''' Ссылка на проблемно-ориентированную модель  
''' </summary>
Friend Class ThemeRef
    ''' <summary>
    ''' FlagTopo, PackageDefID and ThemeDefID together identify a referenced model. IsEqual,
    ''' DeleteRefs in ThemeAllObjLinks, the XML writer and fPut/fGet all use exactly these three
    ''' fields and nothing else.
    ''' </summary>
    Public FlagTopo As Boolean
    Public PackageDefID As Integer
    Public ThemeDefID As Integer

    ''' <summary>
    ''' конструктор по умолчанию
    ''' </summary>
    Public Sub New()
        ' The parameterless constructor sets both ids to -1. The XML constructor does not chain to
        ' it, so there the ids stay at the Integer default 0 until each one is read.
        FlagTopo = False
        PackageDefID = -1
        ThemeDefID = -1
    End Sub

    Public Sub New(ByVal _FlagTopo As Boolean, ByVal _PackageDefID As Integer, ByVal _ThemeDefID As Integer)
        FlagTopo = _FlagTopo
        PackageDefID = _PackageDefID
        ThemeDefID = _ThemeDefID
    End Sub

    ''' <summary>
    ''' Конструктор по узлу XML
    ''' </summary>
    ''' <param name="root"></param>
    ''' <param name="myModel">Модель-владелец (для вывода сообщения об ошибке)</param>
    ''' <remarks>Заполняет только одно поле (не список, как большинство др. классов)!</remarks>
    Public Sub New(ByVal root As XElement, ByVal myModel As ModelDef)

        ' Looks for a themeRef child under root. If it is missing, the error goes into the owner's
        ' ErrTxt and every field keeps its default. Callers such as ThemeRefObjects.Fill must
        ' check ErrTxt afterwards.
        Dim itm = ModelDef.GetElByName(root, "themeRef")
        If itm Is Nothing Then
            myModel.ErrTxt = "отсутствует элемент themeRef"
            Return
        End If

        ' The fields are read in a fixed order: topoFlag, then packageId, then themeId. The first
        ' non-empty error text stops the reading, so the fields after the failing one keep their
        ' defaults.
        myModel.ErrTxt = ModelDef.xmlReadBool(FlagTopo, itm, "topoFlag")
        If myModel.ErrTxt <> "" Then Return

        myModel.ErrTxt = ModelDef.xmlReadInt(PackageDefID, itm, "packageId")
        If myModel.ErrTxt <> "" Then Return

        myModel.ErrTxt = ModelDef.xmlReadInt(ThemeDefID, itm, "themeId")
        If myModel.ErrTxt <> "" Then Return

    End Sub

    ''' <summary>Сравнение с параметром</summary>
    Default Public ReadOnly Property IsEqual(ByVal cmp As ThemeRef) As Boolean
        Get
            ' The three fields are compared one by one, and the first mismatch returns False. cmp
            ' is dereferenced without a check, so it must not be Nothing.
            If FlagTopo <> cmp.FlagTopo Then Return False
            If PackageDefID <> cmp.PackageDefID Then Return False
            If ThemeDefID <> cmp.ThemeDefID Then Return False
            Return True
        End Get
    End Property

    Public Function Clone() As ThemeRef
        ' All three fields are value types, so the new instance shares no state with this one.
        Return New ThemeRef(FlagTopo, PackageDefID, ThemeDefID)
    End Function

    Public Function putXML() As XElement
        'XML-схема (пример)
        Dim res1 = _
            <themeRef>
                    <topoFlag></topoFlag>
                    <themeId></themeId>
                    <packageId></packageId>
                </themeRef>
        ' The literal only serves as a template. Copying it into a new XElement gives each call
        ' its own tree, so filling in values never touches the literal.
        Dim res = New XElement(res1)

        ' Value on the Elements sequence sets the text of the first matching child. The template
        ' has exactly one child of each name.
        res.Elements("topoFlag").Value = ComponentDef.boolean2XML(FlagTopo)
        ' Str puts a leading space before non-negative numbers, and Trim removes it. For example,
        ' Str(5) gives " 5", which becomes "5", and Str(-1) gives "-1" unchanged.
        res.Elements("themeId").Value = Trim(Str(ThemeDefID))
        res.Elements("packageId").Value = Trim(Str(PackageDefID))

        Return res
    End Function

    ''' <summary>запись</summary>
    Public Shared Function fPut(ByVal F As PutGet, ByVal obj As ThemeRef) As Boolean

        ' When PutIsObjectNothing reports that obj is Nothing, no fields are written and the
        ' result is True. Otherwise the three fields are written in the same order fGet reads
        ' them, and the result is False.
        If F.PutIsObjectNothing(obj) Then Return True
        F.PutBol(obj.FlagTopo)
        F.PutInt(obj.PackageDefID)
        F.PutInt(obj.ThemeDefID)
        Return False
    End Function

    ''' <summary>чтение</summary>
    Public Shared Function fGet(ByVal F As PutGet) As ThemeRef
        If F.GetIsObjectNothing() Then Return Nothing
        ' Reads the fields in the same order fPut writes them: flag, PackageDefID, ThemeDefID.
        ' Changing the order in only one of the two methods would misread every later value in the
        ' stream.
        Dim obj As New ThemeRef
        obj.FlagTopo = F.GetBol
        obj.PackageDefID = F.GetInt
        obj.ThemeDefID = F.GetInt
        Return obj
    End Function
End Class   '*****


'================================================================================
'================================================================================

''' <summary>
''' Ссылка на проблемно-ориентированную модель + список объектов
''' </summary>
Friend Class ThemeRefObjects
    Public TREF As ThemeRef
    Public BcodeClassIds As List(Of Integer)

    ''' <summary>
    ''' конструктор по умолчанию
    ''' </summary>
    Public Sub New()
        ' Both fields stay Nothing here. The other constructor creates an empty id list, and Fill
        ' replaces both fields, so code that reads these fields has to allow for Nothing.
        TREF = Nothing
        BcodeClassIds = Nothing
    End Sub

    Public Sub New(ByVal _TREF As ThemeRef)
        TREF = _TREF
        BcodeClassIds = New List(Of Integer)
    End Sub

    ''' <summary>
    ''' Конструктор по узлу XML
    ''' </summary>
    ''' <param name="root"></param>
    ''' <param name="myModel">Модель-владелец (для вывода сообщения об ошибке)</param>
    Public Function Fill(ByVal root As XElement, ByVal myModel As ModelDef) As Boolean

        Dim itm As XElement = Nothing

        ' The themeRef child is read through the ThemeRef XML constructor, which reports failure
        ' only through myModel.ErrTxt. That is why ErrTxt is checked right after it.
        TREF = New ThemeRef(root, myModel)
        If myModel.ErrTxt <> "" Then Return False

        ' The list is reset before the optional bcodeClassIds element is looked for. When that
        ' element is absent, the result is an empty list, not Nothing.
        BcodeClassIds = New List(Of Integer)
        itm = ModelDef.GetElByName(root, "bcodeClassIds")
        If itm IsNot Nothing Then
            myModel.ErrTxt = ModelDef.xmlReadIntList(itm, BcodeClassIds, "id")
            If myModel.ErrTxt <> "" Then Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' The property has no declared type, so it returns a boxed Boolean. It is the default
    ''' property, so callers write obj(ClassId). A Nothing list counts as containing no class.
    ''' </summary>
    Default Public ReadOnly Property ClassUsedInThemeObjLink(ByVal ClassId As Integer)
        Get
            If BcodeClassIds IsNot Nothing Then
                Return BcodeClassIds.Contains(ClassId)
            End If
            Return False
        End Get
    End Property

    Public ReadOnly Property IsEqual(ByVal cmp As ThemeRefObjects) As Boolean
        Get
            ' Two Nothing references count as equal. One Nothing and one set reference count as
            ' different. When both are set, the comparison uses ThemeRef.IsEqual.
            If TREF Is Nothing Then
                If cmp.TREF IsNot Nothing Then Return False
            Else
                If cmp.TREF Is Nothing Then Return False
                If Not TREF.IsEqual(cmp.TREF) Then Return False
            End If
            If BcodeClassIds Is Nothing Then
                If cmp.BcodeClassIds IsNot Nothing Then Return False
            Else
                If cmp.BcodeClassIds Is Nothing Then Return False
                ' The id lists are compared by count and membership, so order is ignored.
                ' Duplicates can mask differences: {1,1,2} against {1,2,2} passes both the count
                ' test and the Contains test.
                If BcodeClassIds.Count <> cmp.BcodeClassIds.Count Then Return False
                For Each id As Integer In BcodeClassIds
                    If Not cmp.BcodeClassIds.Contains(id) Then Return False
                Next
            End If
            Return True
        End Get
    End Property

    Public Function Clone() As ThemeRefObjects
        Dim res As New ThemeRefObjects
        ' Copies deeply and keeps the difference between a Nothing list or reference and an empty
        ' or filled one.
        If TREF Is Nothing Then
            res.TREF = Nothing
        Else
            res.TREF = TREF.Clone()
        End If
        If BcodeClassIds Is Nothing Then
            res.BcodeClassIds = Nothing
        Else
            res.BcodeClassIds = New List(Of Integer)
            For Each id As Integer In BcodeClassIds
                res.BcodeClassIds.Add(id)
            Next
        End If
        Return res
    End Function

    Public Function putXML() As XElement
        Dim res As XElement = Nothing
        Dim i As Integer

        Dim root = <linkedObject></linkedObject>

        res = New XElement(root)

        'ThemeRef
        If TREF IsNot Nothing Then res.Add(TREF.putXML())

        'bcodeClassIds
        Dim el As XElement = New XElement("bcodeClassIds")
        ' The bcodeClassIds element is always written. A Nothing list and an empty list both give
        ' an empty element, and Fill reads that back as an empty list.
        res.Add(el)
        If BcodeClassIds IsNot Nothing Then
            For i = 0 To BcodeClassIds.Count - 1
                el.Add(New XElement("id", Trim(Str(BcodeClassIds(i)))))
            Next
        End If

        Return res
    End Function

    ''' <summary>запись</summary>
    Public Shared Function fPut(ByVal F As PutGet, ByVal obj As ThemeRefObjects) As Boolean
        Dim i As Integer
        If F.PutIsObjectNothing(obj) Then Return True
        ' ThemeRef.fPut writes its own Nothing marker, so a Nothing TREF still keeps the stream
        ' aligned for ThemeRef.fGet.
        ThemeRef.fPut(F, obj.TREF)
        ' Ids are written only when PutListHeader returns True. fGet then reads the count from the
        ' header and that many integers after it.
        If F.PutListHeader(obj.BcodeClassIds) Then
            For i = 0 To obj.BcodeClassIds.Count - 1
                F.PutInt(obj.BcodeClassIds(i))
            Next
        End If
        Return False
    End Function

    ''' <summary>чтение</summary>
    Public Shared Function fGet(ByVal F As PutGet) As ThemeRefObjects
        Dim cnt As Integer
        If F.GetIsObjectNothing() Then Return Nothing
        Dim obj As New ThemeRefObjects
        ' TREF is read before the list header, matching the order fPut writes them.
        obj.TREF = ThemeRef.fGet(F)
        obj.BcodeClassIds = Nothing
        cnt = F.GetListHeader()
        ' A negative header count leaves the list Nothing, and 0 gives an empty list, so the
        ' Nothing-or-empty state survives a round trip.
        If cnt >= 0 Then
            obj.BcodeClassIds = New List(Of Integer)
            For i As Integer = 0 To cnt - 1
                obj.BcodeClassIds.Add(F.GetInt())
            Next i
        End If
        Return obj
    End Function
End Class   '*****

'================================================================================
'================================================================================

''' <summary>
''' Классы объектов моей ОТ, которые избраны/связаны с объектами ПрОМов
''' </summary>
Friend Class ThemeObjLink
    ''' <summary>
    ''' MyObjFilter holds class ids of this model that count as used without a linked model.
    ''' LinkedObjects holds the per-model id lists. The constructor creates both as empty lists.
    ''' </summary>
    Public MyObjFilter As List(Of Integer)  'Фильтр по классам моей ОТ
    Public LinkedObjects As List(Of ThemeRefObjects)    'Связанные объекты: Набор TREF - объекты Проблемно-ориентированных Моделей

    Public Sub New()
        MyObjFilter = New List(Of Integer)
        LinkedObjects = New List(Of ThemeRefObjects)
    End Sub

    ''' <summary>
    ''' Конструктор по узлу XML
    ''' </summary>
    ''' <param name="root"></param>
    ''' <param name="myModel">Модель-владелец (для вывода сообщения об ошибке)</param>
    Public Function Fill(ByVal root As XElement, ByVal myModel As ModelDef) As Boolean

        Dim itm As XElement = Nothing

        ' The myFilter element is optional. When it is present, its bcodeClassId children are
        ' added to MyObjFilter.
        itm = ModelDef.GetElByName(root, "myFilter")
        If itm IsNot Nothing Then
            myModel.ErrTxt = ModelDef.xmlReadIntList(itm, MyObjFilter, "bcodeClassId")
            If myModel.ErrTxt <> "" Then Return False
        End If

        ' The element names linkedObjects and linkedObject match what putXML writes, so XML
        ' written here can be read back by this method.
        If Not myModel.XmlReadObjectList(Of ThemeRefObjects)(root, LinkedObjects, _
                                                  "linkedObjects", "linkedObject", False) Then
            Return False
        End If

        Return True
    End Function

    Default Public ReadOnly Property ClassUsedInThemeObjLink(ByVal ClassId As Integer)
        Get
            'проверка по классам моей предметной области
            If MyObjFilter IsNot Nothing AndAlso MyObjFilter.Contains(ClassId) Then Return True

            'проверка по всем проблемно-ориентированным моделям
            If LinkedObjects IsNot Nothing Then
                ' Each linked object is checked through its default property. The first hit
                ' returns True, so a class found in MyObjFilter or in any linked list is reported
                ' as used.
                For Each ThemeRefObjects As ThemeRefObjects In LinkedObjects
                    ' Example: MyObjFilter {3} and one linked object with ids {7}. For ClassId 7,
                    ' the filter misses and this call returns True. For ClassId 5, both miss and
                    ' the property returns False.
                    If ThemeRefObjects(ClassId) Then Return True
                Next
            End If
            Return False
        End Get
    End Property

    Public ReadOnly Property IsEqual(ByVal cmp As ThemeObjLink) As Boolean
        Get
            'фильтр 
            If MyObjFilter.Count <> cmp.MyObjFilter.Count Then Return False
            ' The filter is compared by count and membership, so its order does not matter. Both
            ' MyObjFilter and LinkedObjects must be non-Nothing on both sides, which the
            ' constructor ensures but fGet does not when a stored count was negative.
            For Each lev As Integer In MyObjFilter
                If Not cmp.MyObjFilter.Contains(lev) Then Return False
            Next

            'линки 
            If LinkedObjects.Count <> cmp.LinkedObjects.Count Then Return False
            ' Linked objects are compared by position, so the same entries in a different order
            ' count as unequal.
            For i = 0 To LinkedObjects.Count - 1
                If Not LinkedObjects(i).IsEqual(cmp.LinkedObjects(i)) Then Return False
            Next

            Return True
        End Get
    End Property

    Public Function Clone() As ThemeObjLink
        Dim res As New ThemeObjLink
        ' The result comes from the constructor and always has non-Nothing lists. This instance's
        ' lists must be non-Nothing for the loops.
        For Each lev As Integer In MyObjFilter
            res.MyObjFilter.Add(lev)
        Next
        For Each o As ThemeRefObjects In LinkedObjects
            res.LinkedObjects.Add(o.Clone())
        Next
        Return res
    End Function

    Public Function putXML() As XElement
        Dim res As XElement = Nothing
        Dim i As Integer

        Dim root = <themeObjLink></themeObjLink>

        res = New XElement(root)

        'myFilter
        Dim el As XElement = New XElement("myFilter")
        res.Add(el)
        If Me.MyObjFilter IsNot Nothing Then
            For i = 0 To MyObjFilter.Count - 1
                ' Child names match what Fill reads: bcodeClassId inside myFilter. A Nothing
                ' filter is written as an empty myFilter element.
                el.Add(New XElement("bcodeClassId", Trim(Str(MyObjFilter(i)))))
            Next
        End If

        'LinkedObjects
        el = New XElement("linkedObjects")
        res.Add(el)
        If LinkedObjects IsNot Nothing Then
            For i = 0 To LinkedObjects.Count - 1
                el.Add(LinkedObjects(i).putXML())
            Next
        End If


        Return res
    End Function

    ''' <summary>запись</summary>
    Public Shared Function fPut(ByVal F As PutGet, ByVal obj As ThemeObjLink) As Boolean
        Dim i As Integer
        If F.PutIsObjectNothing(obj) Then Return True
        ' The filter is written before the linked objects, and fGet reads them in the same order.
        ' Each linked object goes through ThemeRefObjects.fPut with its own Nothing marker.
        If F.PutListHeader(obj.MyObjFilter) Then
            For i = 0 To obj.MyObjFilter.Count - 1
                F.PutInt(obj.MyObjFilter(i))
            Next
        End If
        If F.PutListHeader(obj.LinkedObjects) Then
            For i = 0 To obj.LinkedObjects.Count - 1
                ThemeRefObjects.fPut(F, obj.LinkedObjects(i))
            Next
        End If
        Return False
    End Function

    ''' <summary>чтение</summary>
    Public Shared Function fGet(ByVal F As PutGet) As ThemeObjLink
        Dim cnt As Integer
        If F.GetIsObjectNothing() Then Return Nothing
        Dim obj As New ThemeObjLink
        ' Each list starts as Nothing and is created only when its header count is 0 or more. So a
        ' read instance can carry Nothing lists, unlike one made by the constructor.
        obj.MyObjFilter = Nothing
        cnt = F.GetListHeader()
        If cnt >= 0 Then
            obj.MyObjFilter = New List(Of Integer)()
            For i As Integer = 0 To cnt - 1
                obj.MyObjFilter.Add(F.GetInt())
            Next i
        End If

        obj.LinkedObjects = Nothing
        cnt = F.GetListHeader()
        If cnt >= 0 Then
            obj.LinkedObjects = New List(Of ThemeRefObjects)
            For i As Integer = 0 To cnt - 1
                obj.LinkedObjects.Add(ThemeRefObjects.fGet(F))
            Next i
        End If
        Return obj
    End Function

End Class   '*****

'================================================================================
'================================================================================

''' <summary>
''' Классы объектов моей ОТ, которые избраны в отчет (положены во временную табл), включая по проблемно-орентированным моделям
''' </summary>
Friend Class ThemeAllObjLinks

    ''' <summary>
    ''' One ThemeObjLink per selection group. All the checks below loop over this list.
    ''' </summary>
    Public ObjLinks As List(Of ThemeObjLink)

    Public Sub New()
        ObjLinks = New List(Of ThemeObjLink)
    End Sub

    ''' <summary>
    ''' A class counts as used if any ThemeObjLink reports it, either through its own filter or
    ''' through any linked object. A Nothing list means nothing is used.
    ''' </summary>
    Default Public ReadOnly Property ClassUsedInThemeObjLink(ByVal ClassId As Integer)
        Get
            If ObjLinks IsNot Nothing Then
                For Each objlink As ThemeObjLink In ObjLinks
                    If objlink(ClassId) Then Return True
                Next
            End If
            Return False
        End Get
    End Property

    Public ReadOnly Property IsEqual(ByVal cmp As ThemeAllObjLinks) As Boolean
        Get
            'линки 
            If ObjLinks.Count <> cmp.ObjLinks.Count Then Return False
            ' Entries are compared by position through ThemeObjLink.IsEqual, so both ObjLinks
            ' lists must be non-Nothing.
            For i = 0 To ObjLinks.Count - 1
                If Not ObjLinks(i).IsEqual(cmp.ObjLinks(i)) Then Return False
            Next
            Return True
        End Get
    End Property

    Public Function Clone() As ThemeAllObjLinks
        Dim res As New ThemeAllObjLinks
        For Each objlink As ThemeObjLink In ObjLinks
            res.ObjLinks.Add(objlink.Clone())
        Next
        Return res
    End Function

    Public Sub DeleteNullRefs()
        If ObjLinks Is Nothing Then Return
        If ObjLinks.Count = 0 Then Return

        ' The loop runs backwards so that RemoveAt does not shift entries not yet visited. An
        ' entry whose LinkedObjects is Nothing or empty is dropped even when its MyObjFilter is
        ' not empty.
        For i = ObjLinks.Count - 1 To 0 Step -1
            If ObjLinks(i).LinkedObjects Is Nothing OrElse ObjLinks(i).LinkedObjects.Count = 0 Then ObjLinks.RemoveAt(i)
        Next
    End Sub

    Public Sub DeleteRefs(ByVal delThemes As List(Of ThemeRef))
        If delThemes Is Nothing Then Return
        If delThemes.Count = 0 Then Return

        If ObjLinks Is Nothing Then Return
        If ObjLinks.Count = 0 Then Return

        ' For each ThemeObjLink, linked objects whose TREF matches any entry of delThemes are
        ' removed. Example: links with TREFs A and B and delThemes [A] leave only B. With [A, B],
        ' nothing is left and the entry itself is removed.
        For i = ObjLinks.Count - 1 To 0 Step -1
            Dim objlink = ObjLinks(i)
            If objlink.LinkedObjects IsNot Nothing Then
                For j = objlink.LinkedObjects.Count - 1 To 0 Step -1
                    Dim reftheme = objlink.LinkedObjects(j)
                    Dim del As Boolean = False
                    For Each delThem In delThemes
                        ' Matching compares the same three fields as ThemeRef.IsEqual. A linked
                        ' object with a Nothing TREF never matches and is kept.
                        If reftheme.TREF IsNot Nothing AndAlso reftheme.TREF.FlagTopo = delThem.FlagTopo AndAlso _
                            reftheme.TREF.PackageDefID = delThem.PackageDefID AndAlso _
                                reftheme.TREF.ThemeDefID = delThem.ThemeDefID Then
                            del = True
                            Exit For
                        End If
                    Next delThem
                    If del Then objlink.LinkedObjects.RemoveAt(j)
                Next j
                ' This runs whenever LinkedObjects is non-Nothing, so an entry that was already
                ' empty before the call is removed too. Entries with Nothing LinkedObjects are
                ' left alone.
                If objlink.LinkedObjects.Count = 0 Then ObjLinks.RemoveAt(i)
            End If
        Next i
    End Sub

    ''' <summary>запись</summary>
    Public Shared Function fPut(ByVal F As PutGet, ByVal obj As ThemeAllObjLinks) As Boolean
        Dim i As Integer
        If F.PutIsObjectNothing(obj) Then Return True
        ' The ObjLinks list is written with a header, then each entry through ThemeObjLink.fPut in
        ' list order, which is the order fGet reads them.
        If F.PutListHeader(obj.ObjLinks) Then
            For i = 0 To obj.ObjLinks.Count - 1
                ThemeObjLink.fPut(F, obj.ObjLinks(i))
            Next
        End If
        Return False
    End Function

    ''' <summary>чтение</summary>
    Public Shared Function fGet(ByVal F As PutGet) As ThemeAllObjLinks
        Dim cnt As Integer
        If F.GetIsObjectNothing() Then Return Nothing
        Dim obj As New ThemeAllObjLinks
        obj.ObjLinks = Nothing
        ' A negative count leaves ObjLinks Nothing. ClassUsedInThemeObjLink allows for that, but
        ' IsEqual and Clone need a list.
        cnt = F.GetListHeader()
        If cnt >= 0 Then
            obj.ObjLinks = New List(Of ThemeObjLink)
            For i As Integer = 0 To cnt - 1
                obj.ObjLinks.Add(ThemeObjLink.fGet(F))
            Next i
        End If
        Return obj
    End Function

End Class   '*****
