''' <summary>
''' Holds a class record (a numeric id, a geometry type and a comment) and moves it between XML,
''' read by the constructor and written by putXML, and a binary stream, through the paired shared
''' fPut and fGet. XML failures are reported through the model's ErrTxt rather than raised. fPut and
''' fGet must handle the fields in the same order.
''' </summary>
Class BcodeClass
    Public ID As Integer = 0
    Friend ClassGeomType As EBZel.GeometryType = EBZel.GeometryType.None
    Public Comment As String = ""

    Sub New()

    End Sub

    Sub New(_ID As Integer, _ClassGeomType As EBZel.GeometryType, _Comment As String)
        ID = _ID
        ClassGeomType = _ClassGeomType
        Comment = _Comment
    End Sub

    ''' <summary>
    ''' Stops at the first bad field with ErrTxt set, leaving later fields at their defaults, so
    ''' callers must check ErrTxt before using the object.
    ''' </summary>
    Sub New(ByVal root As Xml.Linq.XElement, myModel As MapInspector2.ModelDef)
        MyClass.New()
        myModel.ErrTxt = ModelDef.xmlReadInt(ID, root, "id")
        If myModel.ErrTxt <> "" Then Exit Sub
        Dim badVal As Boolean = False
        ClassGeomType = EBZel.String2GeometryType(ModelDef.xmlReadString(root, "geomType"), badVal)
        If badVal Then
            myModel.ErrTxt = "Ошибка в задании геометрического типа элемента bCodeClass"
            Exit Sub
        End If
        Comment = ModelDef.xmlReadString(root, "comment")
    End Sub

    Public Function putXML() As Xml.Linq.XElement
        Dim xn As Xml.Linq.XName
        Dim root As Xml.Linq.XElement
        Dim el As Xml.Linq.XElement
        Dim ns As Xml.Linq.XNamespace = ""

        xn = ns.GetName("bcodeClass")
        Dim xnId = ns.GetName("id")
        Dim xnGeometry = ns.GetName("geomType")
        Dim xnComment = ns.GetName("comment")
        root = New XElement(xn)
        root.Add(New XElement(xnId, "0"))
        root.Add(New XElement(xnGeometry, "none"))
        root.Add(New XElement(xnComment, "Comment"))

        el = New XElement(root)
        ' Str puts a leading space before non-negative numbers, so Str(42) gives " 42" and Trim
        ' leaves "42".
        el.Elements("id").Value = Trim(Str(Me.ID))
        el.Elements("geomType").Value = EBZel.GeometryType2String(Me.ClassGeomType)
        el.Elements("comment").Value = Trim(Me.Comment)

        Return el
    End Function

    Public Shared Function fPut(ByVal F As PutGet, ByVal obj As BcodeClass) As Boolean
        If F.PutIsObjectNothing(obj) Then Return True
        F.PutInt(obj.ID)
        ' The geometry travels as its enum integer, so Line is written as 1 and fGet converts it
        ' back.
        F.PutInt(obj.ClassGeomType)
        F.PutStr(obj.Comment)
        Return False
    End Function

    Public Shared Function fGet(ByVal F As PutGet) As BcodeClass
        If F.GetIsObjectNothing() Then Return Nothing
        Dim obj As New BcodeClass(0, EBZel.GeometryType.None, "")
        obj.ID = F.GetInt()
        obj.ClassGeomType = F.GetInt()
        obj.Comment = F.GetStr()
        Return obj
    End Function
End Class
