''' <summary>
''' Describes one code entry: a numeric Bcode, its geometry type, the id of its class and the groups
''' it belongs to. Group membership is derived when reading XML, by matching the class id against
''' each group's ClassIds. In the binary stream it is kept as positions in a shared group list, so
''' the writer and the reader must receive the same list in the same order. CompareBcode supplies
''' the Bcode ordering used for sorting, and the two helpers map geometry types to and from the
''' names used in XML.
''' </summary>
Class EBZel
    Enum GeometryType
        None = -1
        Point = 0
        Line = 1
        Area = 2
    End Enum

    Public Bcode As Integer
    Public GeomType As GeometryType
    Public BcodeClassId As Integer
    Public BcodeGroups As List(Of BcodeGroup)

    Sub New()
        Bcode = 0
        GeomType = GeometryType.None
        BcodeClassId = 0
        BcodeGroups = New List(Of BcodeGroup)
    End Sub

    ''' <summary>
    ''' Nothing for an Integer parameter is 0, so an omitted class id becomes 0. The given groups
    ''' are added to the fresh list made by Me.New, so later changes to the caller's list do not
    ''' reach this object.
    ''' </summary>
    Sub New(_Bcode As Integer, Optional _GeomType As GeometryType = GeometryType.None, Optional _BcodeClassId As Integer = Nothing, Optional _BcodeGroups As List(Of BcodeGroup) = Nothing)
        Me.New()
        Bcode = _Bcode
        GeomType = _GeomType
        BcodeClassId = _BcodeClassId
        If _BcodeGroups IsNot Nothing Then
            For i = 0 To _BcodeGroups.Count - 1
                BcodeGroups.Add(_BcodeGroups(i))
            Next
        End If
    End Sub

    ''' <summary>
    ''' On a bad field this sets ErrTxt and stops. Otherwise groups are gathered from the supplied
    ''' list: with classId 5, a group whose ClassIds is {3,5} is added and one with {3} is not.
    ''' </summary>
    Sub New(root As Xml.Linq.XElement, myModel As ModelDef, Groups As List(Of BcodeGroup))
        myModel.ErrTxt = ModelDef.xmlReadInt(Bcode, root, "bcode")
        If myModel.ErrTxt <> "" Then Exit Sub
        Dim badVal As Boolean = False
        GeomType = String2GeometryType(ModelDef.xmlReadString(root, "geomType"), badVal)
        If badVal Then
            myModel.ErrTxt = "geomType - недопустимое значение"
            Exit Sub
        End If
        myModel.ErrTxt = ModelDef.xmlReadInt(BcodeClassId, root, "classId")
        If myModel.ErrTxt <> "" Then Exit Sub
        BcodeGroups = New List(Of BcodeGroup)
        For Each gr In Groups
            If gr.ClassIds.Contains(BcodeClassId) Then BcodeGroups.Add(gr)
        Next
    End Sub

    Public Shared Function CompareBcode(x As EBZel, y As EBZel) As Integer
        ' Maps the difference to its sign: Bcode 10 against 7 gives 3 and returns 1.
        Dim i As Integer = x.Bcode - y.Bcode
        If i = 0 Then Return 0
        If i > 0 Then Return 1
        Return -1
    End Function

    ''' <summary>
    ''' A Nothing id list means no filter and gives True, while an empty list gives False. With
    ''' groups of Id 2 and 4 and the list {4}, the second group matches and the result is True.
    ''' </summary>
    Public Function IsInGroupIdList(BcodeGroupIds As List(Of Integer)) As Boolean
        If BcodeGroupIds Is Nothing Then
            Return True
        End If
        For Each gr In BcodeGroups
            If BcodeGroupIds.Contains(gr.Id) Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Function putXML() As Xml.Linq.XElement
        Dim xn As Xml.Linq.XName
        Dim root As Xml.Linq.XElement
        Dim el As Xml.Linq.XElement
        Dim ns As Xml.Linq.XNamespace = ""

        xn = ns.GetName("bcodeDef")
        Dim xnBcode = ns.GetName("bcode")
        Dim xnGeometry = ns.GetName("geomType")
        Dim xnClass = ns.GetName("classId")
        root = New XElement(xn)
        root.Add(New XElement(xnBcode, "0"))
        root.Add(New XElement(xnGeometry, "None"))
        root.Add(New XElement(xnClass, "0"))

        ' The template is copied and its values replaced, so each child appears once and in a
        ' fixed order.
        el = New XElement(root)
        el.Elements("bcode").Value = Trim(Str(Me.Bcode))
        el.Elements("geomType").Value = EBZel.GeometryType2String(Me.GeomType)
        el.Elements("classId").Value = Trim(Str(Me.BcodeClassId))

        Return el
    End Function

    '-------------------------------------------------BOT

#Region "BOTBCODEINF"
    ''' <summary>
    ''' Returns True when the object is Nothing, writing no fields for it. Each group is written as
    ''' its index in GroupsList, and List.IndexOf gives -1 for a group not in that list.
    ''' </summary>
    Public Shared Function fPut(ByVal F As PutGet, ByVal obj As EBZel, GroupsList As List(Of BcodeGroup)) As Boolean
        If F.PutIsObjectNothing(obj) Then Return True
        F.PutInt(obj.Bcode)
        F.PutInt(obj.GeomType)
        F.PutInt(obj.BcodeClassId)
        If F.PutListHeader(obj.BcodeGroups) Then
            For irec = 0 To obj.BcodeGroups.Count - 1
                Dim _gr As BcodeGroup
                _gr = obj.BcodeGroups(irec)
                Dim Ind As Integer
                Ind = GroupsList.IndexOf(_gr)
                F.PutInt(Ind)
            Next
        End If
        Return False
    End Function

    Public Shared Function fGet(ByVal F As PutGet, GroupsList As List(Of BcodeGroup)) As EBZel
        If F.GetIsObjectNothing() Then Return Nothing
        Dim obj As New EBZel
        obj.Bcode = F.GetInt()
        obj.GeomType = F.GetInt()
        obj.BcodeClassId = F.GetInt()
        obj.BcodeGroups = Nothing
        Dim num As Integer
        num = F.GetListHeader()
        ' A negative header leaves BcodeGroups as Nothing rather than an empty list.
        If num >= 0 Then
            obj.BcodeGroups = New List(Of BcodeGroup)
            Dim _gr As BcodeGroup
            For irec = 0 To num - 1
                Dim Ind As Integer
                Ind = F.GetInt()
                ' A group written as -1 was not in the list and is not read back.
                If Ind < 0 Then Continue For
                _gr = GroupsList(Ind)
                obj.BcodeGroups.Add(_gr)
            Next
        End If
        Return obj
    End Function
#End Region
    '-----------------------------------------------EOT


    Public Shared Function GeometryType2String(GeomType As GeometryType) As String
        Dim res As String
        Select Case GeomType
            Case GeometryType.Area
                res = "Area"
            Case GeometryType.Line
                res = "Line"
            Case GeometryType.Point
                res = "Point"
            Case Else
                res = "None"
        End Select
        Return res
    End Function

    Public Shared Function String2GeometryType(val As String, ByRef FlagError As Boolean) As GeometryType
        Dim res As GeometryType
        FlagError = False
        Dim s = Trim(val)
        ' Matching is case-sensitive after trimming: " Line " gives Line, while "line" sets
        ' FlagError and returns None.
        Select Case s
            Case "Area"
                res = EBZel.GeometryType.Area
            Case "Line"
                res = EBZel.GeometryType.Line
            Case "Point"
                res = EBZel.GeometryType.Point
            Case "None"
                res = EBZel.GeometryType.None
            Case Else
                FlagError = True
                res = EBZel.GeometryType.None
        End Select
        Return res
    End Function

End Class
