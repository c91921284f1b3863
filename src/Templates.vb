' Defines name templates that build a full name from a base name, an optional leading prefix and
' an ordered list of elements (literal text, a number, a scale, a component name), and that parse
' such a name back into its parts. It also defines a restriction that holds a list of group ids. A
' template can be written as a compact string (FromString and ToStringN are inverses), as XML
' (putXML, read back by the XElement constructors and TmpltEl.getXML), or to a PutGet stream
' (fPut/fGet). XML reading reports errors by setting myModel.ErrTxt rather than throwing, and
' callers check that text after each element.
Imports System.Xml.Linq

''' <summary>
''' Для различных шаблонов кодировки
''' </summary>
Friend Class ModelLcodeRestriction
    ''' <summary>
    ''' Nothing and an empty list are different states: isEqual treats Nothing as equal only to
    ''' Nothing, and fGet produces Nothing when the stream header is negative.
    ''' </summary>
    Public BcodeGroupIds As List(Of Integer)

    ''' <summary>
    ''' With no argument the list stays Nothing, which is what Clone and fGet start from before
    ''' deciding whether to allocate.
    ''' </summary>
    Public Sub New(Optional _BcodeGroupIds As List(Of Integer) = Nothing)
        BcodeGroupIds = _BcodeGroupIds
    End Sub

    Public Sub New(ByVal root As XElement, ByVal myModel As ModelDef)
        BcodeGroupIds = New List(Of Integer)
        ' Every bcodeGroupId child is appended to the new list, and the reader's return value
        ' replaces myModel.ErrTxt, so callers test that text to detect a bad value.
        myModel.ErrTxt = ModelDef.xmlReadIntList(root, BcodeGroupIds, "bcodeGroupId")
    End Sub

    ''' <summary>
    ''' Deep copy: a Nothing list stays Nothing, and otherwise the ids go into a new list so the
    ''' clone does not share the source list.
    ''' </summary>
    Public Function Clone() As ModelLcodeRestriction
        Dim RRes As New ModelLcodeRestriction()
        If Not BcodeGroupIds Is Nothing Then
            RRes.BcodeGroupIds = New List(Of Integer)
            For Each el As Integer In BcodeGroupIds
                RRes.BcodeGroupIds.Add(el)
            Next
        End If

        Return RRes
    End Function

    ''' <summary>
    ''' Comparison ignores order and uses the count plus Contains, so {1,1,2} and {1,2,2} compare
    ''' equal. restriction itself must not be Nothing, because its field is read directly.
    ''' </summary>
    Public Function isEqual(ByVal restriction As ModelLcodeRestriction) As Boolean
        If BcodeGroupIds Is Nothing Then
            If Not restriction.BcodeGroupIds Is Nothing Then
                Return False
            End If
        Else
            If restriction.BcodeGroupIds Is Nothing Then
                Return False
            End If

            If Not BcodeGroupIds.Count = restriction.BcodeGroupIds.Count Then
                Return False
            End If

            For Each el_int As Integer In BcodeGroupIds
                If Not restriction.BcodeGroupIds.Contains(el_int) Then
                    Return False
                End If
            Next
        End If
        Return True
    End Function

    ''' <summary>
    ''' Writes an lcodeRestriction element with one bcodeGroupId child per id. No children are
    ''' written when the list is Nothing or empty, so both cases read back as an empty list through
    ''' the XML constructor.
    ''' </summary>
    Public Function putXML() As XElement
        Dim ii As Integer
        Dim ns As XNamespace = ""
        Dim RootElement As XElement, Res As XElement

        RootElement = New XElement(ns.GetName("lcodeRestriction"))
        RootElement.Add("")

        Res = New XElement(RootElement)
        If Not BcodeGroupIds Is Nothing Then
            For ii = 0 To BcodeGroupIds.Count - 1
                ' Str gives non-negative numbers a leading space, and Trim removes it, so 7 is
                ' written as "7".
                Res.Add(New XElement(ns.GetName("bcodeGroupId"), Trim(Str(BcodeGroupIds.Item(ii)))))
            Next
        End If

        Return Res
    End Function

    ''' <summary>
    ''' Writes a type tag first, then the list header. When PutListHeader returns False, no items
    ''' follow the header.
    ''' </summary>
    Public Shared Sub fPut(ByVal F As PutGet, ByVal obj As ModelLcodeRestriction)
        Dim I As Integer
        F.PutInt(ModelAddCondition.ModelConditionParameterType.ModelLcodeRestrictionClass)
        If Not F.PutListHeader(obj.BcodeGroupIds) Then Return
        For I = 0 To obj.BcodeGroupIds.Count - 1
            F.PutInt(obj.BcodeGroupIds.Item(I))
        Next
    End Sub

    ''' <summary>
    ''' Reading starts at the list header, so the type tag written by fPut must already have been
    ''' read by the caller that chose this class.
    ''' </summary>
    Public Shared Function fGet(ByVal F As PutGet) As ModelLcodeRestriction
        Dim RetVal As New ModelLcodeRestriction()
        Dim N As Integer, I As Integer
        RetVal.BcodeGroupIds = Nothing
        N = F.GetListHeader()
        ' A negative count marks a list that was absent when written, and the result keeps
        ' BcodeGroupIds = Nothing.
        If N < 0 Then Return RetVal
        RetVal.BcodeGroupIds = New List(Of Integer)
        For I = 0 To N - 1
            RetVal.BcodeGroupIds.Add(F.GetInt())
        Next
        Return RetVal
    End Function

