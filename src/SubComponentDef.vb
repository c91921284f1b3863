''' <summary>
''' Holds one subcomponent folder definition of a component and moves it between XML, a binary
''' PutGet stream and in-memory copies. Fill reads the fields from an XML element and reports the
''' first failure through myModel.ErrTxt, while putXML writes the same elements back. fPut and fGet
''' store the fields in one fixed sequence, so each must read exactly what the other writes. The
''' usage queries and testErr check this definition against its packages and against sibling
''' subcomponents of the owning component. The units field only matters when FlagGeoReferenced is
''' False: the XML, the equality check and the reader all follow this rule.
''' </summary>
Class SubComponentDef
    Public ID As Integer = 0
    Public Comment As String = ""
    Public Scale As Integer = 0
    Public MandatoryFlag As Boolean = False
    Public VrezFlag As Boolean = False
    Public BaseName As String = ""
    Public NameTmpl As New NameTemplate(NameTemplate.PrefixType.None, NameTemplate.MultiPostfixType.None)
    Public FlagGeoReferenced As Boolean = True
    Public DataUnits As DataUnitsType = DataUnitsType.mm
    Public PackagesSrc As PackagesSrcType = PackagesSrcType.Base
    ''' <summary>
    ''' Nothing means no package list. The usage queries then answer False, putXML writes no
    ''' packages element and fGet leaves it Nothing when the stored header is negative.
    ''' </summary>
    Public PackageDefs As List(Of PackageDef) = Nothing
    ''' <summary>
    ''' Returns False as soon as a read fails; myModel.ErrTxt then holds the message and any fields
    ''' already read keep their new values.
    ''' </summary>
    Public Function Fill(root As XElement, myModel As ModelDef) As Boolean
        Dim xNameTemplate As XElement = Nothing
        Dim ParseError As Boolean = False
        ' Each xmlRead helper returns an error text, and an empty string means success, so every
        ' read is followed by the same check.
        myModel.ErrTxt = ModelDef.xmlReadInt(ID, root, "id")
        If myModel.ErrTxt <> "" Then Return False
        Comment = ModelDef.xmlReadString(root, "comment")
        myModel.ErrTxt = ModelDef.xmlReadInt(Scale, root, "scale")
        If myModel.ErrTxt <> "" Then Return False
        myModel.ErrTxt = ModelDef.xmlReadBool(MandatoryFlag, root, "mandatoryFlag")
        If myModel.ErrTxt <> "" Then Return False
        myModel.ErrTxt = ModelDef.xmlReadBool(VrezFlag, root, "vrezFlag")
        If myModel.ErrTxt <> "" Then Return False
        myModel.ErrTxt = ModelDef.xmlReadBool(FlagGeoReferenced, root, "geoReferencedFlag")
        If myModel.ErrTxt <> "" Then Return False
        Dim s As String = ModelDef.xmlReadString(root, "packagesSrc")
        ' A missing or empty packagesSrc element gives None rather than the field default Base.
        If s = "" Then
            PackagesSrc = PackagesSrcType.None
        Else
            PackagesSrc = String2PackagesSrcType(s, ParseError)
            If ParseError Then
                myModel.ErrTxt = "Ошибка в значении параметра packagesSrc"
                Return False
            End If
        End If
        BaseName = ModelDef.xmlReadString(root, "baseName")
        xNameTemplate = ModelDef.GetElByName(root, "nameTemplate")
        ' Without a nameTemplate element the default template with no prefix and no postfix is
        ' kept; the NameTemplate constructor reports its own failures through myModel.ErrTxt.
        If xNameTemplate IsNot Nothing Then
            NameTmpl = New NameTemplate(xNameTemplate, myModel)
            If myModel.ErrTxt <> "" Then Return False
        End If
        ' Units are read only for folders that are not georeferenced; otherwise DataUnits keeps
        ' its current value, mm on a new object.
        If FlagGeoReferenced = False Then
            DataUnits = String2DataUnitsType(ModelDef.xmlReadString(root, "units"), ParseError)
            If ParseError Then
                myModel.ErrTxt = "Ошибка в значении параметра units"
                Return False
            End If
        End If
        If myModel.XmlReadObjectList(root, PackageDefs, "packages", "package", False) = False Then Return False
        Return True
    End Function
    ''' <summary>
    ''' True when any package in PackageDefs reports the class as used, and False when the list is
    ''' Nothing or empty.
    ''' </summary>
    Default Public ReadOnly Property ClassUsedInThemeObjLink(ClassId As Integer) As Object
        Get
            If PackageDefs IsNot Nothing Then
                For Each pack As PackageDef In PackageDefs
                    If pack.ClassUsedInThemeObjLink(ClassId) Then Return True
                Next
            End If
            Return False
        End Get
    End Property
    Public ReadOnly Property GroupUsed(GroupId As Integer) As Boolean
        Get
            If PackageDefs IsNot Nothing Then
                For Each pack As PackageDef In PackageDefs
                    If pack.GroupUsed(GroupId) Then Return True
                Next
            End If
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Compares the descriptive fields in turn and leaves out ID and PackageDefs. NameTmpl is
    ''' compared through its default property.
    ''' </summary>
    Public ReadOnly Property isEqual(subComp As SubComponentDef) As Boolean
        Get
            If Comment = subComp.Comment Then
                If Scale = subComp.Scale Then
                    If MandatoryFlag = subComp.MandatoryFlag Then
                        If VrezFlag = subComp.VrezFlag Then
                            If BaseName = subComp.BaseName Then
                                If NameTmpl(subComp.NameTmpl) Then
                                    If FlagGeoReferenced = subComp.FlagGeoReferenced Then
                                        If PackagesSrc = subComp.PackagesSrc Then
                                            ' A georeferenced pair is equal here whatever their
                                            ' units, because units are not saved for such folders.
                                            If FlagGeoReferenced Then Return True
                                            If DataUnits = subComp.DataUnits Then Return True
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Returns an empty string when valid, otherwise the first problem found. A blank comment is
    ''' rejected, and the comment and base name must be unique among srcComp.SubComponents.
    ''' </summary>
    Public ReadOnly Property testErr(srcComp As ComponentDef, Optional srcSubComp As SubComponentDef = Nothing) As String
        Get
            Dim TrimComment As String = Trim(Comment)
            If TrimComment = "" Then Return "Не задано текстовое описание папки компоненты"
            For Each subComp As SubComponentDef In srcComp.SubComponents
                ' srcSubComp is skipped by reference, so an entry can be checked against the list
                ' that already contains it.
                If srcSubComp IsNot Nothing AndAlso subComp Is srcSubComp Then Continue For
                If TrimComment = Trim(subComp.Comment) Then Return "Задано повторяющееся текстовое описание папки в компоненте"
                ' Base names are compared trimmed and case-insensitively, so " plan" and "PLAN"
                ' both become "PLAN" and clash. If both are blank, the message says that only one
                ' head folder is allowed.
                If Trim(BaseName).ToUpper = Trim(subComp.BaseName).ToUpper Then
                    If Trim(BaseName) = "" Then Return "В компонете не может быть задано более одного описания головной папки"
                    Return "Задано повторяющееся базовое имя папки в компоненте"
                End If
            Next
            Return ""
        End Get
    End Property
    ''' <summary>
    ''' Comment and BaseName come back trimmed, so a clone can differ from the source under isEqual
    ''' when the source had surrounding spaces.
    ''' </summary>
    Public Function Clone() As SubComponentDef
        Dim Res As New SubComponentDef
        Res.ID = ID
        Res.Comment = Trim(Comment)
        Res.Scale = Scale
        Res.MandatoryFlag = MandatoryFlag
        Res.VrezFlag = VrezFlag
        Res.BaseName = Trim(BaseName)
        Res.NameTmpl = NameTmpl.Clone
        Res.FlagGeoReferenced = FlagGeoReferenced
        Res.DataUnits = DataUnits
        Res.PackagesSrc = PackagesSrc
        ' Only the reference is copied: the clone and the source share the same package list
        ' object.
        Res.PackageDefs = PackageDefs
        Return Res
    End Function
    Public Shared Function DataUnitsType2String(val As DataUnitsType) As String
        Select Case val
            Case DataUnitsType.inch : Return "inch"
            Case DataUnitsType.km : Return "km"
            Case DataUnitsType.mm : Return "mm"
            Case DataUnitsType.sm : Return "sm"
        End Select
        Return "ERROR"
    End Function
    ''' <summary>
    ''' Matching is exact after trimming, so "MM" is rejected. On failure FlagError is set and m is
    ''' returned.
    ''' </summary>
    Public Shared Function String2DataUnitsType(val As String, ByRef FlagError As Boolean) As DataUnitsType
        FlagError = False
        Select Case Trim(val)
            Case "inch" : Return DataUnitsType.inch
            Case "km" : Return DataUnitsType.km
            Case "mm" : Return DataUnitsType.mm
            Case "sm" : Return DataUnitsType.sm
        End Select
        FlagError = True
        Return DataUnitsType.m
    End Function

    Public Shared Function PackagesSrcType2String(val As PackagesSrcType) As String
        Select Case val
            Case PackagesSrcType.None : Return "None"
            Case PackagesSrcType.Base : Return "Base"
            Case PackagesSrcType.BasePlus : Return "BasePlus"
            Case PackagesSrcType.OnlyOwn : Return "OnlyOwn"
        End Select
        Return "Error"
    End Function
    ''' <summary>
    ''' Same contract as String2DataUnitsType: an unknown text sets FlagError and gives None.
    ''' </summary>
    Public Shared Function String2PackagesSrcType(val As String, ByRef FlagError As Boolean) As PackagesSrcType
        FlagError = False
        Select Case Trim(val)
            Case "None" : Return PackagesSrcType.None
            Case "Base" : Return PackagesSrcType.Base
            Case "BasePlus" : Return PackagesSrcType.BasePlus
            Case "OnlyOwn" : Return PackagesSrcType.OnlyOwn
        End Select
        FlagError = True
        Return PackagesSrcType.None
    End Function

    'Возвращает xml-представление структуры
    Public Function putXML() As XElement
        Dim ns As XNamespace = ""
        Dim SubComponent As XName = ns + "subComponent"
        Dim xID As XName = ns + "id"
        Dim xComment As XName = ns + "comment"
        Dim xScale As XName = ns + "scale"
        Dim xMandatoryFlag As XName = ns + "mandatoryFlag"
        Dim xVrezFlag As XName = ns + "vrezFlag"
        Dim xGeoReferencedFlag As XName = ns + "geoReferencedFlag"
        Dim xBaseName As XName = ns + "baseName"
        Dim xPackagesSrc As XName = ns + "packagesSrc"

        Dim r As XElement
        Dim v As XElement = Nothing
        ' Builds a skeleton with placeholder values so that every element exists in a fixed order.
        ' The lines below then overwrite the values through the XML axis properties.
        Dim Root As XElement = New XElement(SubComponent,
                             New XElement(xID, "0"),
                             New XElement(xComment, "Comment"),
                             New XElement(xScale, "0"),
                             New XElement(xMandatoryFlag, "false"),
                             New XElement(xVrezFlag, "false"),
                             New XElement(xGeoReferencedFlag, "false"),
                             New XElement(xBaseName, "Base"),
                             New XElement(xPackagesSrc, "None")
                         )
        r = Root
        ' Str puts a leading space before non-negative numbers, for example Str(5) gives " 5", so
        ' Trim is needed to get "5".
        r.<id>.Value = Trim(Str(ID))
        r.<comment>.Value = Trim(Comment)
        r.<scale>.Value = Trim(Str(Scale))
        r.<mandatoryFlag>.Value = ComponentDef.boolean2XML(MandatoryFlag)
        r.<vrezFlag>.Value = ComponentDef.boolean2XML(VrezFlag)
        r.<geoReferencedFlag>.Value = ComponentDef.boolean2XML(FlagGeoReferenced)
        r.<packagesSrc>.Value = PackagesSrcType2String(PackagesSrc)
        r.<baseName>.Value = Trim(BaseName)
        ' nameTemplate, units and packages are appended after the fixed elements, in that order.
        If NameTmpl IsNot Nothing Then Root.Add(NameTmpl.putXML)
        If FlagGeoReferenced = False Then
            Root.Add(New XElement(XName.Get("units"), DataUnitsType2String(DataUnits)))
        End If
        If PackageDefs IsNot Nothing Then
            v = New XElement(XName.Get("packages"))
            Root.Add(v)
            For i As Integer = 0 To PackageDefs.Count - 1
                v.Add(PackageDefs.Item(i).putXML)
            Next
        End If
        Return r
    End Function
    Public Enum DataUnitsType
        mm
        sm
        m
        km
        inch
    End Enum
    Public Enum PackagesSrcType
        None
        Base
        BasePlus
        OnlyOwn
    End Enum
    ''' <summary>
    ''' Writes the fields in the order that fGet reads them. A Nothing object is recorded by
    ''' PutIsObjectNothing, and nothing else is written for it.
    ''' </summary>
    Public Shared Function fPut(F As PutGet, obj As SubComponentDef) As Boolean
        If F.PutIsObjectNothing(obj) Then Return True
        F.PutInt(obj.ID)
        F.PutStr(obj.Comment)
        F.PutInt(obj.Scale)
        F.PutBol(obj.MandatoryFlag)
        F.PutBol(obj.VrezFlag)
        F.PutStr(obj.BaseName)
        NameTemplate.fPut(F, obj.NameTmpl)
        F.PutBol(obj.FlagGeoReferenced)
        ' The enum is stored by its ordinal, so reordering DataUnitsType changes the meaning of
        ' saved data.
        F.PutInt(obj.DataUnits)
        ' The package loop runs only when PutListHeader returns True; the header lets fGet tell an
        ' absent list from an empty one.
        If F.PutListHeader(obj.PackageDefs) Then
            For i As Integer = 0 To obj.PackageDefs.Count - 1
                PackageDef.fPut(F, obj.PackageDefs.Item(i))
            Next
        End If
        Return False
    End Function
    ''' <summary>
    ''' Each Get call must match the corresponding Put in fPut. PackagesSrc is not read here and
    ''' keeps its default Base.
    ''' </summary>
    Public Shared Function fGet(F As PutGet) As SubComponentDef
        If F.GetIsObjectNothing Then Return Nothing
        Dim Res As New SubComponentDef
        Res.ID = F.GetInt
        Res.Comment = F.GetStr
        Res.Scale = F.GetInt
        Res.MandatoryFlag = F.GetBol
        Res.VrezFlag = F.GetBol
        Res.BaseName = F.GetStr
        Res.NameTmpl = NameTemplate.fGet(F)
        Res.FlagGeoReferenced = F.GetBol
        ' The stored integer is converted back to the enum by its ordinal.
        Res.DataUnits = F.GetInt
        Res.PackageDefs = Nothing
        Dim n As Integer = F.GetListHeader
        ' A header of 0 gives an empty list, while a negative header leaves PackageDefs as
        ' Nothing.
        If n >= 0 Then
            Res.PackageDefs = New List(Of PackageDef)
            For i As Integer = 0 To n - 1
                Res.PackageDefs.Add(PackageDef.fGet(F))
            Next
        End If
        Return Res
    End Function

End Class
