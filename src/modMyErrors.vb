''' <summary>
''' Collects validation errors and keeps error counts on a shared BackGroundParameter. AddError
''' folds each sError, which carries one row number, into an intError with the same type and name.
''' The row numbers build up in an nstrList that stores them as sorted single values and merged
''' ranges, while other errors are stored as given. myError supplies the level, type and Russian
''' message text, and Tostr joins the text, the name and the compact row list. MaxErrLevel relies on
''' the order of MyErrLevel to report the worst level.
''' </summary>
Class MyErrors
    Public Errors As New List(Of myError)
    Private MyPar As BackGroundParameter

    Public Sub New(_MyPar As BackGroundParameter)
        MyPar = _MyPar
    End Sub

    Public Sub AddError(ByVal newError As myError)
        ' Only existing intError entries are searched. A match needs the same ErrType and Name;
        ' TestLevel and ErrLevel are not compared. Example: sErrors of type NullValue on field F
        ' for rows 5 and then 6 end up as one intError listing 5-6.
        If TypeOf (newError) Is sError Then

            Dim found As Boolean = False
            For i = 0 To Errors.Count - 1
                If TypeOf (Errors(i)) Is intError Then
                    If (Errors(i).ErrType = newError.ErrType) AndAlso (Errors(i).Name = newError.Name) Then
                        Dim IntErr As intError = Errors(i)
                        IntErr.nstrs.Add(CType(newError, sError).nstr)
                        found = True
                        Exit For
                    End If
                End If
            Next

            If Not found Then
                ' The first row for a given type and name starts a new intError, which takes its
                ' levels from this sError.
                Dim newNstrs = New nstrList()
                newNstrs.Add(CType(newError, sError).nstr)
                Errors.Add(New intError(newError.TestLevel, newError.ErrLevel, newError.ErrType, newError.Name, newNstrs))
            End If
        Else
            Errors.Add(newError)
        End If

        ' The counters grow once per call, so each merged row still counts. FatalError and
        ' ServeError both add to kServErrors.
        If newError.ErrLevel <> myError.MyErrLevel.NoError Then
            MyPar.kErrors += 1
            If (newError.ErrLevel = myError.MyErrLevel.FatalError OrElse newError.ErrLevel = myError.MyErrLevel.ServeError) Then
                MyPar.kServErrors += 1
            End If

        End If
    End Sub


    ''' <summary>
    ''' Levels are ordered NoError, Warning, ServeError, FatalError, so the maximum is the worst
    ''' one. The loop stops at FatalError because nothing ranks higher, and an empty list gives
    ''' NoError.
    ''' </summary>
    Public Function MaxErrLevel() As myError.MyErrLevel
        Dim res As myError.MyErrLevel = myError.MyErrLevel.NoError
        For Each Err As myError In Errors
            res = Math.Max(res, Err.ErrLevel)
            If res = myError.MyErrLevel.FatalError Then Exit For
        Next
        Return res
    End Function

End Class

Public Class myError
    Public Enum MyErrLevel
        NoError
        Warning
        ServeError
        FatalError
    End Enum
    Public Enum MyTestLevel
        ''' <summary>
        ''' Numbering starts at 1 here, while the other enums start at 0.
        ''' </summary>
        Model = 1
        Component
        SubComponent
        Package
        Theme
    End Enum
    Public Enum MyErrType
        MissingComponent
        MissingSubComponent
        MissingPackage
        MissingTheme
        MissingAddTable
        NotOpenedTable

        ErrorThemeGeomType
        IncorrectThemeGeomType

        PrjFileExist
        PrjFileNotExist
        PrjErrorType
        PrjProjectedType
        PrjWithErrors
        PrjWithErrorUnits

        NullGeometry
        ErrGeometry
        NotBufferValidGeometry
        IntersectPolys

        Polygon2BorderNotFind
        Border2PolygonNotFind
        GeomResInfo

        MissingLegendFile
        EmptyLegendFile
        MissingMTFile

        Bcode_MissingInEBZ
        Bcode_InvalidReference

        MissingField
        InvalidFieldType
        NullValue
        NotNullValue
        ErrorValue
        InvalidValue
        TextFormatError

        NotInLegend
        InvalidBcodeRef
        ErrorBcode

        NonUniqueId
        IdRefToUndefTable
        IdRefToNotFindTable
        IdRefToNullTable
        IdRefToErrorTable
        IdRefToNotFindRecord
        NotExternalRef
    End Enum

    Public ErrLevel As MyErrLevel
    Public TestLevel As MyTestLevel
    Public ErrType As MyErrType
    Public Name As String

    Public Sub New(_TestLevel As MyTestLevel, _ErrLevel As MyErrLevel, _ErrType As MyErrType, Optional ByVal _Name As String = "")
        ErrLevel = _ErrLevel
        TestLevel = _TestLevel
        ErrType = _ErrType
        Name = _Name
    End Sub


    ''' <summary>
    ''' Returns the Russian message for ErrType. IdRefToNotFindTable and IdRefToUndefTable share one
    ''' text, and a type without a case gives ****.
    ''' </summary>
    Public Function ErrTypeText() As String
        Select Case ErrType
            Case myError.MyErrType.MissingComponent
                Return "В модели отсутствует обязательная  компонента"
            Case myError.MyErrType.MissingSubComponent
                Return " В компоненте отсутствует обязательная дочерняя компонента"
            Case myError.MyErrType.MissingPackage
                Return "Отсутствует обязательный пакет"
            Case myError.MyErrType.MissingTheme
                Return "Отсутствует обязательная тема"
            Case myError.MyErrType.MissingAddTable
                Return "Отсутствует обязательная дополнительная таблица"
            Case myError.MyErrType.NotOpenedTable
                Return "Ошибка при открытии таблицы"

            Case myError.MyErrType.ErrorThemeGeomType
                Return "Ошибочный Shape-файл"
            Case myError.MyErrType.IncorrectThemeGeomType
                Return "Некорректный геометрический тип темы"

            Case myError.MyErrType.PrjFileExist
                Return "В НЕГЕОПРИВЯЗАННОЙ теме есть файл PRJ"
            Case myError.MyErrType.PrjFileNotExist
                Return "В геопривязанной теме нет файла PRJ"
            Case myError.MyErrType.PrjErrorType
                Return "Ошибочный файл PRJ (неопознанный тип)"
            Case myError.MyErrType.PrjProjectedType
                Return "Ошибочный файл PRJ (спроецированные данные)"
            Case myError.MyErrType.PrjWithErrors
                Return "Ошибочная структура файла PRJ"
            Case myError.MyErrType.PrjWithErrorUnits
                Return "Ошибочный файл PRJ (единицы измерения не градусы)"

            Case myError.MyErrType.NullGeometry
                Return "Обнаружены записи с пустой геометрией"
            Case myError.MyErrType.ErrGeometry
                Return "Обнаружены записи с некорректной геометрией"
            Case myError.MyErrType.NotBufferValidGeometry
                Return "Обнаружены записи с геометрией не соответствующей масштабу"
            Case myError.MyErrType.IntersectPolys
                Return "В покрытии присутствуют пересекающиеся полигоны "


            Case myError.MyErrType.Polygon2BorderNotFind
                Return "Не для всех границ найден соответствующий полигон"
            Case myError.MyErrType.Border2PolygonNotFind
                Return "Не все полигоны обеспечены внешними границами"

            Case myError.MyErrType.GeomResInfo
                Return "   путь к Shape-файлу ошибок - "
            Case myError.MyErrType.MissingLegendFile
                Return "Отсутствует файл легенды"
            Case myError.MyErrType.EmptyLegendFile
                Return "Пустой файл легенды"
            Case myError.MyErrType.MissingMTFile
                Return "Отсутствует обязательный файл таблицы металлотектов"
            Case myError.MyErrType.Bcode_MissingInEBZ
                Return "Ссылка на несуществующий в ЭБЗ B_code в поле"
            Case myError.MyErrType.Bcode_InvalidReference
                Return "Недопустимая ссылка на ЭБЗ в поле"
            Case myError.MyErrType.MissingField
                Return "Отсутствует обязательное поле"
            Case myError.MyErrType.InvalidFieldType
                Return "Неверный тип поля"
            Case myError.MyErrType.NullValue
                Return "Пустое значение поля"
            Case myError.MyErrType.NotNullValue
                Return "Непустое значение вместо пропуска в поле"
            Case myError.MyErrType.ErrorValue
                Return "Формальная ошибка в значении поля"
            Case myError.MyErrType.InvalidValue
                Return "Значение вне области допустимых значений в поле"
            Case myError.MyErrType.TextFormatError
                Return "Ошибка в записи форматированного текста в поле"
            Case myError.MyErrType.NotInLegend
                Return "Ссылка на несуществующий элемент легенды в поле"
            Case myError.MyErrType.InvalidBcodeRef
                Return "Ссылка на элемент легенды с неразрешенным Bcode в поле"
            Case myError.MyErrType.ErrorBcode
                Return "Ошибка в значении ссылки на ЭБЗ в поле"
            Case myError.MyErrType.NonUniqueId
                Return "Повторение значения идентификатора строки в поле"
            Case myError.MyErrType.IdRefToNotFindTable, myError.MyErrType.IdRefToUndefTable
                Return "Ссылка на несуществующую дополнительную таблицу в поле"
            Case myError.MyErrType.IdRefToNullTable
                Return "Ссылка на пустую таблицу в поле"
            Case myError.MyErrType.IdRefToErrorTable
                Return "Ссылка на таблицу с ошибочным полем идентификатора в поле"
            Case myError.MyErrType.IdRefToNotFindRecord
                Return "Ссылка на несуществующую запись таблицы в поле"
            Case myError.MyErrType.NotExternalRef
                Return "Нeт внешних ссылок на строки таблицы"

            Case Else
                Return "****"
        End Select
    End Function
    ''' <summary>
    ''' Example: an intError of type NullValue named F with rows 3, 5, 6 and 7 yields its message, a
    ''' space, F, then NN: 3, 5-7.
    ''' </summary>
    Public Function Tostr() As String
        Dim res As String = ErrTypeText()
        If Name <> "" Then
            res += (" " & Name)
        End If
        If TypeOf (Me) Is intError Then
            res += " NN: "
            res += CType(Me, intError).nstrs.ToStr()
        End If
        Return res
    End Function