End Class
''' <summary>
''' Шаблон полного наименования(Для объектов Bobject и Bcode)
''' </summary>
Friend Class NameTemplate
    ''' <summary>
    ''' FromString and ToStringN map FreePfx, CompPfx, SubCompPfx and PackPfx to the leading letters
    ''' P, C, S and K. Any other prefix type means the name carries a caller-supplied prefix in
    ''' front of the base name.
    ''' </summary>
    Public Enum PrefixType As Integer
        None = 0
        FreePfx = 1
        CompPfx = 2
        SubCompPfx = 3
        PackPfx = 4
    End Enum

    ''' <summary>
    ''' The values behave like decimal digit flags. CommType adds 1 for a prefix and 10 for any
    ''' elements, so 11 means both.
    ''' </summary>
    Public Enum CommonType As Integer
        None = 0
        OnlyWithPrefix = 1
        OnlyWithPostfix = 10
        WithPrefixAndPostfix = 11
    End Enum

    ''' <summary>
    ''' Each value selects how the constructor builds a single numbered element: whether it is
    ''' obligate, and whether its prefix is "" or "_".
    ''' </summary>
    Public Enum MultiPostfixType As Integer
        None = 0
        NotObligateNN = 1
        ObligateNN = 2
        NotObligate_NN = 3
        Obligate_NN = 4
    End Enum


    Friend PrefixTp As PrefixType
    Friend Tmplt As List(Of TmpltEl)

    ''' <summary>
    ''' With a postfix type other than None the template gets exactly one TmpltEl_NN. For example,
    ''' Obligate_NN gives TmpltEl_NN("_", True), which ToStringN renders as "&lt;_!N&gt;".
    ''' isSimpleMulty repeats the same mapping, so the two must change together.
    ''' </summary>
    Public Sub New(Optional ByVal _PrefixTp As PrefixType = PrefixType.None, Optional ByVal _PostFixType As MultiPostfixType = MultiPostfixType.None)
        Dim Postf As String
        Dim Oblig As Boolean

        PrefixTp = _PrefixTp
        Tmplt = New List(Of TmpltEl)

        If _PostFixType = MultiPostfixType.None Then
            Return
        End If
        Postf = ""
        If _PostFixType = MultiPostfixType.NotObligate_NN OrElse _PostFixType = MultiPostfixType.Obligate_NN Then Postf = "_"
        Select Case _PostFixType
            Case MultiPostfixType.ObligateNN, MultiPostfixType.Obligate_NN
                Oblig = True
            Case Else
                Oblig = False
        End Select

        Tmplt.Add(New TmpltEl_NN(Postf, Oblig))
    End Sub

    ''' <summary>
    ''' The list passed in is stored as is and not copied, so later changes by the caller show in
    ''' this template.
    ''' </summary>
    Public Sub New(ByVal _Tmplt As List(Of TmpltEl), Optional _PrefixTp As PrefixType = PrefixType.None)
        Tmplt = _Tmplt
        PrefixTp = _PrefixTp
    End Sub

    Public Sub New(ByVal root As XElement, ByVal myModel As ModelDef)
        ' Calling the parameterless constructor first guarantees that Tmplt is a non-null empty
        ' list before any elements are added.
        MyClass.New()
        Dim eRes As Boolean = False
        PrefixTp = String2PrefixType(ModelDef.xmlReadString(root, "prefixType"), eRes)
        ' On an unknown prefixType the template is left with no elements, and only ErrTxt signals
        ' the failure.
        If eRes Then
            myModel.ErrTxt = "Ошибка в задани параметра prefixType"
            Return
        End If
        Dim tmpltEls As XElement = ModelDef.GetElByName(root, "tmpltEls")
        If Not tmpltEls Is Nothing Then
            Dim ell As TmpltEl
            For Each el As XElement In tmpltEls.Elements()
                ell = TmpltEl.getXML(el, myModel)
                ' Stops at the first element that getXML rejects or that set ErrTxt, so on failure
                ' Tmplt holds only the elements read before it.
                If ell Is Nothing OrElse Not myModel.ErrTxt = "" Then
                    Return
                End If
                Tmplt.Add(ell)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Unlike the restriction's comparison, this one is order-sensitive: element ii is compared
    ''' only with element ii of the other template.
    ''' </summary>
    Default Public ReadOnly Property isEqual(ByVal NameTmplt As NameTemplate) As Boolean
        Get
            Dim ii As Integer

            If PrefixTp <> NameTmplt.PrefixTp Then Return False
            If Tmplt.Count <> NameTmplt.Tmplt.Count Then Return False
            For ii = 0 To Tmplt.Count - 1
                If Not Tmplt.Item(ii).isEqual(NameTmplt.Tmplt.Item(ii)) Then Return False
            Next

            Return True
        End Get
    End Property

    ''' <summary>
    ''' Returns True only for a template with no prefix and one TmpltEl_NN whose prefix and obligate
    ''' flag equal what the constructor would create for PostfixType. It recognises templates made
    ''' by New(None, PostfixType).
    ''' </summary>
    Public ReadOnly Property isSimpleMulty(ByVal PostfixType As MultiPostfixType) As Boolean
        Get
            If CommType <> CommonType.OnlyWithPostfix Then Return False
            If Tmplt.Count <> 1 Then Return False
            If Not TypeOf (Tmplt.Item(0)) Is TmpltEl_NN Then Return False
            Dim tmp As TmpltEl_NN = CType(Tmplt.Item(0), TmpltEl_NN)
            Dim Postf As String
            Dim Oblig As Boolean

            Postf = ""
            If PostfixType = MultiPostfixType.NotObligate_NN OrElse PostfixType = MultiPostfixType.Obligate_NN Then Postf = "_"
            Select Case PostfixType
                Case MultiPostfixType.ObligateNN, MultiPostfixType.Obligate_NN
                    Oblig = True
                Case Else
                    Oblig = False
            End Select
            If Not tmp.Prefix = Postf OrElse Not tmp.Obligate = Oblig Then Return False
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Worked example: CompPfx with two elements gives 1 + 10 = 11 (WithPrefixAndPostfix), and no
    ''' prefix with no elements gives 0 (None).
    ''' </summary>
    Public ReadOnly Property CommType() As CommonType
        Get
            Dim Res As Integer

            Res = 0
            If PrefixTp <> PrefixType.None Then Res += CommonType.OnlyWithPrefix
            If Tmplt.Count > 0 Then Res += CommonType.OnlyWithPostfix

            Return Res
        End Get
    End Property

    ''' <summary>
    ''' Elements are cloned one by one. TmpltEl_Text.Clone trims its text, so a clone can differ
    ''' from the source in surrounding spaces.
    ''' </summary>
    Public Function Clone() As NameTemplate
        Dim Res As New NameTemplate()
        Res.PrefixTp = PrefixTp
        For Each el As TmpltEl In Tmplt
            Res.Tmplt.Add(el.Clone())
        Next

        Return Res
    End Function

    ''' <summary>
    ''' These strings are the values stored in the prefixType XML element, and String2PrefixType
    ''' accepts the same set.
    ''' </summary>
    Public Shared Function PrefixType2String(ByVal val As PrefixType) As String
        Select Case val
            Case PrefixType.CompPfx
                Return "CompPfx"
            Case PrefixType.FreePfx
                Return "FreePfx"
            Case PrefixType.None
                Return "None"
            Case PrefixType.PackPfx
                Return "PackPfx"
            Case PrefixType.SubCompPfx
                Return "SubCompPfx"
            Case Else
                Return "ERROR"
        End Select
    End Function

    ''' <summary>
    ''' Matching is exact and case-sensitive after trimming. Anything else sets FlagError and
    ''' returns None, so the caller must check the flag to tell a real "None" from an error.
    ''' </summary>
    Public Shared Function String2PrefixType(ByVal val As String, ByRef FlagError As Boolean) As PrefixType
        FlagError = False
        val = Trim(val)
        If val = "CompPfx" Then Return PrefixType.CompPfx
        If val = "FreePfx" Then Return PrefixType.FreePfx
        If val = "None" Then Return PrefixType.None
        If val = "PackPfx" Then Return PrefixType.PackPfx
        If val = "SubCompPfx" Then Return PrefixType.SubCompPfx

        FlagError = True
        Return PrefixType.None
    End Function

    ''' <summary>
    ''' Интерпретация строкового описания шаблона в объект 
    ''' </summary>
    Public Shared Function FromString(ByVal Src As String) As NameTemplate
        ' Grammar: an optional first letter P/C/S/K (case-insensitive) for the prefix type, then
        ' items of the form <X>, <pfx!X> or "text", where X is N, S or C in either case. Any item
        ' may be wrapped in [ ] to make it optional. Malformed input returns Nothing, and empty
        ' input returns an empty template. Example: "C<_!N>[<S>]" gives CompPfx, NN("_", obligate)
        ' and Scale("", optional).
        Dim Result As New NameTemplate(PrefixType.None, MultiPostfixType.None)
        Dim UpStr As String, ValS As String
        Dim p1 As Integer, Obligate As Boolean, Prefix As String

        Src = Trim(Src)
        If Src = "" Then Return Result
        UpStr = Src.Substring(0, 1).ToUpper()
        If UpStr = "P" Then
            Result.PrefixTp = PrefixType.FreePfx
        ElseIf UpStr = "C" Then
            Result.PrefixTp = PrefixType.CompPfx
        ElseIf UpStr = "S" Then
            Result.PrefixTp = PrefixType.SubCompPfx
        ElseIf UpStr = "K" Then
            Result.PrefixTp = PrefixType.PackPfx
        End If

        ' The prefix letter is removed only when it matched. Any other first character is left for
        ' the item loop, where anything other than [, < or a quote returns Nothing.
        If Not Result.PrefixTp = PrefixType.None Then
            Try
                Src = Src.Substring(1)
            Catch ex As Exception
                Return Result
            End Try
        End If

        While Not Src = ""
            Obligate = True
            If Src.Substring(0, 1) = "[" Then
                Obligate = False
                Try
                    Src = Src.Substring(1)
                Catch ex As Exception
                    Return Nothing
                End Try
            End If
            ' Three characters is the shortest possible item, such as <N> or "a", so anything
            ' shorter is malformed.
            If Src.Length < 3 Then Return Nothing
            Select Case Src.Substring(0, 1)
                Case "<"
                    ' p1 is the position of the first '>'. For "<N>", p1 = 2 and the prefix is
                    ' empty. For "<_!N>", p1 = 4, position 2 holds '!', and the prefix is
                    ' Substring(1, 1) = "_". p1 = 3 would mean an empty prefix written with '!',
                    ' so it is rejected.
                    p1 = Src.IndexOf(">")
                    If p1 < 2 Then Return Nothing
                    If p1 = 2 Then
                        Prefix = ""
                    Else
                        If p1 = 3 Then Return Nothing
                        If Src.Substring(p1 - 2, 1) <> "!" Then Return Nothing
                        Prefix = Src.Substring(1, p1 - 3)
                    End If
                    ' The type letter always sits just before '>'.
                    ValS = Src.Substring(p1 - 1, 1)
                    If ValS = "N" OrElse ValS = "n" Then
                        Result.Tmplt.Add(New TmpltEl_NN(Prefix, Obligate))
                    ElseIf ValS = "S" OrElse ValS = "s" Then
                        Result.Tmplt.Add(New TmpltEl_Scale(Prefix, Obligate))
                    ElseIf ValS = "C" OrElse ValS = "c" Then
                        Result.Tmplt.Add(New TmpltEl_CompName(Prefix, Obligate))
                    Else
                        Return Nothing
                    End If
                Case """"
                    Try
                        ' Searches for the closing quote from position 1. p1 < 2 rejects an empty
                        ' literal "" and a missing closing quote (-1), and the literal cannot
                        ' itself contain a quote.
                        p1 = Src.IndexOf("""", 1)
                        If p1 < 2 Then Return Nothing
                        Prefix = Src.Substring(1, p1 - 1)
                        Result.Tmplt.Add(New TmpltEl_Text(Prefix))
                    Catch ex As Exception
                        Return Nothing
                    End Try
                Case Else
                    Return Nothing
            End Select
            ' An optional item must be followed directly by ']'. p1 is moved onto it so the step
            ' below skips both. A bracket around quoted text is accepted, but TmpltEl_Text keeps
            ' no obligate flag.
            If Not Obligate Then
                Try
                    If Not Src.Substring(p1 + 1, 1) = "]" Then Return Nothing
                    p1 += 1
                Catch ex As Exception
                    Return Nothing
                End Try
            End If

            Try
                ' Substring at exactly the string length gives "", which ends the loop. The Catch
                ' handles any index beyond the end.
                Src = Src.Substring(p1 + 1)
            Catch ex As Exception
                Src = ""
            End Try
        End While

        Return Result
    End Function

    ''' <summary>
    ''' Преобразование шаблона в строку
    ''' </summary>
    Public Function ToStringN() As String
        ' Produces the FromString notation, so fPut/fGet round-trip a template through this
        ' string. Text items are always written as obligate quoted literals.
        Dim Res As String, Obligate As Boolean
        Dim Temp As String
        Dim Prefix As String, ft As Boolean
        Res = ""
        Temp = ""
        Prefix = ""
        Select Case Me.PrefixTp
            Case NameTemplate.PrefixType.FreePfx
                Res = "P"
            Case NameTemplate.PrefixType.CompPfx
                Res = "C"
            Case NameTemplate.PrefixType.SubCompPfx
                Res = "S"
            Case NameTemplate.PrefixType.PackPfx
                Res = "K"
        End Select

        For ii As Integer = 0 To Tmplt.Count - 1
            If TypeOf (Tmplt.Item(ii)) Is TmpltEl_Text Then
                Obligate = True
                Prefix = ""
                ft = True
                Temp = CType(Tmplt.Item(ii), TmpltEl_Text).Text
            ElseIf TypeOf (Tmplt.Item(ii)) Is TmpltEl_NN Then
                Obligate = CType(Tmplt.Item(ii), TmpltEl_NN).Obligate
                Prefix = CType(Tmplt.Item(ii), TmpltEl_NN).Prefix
                ft = False
                Temp = "N"
            ElseIf TypeOf (Tmplt.Item(ii)) Is TmpltEl_Scale Then
                Obligate = CType(Tmplt.Item(ii), TmpltEl_Scale).Obligate
                Prefix = CType(Tmplt.Item(ii), TmpltEl_Scale).Prefix
                ft = False
                Temp = "S"
            ElseIf TypeOf (Tmplt.Item(ii)) Is TmpltEl_CompName Then
                Obligate = CType(Tmplt.Item(ii), TmpltEl_CompName).Obligate
                Prefix = CType(Tmplt.Item(ii), TmpltEl_CompName).Prefix
                ft = False
                Temp = "C"
            End If
            ' ft marks a literal: it is quoted and never gets '!'. Other items get "pfx!" only
            ' when their prefix is non-empty, matching the two forms FromString accepts.
            If ft Then
                Temp = """" & Temp & """"
            Else
                If Not Prefix = "" Then Temp = Prefix & "!" & Temp
                Temp = "<" & Temp & ">"
            End If
            If Obligate Then
                Res = Res & Temp
            Else
                Res = Res & "[" & Temp & "]"
            End If
        Next

        Return Res
    End Function

    ''' <summary>
    ''' Callers pass already upper-cased text. Returns the text after the prefix and leading digits,
    ''' with their value in N. When the prefix is absent, nothing is consumed and N = 0. When N = 0
    ''' for an obligate element the result is Nothing. Example: "_12ABC" with prefix "_" gives N =
    ''' 12 and returns "ABC".
    ''' </summary>
    Private Function ReadDigitValue(ByVal Src As String, ByVal Prefix As String, ByVal Obligate As Boolean, ByRef N As Integer) As String
        Dim res As String, Pref As String

        res = Src.ToUpper()
        N = 0
        Pref = Prefix.ToUpper()
        If Not Pref = "" Then
            If Src.IndexOf(Pref) = 0 Then
                Try
                    res = res.Substring(Prefix.Length)
                Catch ex As Exception
                    res = ""
                End Try
                ' The prefix is consumed even when no digits follow. An optional element then
                ' yields N = 0 while the prefix is removed from the text.
                res = ReadDig(res, N)
            Else
                N = 0
            End If
        Else
            res = ReadDig(res, N)
        End If
        ' A value of zero, such as "0" or "00", counts the same as a missing value. This matches
        ' GenerateName, which writes only positive numbers.
        If N = 0 And Obligate Then Return Nothing

        Return res
    End Function

    ''' <summary>
    ''' Reads the run of leading ASCII digits into N and returns the rest. flagAll covers a string
    ''' made only of digits, where the loop never finds an end. A digit run beyond the Integer range
    ''' makes CInt throw.
    ''' </summary>
    Private Function ReadDig(ByVal Src As String, ByRef N As Integer) As String
        Dim ii As Integer, EndStr As Integer, dd As String, flagAll As Boolean

        EndStr = 0
        flagAll = True
        dd = "0123456789"
        For ii = 0 To Src.Length - 1
            If Not dd.Contains(Src.Substring(ii, 1)) Then
                EndStr = ii
                flagAll = False
                Exit For
            End If
        Next
        If flagAll Then EndStr = Src.Length
        If EndStr = 0 Then
            N = 0
        Else
            N = CInt(Src.Substring(0, EndStr))
            Try
                Src = Src.Substring(EndStr)
            Catch ex As Exception
                Src = ""
            End Try
        End If

        Return Src
    End Function


    ''' <summary>
    ''' Builds the name in template order. Returns "" when an obligate element has no value, or when
    ''' there are more TmpltEl_NN elements than entries in Par.NN, even if those elements are
    ''' optional. Example: prefix C, NN("_", True), Scale("", False), BaseName "ABC", Par.Prefix
    ''' "X", NN {3}, Scale 0 gives "XABC_3".
    ''' </summary>
    Public Function GenerateName(ByVal BaseName As String, ByVal Par As TmpltParameters) As String
        Dim Res As String, nn As Integer

        nn = -1
        Res = BaseName
        If Not PrefixTp = PrefixType.None Then Res = Trim(Par.Prefix) & Res
        For ii As Integer = 0 To Tmplt.Count - 1
            If TypeOf (Tmplt.Item(ii)) Is TmpltEl_Text Then
                Res &= CType(Tmplt.Item(ii), TmpltEl_Text).Text
            ElseIf TypeOf (Tmplt.Item(ii)) Is TmpltEl_NN Then
                ' Numbered elements take Par.NN values by position, so the first TmpltEl_NN uses
                ' NN(0), the second NN(1), and so on.
                nn += 1
                If nn >= Par.NN.Count Then Return ""
                ' Only positive values are written. Zero or a negative value counts as absent, so
                ' its prefix is dropped too.
                If Par.NN(nn) > 0 Then
                    Res &= CType(Tmplt.Item(ii), TmpltEl_NN).Prefix
                    Res = Res & Trim(Str(Par.NN(nn)))
                Else
                    If CType(Tmplt.Item(ii), TmpltEl_NN).Obligate Then
                        Return ""
                    End If
                End If
            ElseIf TypeOf (Tmplt.Item(ii)) Is TmpltEl_Scale Then
                If Par.Scale > 0 Then
                    Res &= CType(Tmplt.Item(ii), TmpltEl_Scale).Prefix
                    Res = Res & Trim(Str(Par.Scale))
                Else
                    If CType(Tmplt.Item(ii), TmpltEl_Scale).Obligate Then
                        Return ""
                    End If
                End If
            ElseIf TypeOf (Tmplt.Item(ii)) Is TmpltEl_CompName Then
                If Not Par.CompName = "" Then
                    Res &= CType(Tmplt.Item(ii), TmpltEl_CompName).Prefix
                    Res = Res & Par.CompName
                Else
                    If CType(Tmplt.Item(ii), TmpltEl_CompName).Obligate Then
                        Return ""
                    End If
                End If
            End If
        Next

        Return Res
    End Function

    ''' <summary>
    ''' Reverse of GenerateName: fills resPar from srcName and returns False on any mismatch.
    ''' Matching is case-insensitive, and the Prefix and CompName it extracts are upper-case.
    ''' Example: "xabc_3" against the template above gives Prefix "X", NN {3}, Scale 0 and True.
    ''' </summary>
    Public Function NameParse(ByVal srcName As String, ByVal BaseName As String, ByVal resPar As TmpltParameters) As Boolean
        Dim TmpStr As String, Pos As Integer, ValS As String, ValStr As String

        TmpStr = srcName.ToUpper()
        resPar.NN = New List(Of Integer)
        resPar.Scale = 0
        resPar.CompName = ""
        resPar.Prefix = ""

        If PrefixTp <> PrefixType.None Then
            Pos = TmpStr.IndexOf(BaseName.ToUpper())
            ' Pos < 1 rejects both a missing base name (-1) and an empty prefix (0), so a prefixed
            ' template needs at least one prefix character. The first occurrence of the base name
            ' decides where the prefix ends.
            If Pos < 1 Then Return False
            resPar.Prefix = TmpStr.Substring(0, Pos)
            Try
                TmpStr = TmpStr.Substring(Pos)
            Catch ex As Exception
                Return False
            End Try
        End If
        ' After the prefix branch the text already starts with the base name. Without a prefix,
        ' the name itself must start with it.
        If Not TmpStr.IndexOf(BaseName.ToUpper()) = 0 Then Return False
        Try
            TmpStr = TmpStr.Substring(BaseName.Length)
        Catch ex As Exception
            TmpStr = ""
        End Try

        For jj As Integer = 0 To Tmplt.Count - 1
            If TypeOf (Tmplt.Item(jj)) Is TmpltEl_Text Then
                ValS = CType(Tmplt.Item(jj), TmpltEl_Text).Text.ToUpper()
                If Not TmpStr.IndexOf(ValS) = 0 Then Return False
                Try
                    TmpStr = TmpStr.Substring(ValS.Length)
                Catch ex As Exception
                    TmpStr = ""
                End Try
            ElseIf TypeOf (Tmplt.Item(jj)) Is TmpltEl_NN Then
                Dim N As Integer = 0
                TmpStr = ReadDigitValue(TmpStr, CType(Tmplt.Item(jj), TmpltEl_NN).Prefix, CType(Tmplt.Item(jj), TmpltEl_NN).Obligate, N)
                ' The value is recorded before the failure check, so resPar.NN may hold a trailing
                ' 0 when False is returned.
                resPar.NN.Add(N)
                If TmpStr Is Nothing Then Return False
            ElseIf TypeOf (Tmplt.Item(jj)) Is TmpltEl_Scale Then
                TmpStr = ReadDigitValue(TmpStr, CType(Tmplt.Item(jj), TmpltEl_Scale).Prefix, CType(Tmplt.Item(jj), TmpltEl_Scale).Obligate, resPar.Scale)
                If TmpStr Is Nothing Then Return False
            ElseIf TypeOf (Tmplt.Item(jj)) Is TmpltEl_CompName Then
                ValStr = CType(Tmplt.Item(jj), TmpltEl_CompName).Prefix.ToUpper()
                ' A component name takes the whole remaining text, so any element after it can
                ' match only empty input. With a prefix, the prefix must be at the current
                ' position or the name is treated as absent.
                If Not ValStr = "" Then
                    If TmpStr.IndexOf(ValStr) = 0 Then
                        Try
                            resPar.CompName = TmpStr.Substring(ValStr.Length)
                        Catch ex As Exception
                            resPar.CompName = ""
                        End Try
                        TmpStr = ""
                    Else
                        resPar.CompName = ""
                    End If
                Else
                    resPar.CompName = TmpStr
                    TmpStr = ""
                End If
                ' And evaluates both sides, which does no harm here. An empty component name fails
                ' only when the element is obligate.
                If resPar.CompName = "" And CType(Tmplt.Item(jj), TmpltEl_CompName).Obligate Then
                    Return False
                End If
            End If

        Next

        ' Any text not consumed by the elements makes the name a non-match.
        If Not TmpStr = "" Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Writes prefixType as its string name. tmpltEls is added only when there are elements, and
    ''' the XML constructor treats a missing tmpltEls as an empty template.
    ''' </summary>
    Public Function putXML() As XElement
        Dim ii As Integer
        Dim ns As XNamespace = ""
        Dim RootElement As XElement, elPref As XElement, Res As XElement

        RootElement = New XElement(ns.GetName("nameTemplate"))
        elPref = New XElement(ns.GetName("prefixType"))
        elPref.Add("0")
        RootElement.Add(elPref)
        Res = New XElement(RootElement)
        ' The XML axis property replaces the "0" placeholder in the copied element with the real
        ' prefix type name.
        Res.<prefixType>.Value = PrefixType2String(Me.PrefixTp)
        If Not Tmplt Is Nothing AndAlso Tmplt.Count > 0 Then
            Res.Add(New XElement(ns.GetName("tmpltEls")))
            With (Res.Element("tmpltEls"))
                For ii = 0 To Tmplt.Count - 1
                    .Add(Tmplt.Item(ii).putXML())
                Next
            End With
        End If

        Return Res
    End Function

    ''' <summary>
    ''' Returns True when obj is Nothing, in which case only the null marker is written. Otherwise
    ''' the template goes out in its ToStringN notation and the function returns False.
    ''' </summary>
    Public Shared Function fPut(ByVal F As PutGet, ByVal obj As NameTemplate) As Boolean
        If F.PutIsObjectNothing(obj) Then Return True
        F.PutStr(obj.ToStringN())

        Return False
    End Function

    ''' <summary>
    ''' The stored string goes back through FromString, so a string that fails to parse comes back
    ''' as Nothing, just as a null object does.
    ''' </summary>
    Public Shared Function fGet(ByVal F As PutGet) As NameTemplate
        If F.GetIsObjectNothing() Then Return Nothing
        Dim str As String
        str = F.GetStr()
        Return FromString(str)

    End Function


End Class

''' <summary>
''' Base of the template elements. Each subclass supplies its own XML form, deep copy and type-aware
''' equality.
''' </summary>
Friend MustInherit Class TmpltEl


    Public MustOverride Function putXML() As XElement

    Public MustOverride Function Clone() As TmpltEl

    Public MustOverride Function isEqual(ByVal tmpEl As TmpltEl) As Boolean

    ''' <summary>
    ''' Selects the subclass from the element's local name, which must match the names each putXML
    ''' writes. An unknown name sets myModel.ErrTxt and returns Nothing, and NameTemplate's XML
    ''' constructor stops on that.
    ''' </summary>
    Public Shared Function getXML(ByVal root As XElement, ByVal myModel As ModelDef) As TmpltEl
        Dim name As String

        name = root.Name.LocalName
        If name = "tmpltEl_Text" Then
            Return New TmpltEl_Text(root, myModel)
        ElseIf name = "tmpltEl_NN" Then
            Return New TmpltEl_NN(root, myModel)
        ElseIf name = "tmpltEl_Scale" Then
            Return New TmpltEl_Scale(root, myModel)
        ElseIf name = "tmpltEl_CompName" Then
            Return New TmpltEl_CompName(root, myModel)
        Else
            myModel.ErrTxt = "неверный тип элемента вида tmpltEl"
        End If

        Return Nothing
    End Function
End Class

''' <summary>
''' A literal piece of the name. GenerateName appends it as is, and NameParse requires it at the
''' current position, ignoring case.
''' </summary>
Friend Class TmpltEl_Text
    Inherits TmpltEl

    Public Text As String

    Public Sub New()
        Text = ""
    End Sub

    Public Sub New(ByVal _Text As String)
        Text = _Text
    End Sub

    Public Sub New(ByVal root As XElement, ByVal myModel As ModelDef)
        Me.New()
        ' The text is taken as read, without trimming. Clone and putXML, however, store the
        ' trimmed value.
        Text = ModelDef.xmlReadString(root, "text")
    End Sub

    Public Overrides Function Clone() As TmpltEl
        Dim res As New TmpltEl_Text()
        res.Text = Trim(Text)

        Return res
    End Function

    Public Overrides Function isEqual(ByVal tmpEl As TmpltEl) As Boolean
        If Not TypeOf (tmpEl) Is TmpltEl_Text Then Return False
        ' The comparison is exact and case-sensitive. An element of any other subclass is never
        ' equal.
        Return Text = CType(tmpEl, TmpltEl_Text).Text
    End Function

    ''' <summary>
    ''' Builds tmpltEl_Text with a text child, which is the shape getXML and the XML constructor
    ''' expect. The "text" placeholder is replaced with the trimmed literal on the copy.
    ''' </summary>
    Public Overrides Function putXML() As XElement
        Dim ns As XNamespace = ""

        Dim element As XElement = New XElement(ns.GetName("tmpltEl_Text"))
        element.Add(New XElement(ns.GetName("text"), "text"))
        Dim Res As New XElement(element)
        Res.<text>.Value = Trim(Text)
        Return Res

    End Function

End Class