End Class

Class intError
    Inherits myError

    Public nstrs As nstrList
    Public Sub New(_TestLevel As MyTestLevel, _ErrLevel As MyErrLevel, _ErrType As MyErrType, Optional ByVal _Name As String = "", Optional ByVal _nstrs As nstrList = Nothing)
        MyBase.New(_TestLevel, _ErrLevel, _ErrType, _Name)
        ' A missing list is replaced by an empty one, so nstrs is not Nothing right after
        ' construction and AddError can add to it.
        If (_nstrs Is Nothing) Then
            nstrs = New nstrList()
        Else
            nstrs = _nstrs
        End If

    End Sub

End Class

Class sError
    Inherits myError

    ''' <summary>
    ''' Holds one row number, which AddError copies into the list of a matching intError.
    ''' </summary>
    Public nstr As Integer

    Public Sub New(_TestLevel As MyTestLevel, _ErrLevel As MyErrLevel, _ErrType As MyErrType, ByVal _Name As String, ByVal _nstr As Integer)
        MyBase.New(_TestLevel, _ErrLevel, _ErrType, _Name)
        nstr = _nstr
    End Sub

End Class

''' <summary>
''' Holds row numbers as an ascending list of Integer values and nstrInterval ranges. After each
''' Add, no two entries overlap or touch, because touching entries are merged.
''' </summary>
Public Class nstrList
    ''' <summary>
    ''' An inclusive range from iMin to iMax.
    ''' </summary>
    Friend Class nstrInterval
        ''' <summary>
        ''' Gives the position of a first element relative to a second. Left means it ends at least
        ''' two below where the second starts, and AdjLeft means it ends exactly one below. AdjRight
        ''' and Right are the mirror cases, and Crosses means the two share a value.
        ''' </summary>
        Public Enum RelType
            Left
            AdjLeft
            AdjRight
            Right
            Crosses

        End Enum
        Public iMin As Integer, iMax As Integer
        Public Sub New(_iMin As Integer, _iMax As Integer)
            iMin = _iMin
            iMax = _iMax
        End Sub
        ''' <summary>
        ''' Gives the relation of E1 to E2 for any mix of Integer and nstrInterval. When E2 is a
        ''' range, E2 answers directly; when only E1 is a range, E1 is asked about E2 and the answer
        ''' is mirrored. Example: Rel(3, 5) is Left, Rel(4, 5) is AdjLeft and Rel(5, 5) is Crosses.
        ''' </summary>
        Public Shared Function Rel(ByVal E1 As Object, ByVal E2 As Object) As RelType
            If TypeOf E2 Is nstrInterval Then
                With CType(E2, nstrInterval)
                    Return .RelInt(E1)
                End With
            ElseIf TypeOf E1 Is nstrInterval Then
                With CType(E1, nstrInterval)
                    Select Case .RelInt(E2)
                        Case RelType.Left : Return RelType.Right
                        Case RelType.AdjLeft : Return RelType.AdjRight
                        Case RelType.AdjRight : Return RelType.AdjLeft
                        Case RelType.Right : Return RelType.Left
                        Case RelType.Crosses : Return RelType.Crosses
                    End Select
                End With
            Else
                Dim neI1 As Integer = CType(E1, Integer)
                Dim neI2 As Integer = CType(E2, Integer)
                If neI1 < neI2 - 1 Then
                    Return RelType.Left
                ElseIf neI1 = neI2 - 1 Then
                    Return RelType.AdjLeft
                ElseIf neI1 = neI2 + 1 Then
                    Return RelType.AdjRight
                ElseIf neI1 > neI2 + 1 Then
                    Return RelType.Right
                Else
                    Return RelType.Crosses
                End If
            End If
        End Function

        ''' <summary>
        ''' Gives the relation of RelEl to this range. Example for range 4-6: 2 is Left, 3 is
        ''' AdjLeft, 4 to 6 are Crosses, 7 is AdjRight and 8 is Right. A range that overlaps or
        ''' contains this one is Crosses.
        ''' </summary>
        Public Function RelInt(ByVal RelEl As Object) As RelType
            If TypeOf RelEl Is nstrInterval Then
                With CType(RelEl, nstrInterval)
                    If .iMax < iMin - 1 Then
                        Return RelType.Left
                    ElseIf .iMax = iMin - 1 Then
                        Return RelType.AdjLeft
                    ElseIf .iMin = iMax + 1 Then
                        Return RelType.AdjRight
                    ElseIf .iMin > iMax + 1 Then
                        Return RelType.Right
                    Else
                        Return RelType.Crosses
                    End If
                End With
            Else
                Dim neI As Integer = CType(RelEl, Integer)
                If neI < iMin - 1 Then
                    Return RelType.Left
                ElseIf neI = iMin - 1 Then
                    Return RelType.AdjLeft
                ElseIf neI = iMax + 1 Then
                    Return RelType.AdjRight
                ElseIf neI > iMax + 1 Then
                    Return RelType.Right
                Else
                    Return RelType.Crosses
                End If
            End If
        End Function

    End Class

    Public Els As New List(Of Object)


    ''' <summary>
    ''' Inserts the number before the first entry it lies left of or just left of, and appends it
    ''' when there is no such entry. When the number is already covered, LIns becomes -99 and
    ''' nothing is inserted.
    ''' </summary>
    Public Sub Add(ByVal nstr As Integer)
        Dim LIns As Integer = -1
        For i = 0 To Els.Count - 1
            Select Case nstrInterval.Rel(nstr, Els(i))
                Case nstrInterval.RelType.Left, nstrInterval.RelType.AdjLeft
                    LIns = i : Exit For
                Case nstrInterval.RelType.Crosses
                    LIns = -99 : Exit For
            End Select
        Next
        If LIns < 0 Then
            If LIns = -1 Then
                Els.Add(nstr)
            End If
        Else
            Els.Insert(LIns, nstr)
        End If

        ' Merges touching neighbours, working from the end backwards. Example: [3, 5] plus 4
        ' becomes [3, 4, 5]; at i = 2 the 4 and 5 merge into 4-5, and at i = 1 the 3 meets 4-5 as
        ' AdjLeft, giving [3-5].
        For i = Els.Count - 1 To 1 Step -1
            Dim eR = nstrInterval.Rel(Els(i - 1), Els(i))
            If eR = nstrInterval.RelType.AdjLeft Then
                Dim I1, I2 As Integer
                If TypeOf Els(i - 1) Is nstrInterval Then
                    I1 = CType(Els(i - 1), nstrInterval).iMin
                Else
                    I1 = CType(Els(i - 1), Integer)
                End If
                If TypeOf Els(i) Is nstrInterval Then
                    I2 = CType(Els(i), nstrInterval).iMax
                Else
                    I2 = CType(Els(i), Integer)
                End If
                Els.RemoveAt(i)
                ' The merged range runs from the lower entry's start to the upper entry's end.
                Els(i - 1) = New nstrInterval(I1, I2)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Str puts a leading space before non-negative numbers, hence the Trim. Example: entries 3 and
    ''' 5-7 give 3, 5-7.
    ''' </summary>
    Public Shadows Function ToStr() As String
        Dim res As String = ""
        For i = 0 To Els.Count - 1
            Dim s As String
            If TypeOf Els(i) Is nstrInterval Then
                With CType(Els(i), nstrInterval)
                    s = Trim(Str(.iMin)) & "-" & Trim(Str(.iMax))
                End With
            Else
                s = Trim(Str(CType(Els(i), Integer)))
            End If
            If res <> "" Then res += ", "
            res += s
        Next

        Return res
    End Function

    ''' <summary>
    ''' Expands each range into all of its numbers, keeping the stored ascending order.
    ''' </summary>
    Public Function SimpleList() As List(Of Integer)
        Dim res As New List(Of Integer)
        For i = 0 To Els.Count - 1
            If TypeOf Els(i) Is nstrInterval Then
                With CType(Els(i), nstrInterval)
                    For j = .iMin To .iMax
                        res.Add(j)
                    Next
                End With
            Else
                res.Add(CType(Els(i), Integer))
            End If
        Next
        Return res
    End Function

    ''' <summary>
    ''' Lists every number separately, for example 3, 5, 6, 7 where ToStr gives 3, 5-7.
    ''' </summary>
    Public Function IdsToStr() As String
        Dim res As String = ""
        Dim sL = SimpleList()
        For i = 0 To sL.Count - 1
            If res <> "" Then res += ", "
            res += Trim(Str(sL(i)))
        Next
        Return res

    End Function

    Public Sub New()

    End Sub
End Class
