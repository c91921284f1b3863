''' <summary>
''' Parses a WKT coordinate-system string by recursive descent over one shared cursor. GeoWKT holds
''' the text, the cursor fIndx and the error position ErrIndx, and NamePar, NumberPar and PROJCS
''' each read their own part in their constructors. ReadKey peeks at the next key and leaves the
''' cursor where it is; a constructor commits the key by copying fIndxNew into fIndx. ReadDelimiter
''' consumes the comma or closing bracket between parts. After each part the caller checks ErrIndx
''' and returns at once if it is set.
''' </summary>
Class GeoWKT
    Public WKTString As String

    ''' <summary>
    ''' fIndx is the committed cursor, and fIndxNew is the lookahead position that ReadKey computes,
    ''' just past the bracket it found.
    ''' </summary>
    Public fIndx As Integer, fIndxNew As Integer


    ''' <summary>
    ''' -1 means no error, and any value of 0 or more is the string position where parsing failed.
    ''' </summary>
    Public ErrIndx As Integer

    Public ResPar As KeyPar

    Public Enum PRJType
        Projected
        NotProjected
        ErrorType
    End Enum


    Public ReadOnly Property wktType As PRJType
        Get
            If ResPar Is Nothing Then Return PRJType.ErrorType
            If TypeOf (ResPar) Is GEOGCS Then Return PRJType.NotProjected
            If TypeOf (ResPar) Is PROJCS Then Return PRJType.Projected
            Return PRJType.ErrorType
        End Get
    End Property

    Public ReadOnly Property wktWithErrors As Boolean
        Get
            Return ErrIndx >= 0
        End Get
    End Property

    ''' <summary>
    ''' Example: for text PROJCS["x" with fIndx 0, the bracket is found at 6, so this returns PROJCS
    ''' and sets fIndxNew to 7 while fIndx stays 0. When there is no bracket, or the bracket is the
    ''' last character, it returns an empty string without marking an error. A cursor at or past the
    ''' end does mark an error.
    ''' </summary>
    Public Function ReadKey() As String
        If fIndx >= WKTString.Length Then
            ErrIndx = fIndx
            Return ""
        End If
        Dim Ind = WKTString.IndexOf("[", fIndx)
        If Ind < 0 OrElse Ind = WKTString.Length - 1 Then
            fIndxNew = fIndx
            Return ""
        End If
        fIndxNew = Ind + 1
        Return Trim(WKTString.Substring(fIndx, Ind - fIndx))
    End Function

    ''' <summary>
    ''' Skips spaces, then expects a comma or a closing bracket, and returns True only for the
    ''' bracket, meaning the enclosing element has ended. maybeComma allows and consumes a comma,
    ''' and maybeEndKey allows and consumes a bracket. Anything else marks an error at the cursor,
    ''' though a bracket that is not allowed still returns True.
    ''' </summary>
    Public Function ReadDelimiter(Optional maybeEndKey As Boolean = False, Optional maybeComma As Boolean = True) As Boolean
        If fIndx >= WKTString.Length Then
            ErrIndx = fIndx
            Return False
        End If
        For i = fIndx To WKTString.Length - 1
            If WKTString.Substring(i, 1) <> " " Then
                fIndx = i : Exit For
            End If
        Next
        If fIndx >= WKTString.Length Then
            ErrIndx = fIndx
            Return False
        End If
        Dim res As Boolean
        Dim Cur = WKTString.Substring(fIndx, 1)

        Select Case Cur
            Case ","
                If maybeComma Then
                    If fIndx = WKTString.Length - 1 Then
                        ErrIndx = fIndx
                    Else
                        fIndx += 1
                    End If
                Else
                    ErrIndx = fIndx
                End If
                res = False
            Case "]"
                If maybeEndKey Then
                    fIndx += 1
                Else
                    ErrIndx = fIndx
                End If
                res = True
            Case Else
                ErrIndx = fIndx
                res = False
        End Select
        ' After a good delimiter the cursor moves to the next non-space character. After a comma,
        ' a lone last character cannot be the next part, so that case is marked as an error.
        If ErrIndx < 0 Then
            For i = fIndx To WKTString.Length - 1
                If WKTString.Substring(i, 1) <> " " Then
                    fIndx = i : Exit For
                End If
            Next
            If Not res AndAlso fIndx = WKTString.Length - 1 Then
                ErrIndx = fIndx
            End If

        End If
        Return res

    End Function


    ''' <summary>
    ''' Parsing happens in the constructor, and only GEOGCS or PROJCS may begin the string. ReadKey
    ''' left fIndx at 0, so the element constructor starts at the key itself.
    ''' </summary>
    Public Sub New(_WKTString As String)
        WKTString = _WKTString
        fIndx = 0
        ErrIndx = -1
        ResPar = Nothing

        Dim kl = ReadKey()

        If kl = "GEOGCS" Then
            ResPar = New GEOGCS(Me)
        ElseIf kl = "PROJCS" Then
            ResPar = New PROJCS(Me)
        Else
            ErrIndx = fIndx
        End If
        If ErrIndx >= 0 Then Exit Sub

    End Sub

End Class


MustInherit Class WKT_Par
End Class

Class NamePar
    Inherits WKT_Par

    Public Name As String

    ''' <summary>
    ''' Reads a double-quoted name: at least two characters must remain, the cursor must be on a
    ''' quote, and a closing quote must follow. Example: "WGS 84", gives Name WGS 84 and leaves the
    ''' cursor on the comma.
    ''' </summary>
    Public Sub New(ctrl As GeoWKT)
        Name = ""
        If ctrl.fIndx > ctrl.WKTString.Length - 2 Then
            ctrl.ErrIndx = ctrl.fIndx
            Exit Sub
        End If
        If ctrl.WKTString.Substring(ctrl.fIndx, 1) <> """" Then
            ctrl.ErrIndx = ctrl.fIndx
            Exit Sub
        End If
        Dim Ind = ctrl.WKTString.IndexOf("""", ctrl.fIndx + 1)
        If Ind < 0 Then
            ctrl.ErrIndx = ctrl.fIndx
            Exit Sub
        End If
        Name = ctrl.WKTString.Substring(ctrl.fIndx + 1, Ind - ctrl.fIndx - 1)
        ctrl.fIndx = Ind + 1

    End Sub

End Class

Class NumberPar
    Inherits WKT_Par

    Public strValue As String

    ''' <summary>
    ''' The value runs up to the nearer of the next closing bracket or comma and is then trimmed.
    ''' The cursor stops on that delimiter so ReadDelimiter can consume it. Example: 6378137 ,298]
    ''' gives 6378137 and leaves the cursor on the comma.
    ''' </summary>
    Public Sub New(ctrl As GeoWKT)
        strValue = ""
        If ctrl.fIndx = ctrl.WKTString.Length Then
            ctrl.ErrIndx = ctrl.fIndx
            Exit Sub
        End If
        Dim IndFin As Integer

        Dim IndFin1 = ctrl.WKTString.IndexOf("]", ctrl.fIndx)
        Dim IndFin2 = ctrl.WKTString.IndexOf(",", ctrl.fIndx)
        If IndFin1 < 0 AndAlso IndFin2 < 0 Then
            ctrl.ErrIndx = ctrl.fIndx
            Exit Sub
        ElseIf IndFin1 < 0 Then
            IndFin = IndFin2
        ElseIf IndFin2 < 0 Then
            IndFin = IndFin1
        Else
            IndFin = Math.Min(IndFin1, IndFin2)
        End If
        strValue = Trim(ctrl.WKTString.Substring(ctrl.fIndx, IndFin - ctrl.fIndx))
        ctrl.fIndx = IndFin

    End Sub

End Class

Class KeyPar
    Inherits WKT_Par

End Class


Class PROJCS
    Inherits KeyPar

    Public Name As NamePar
    Public Geographic_cs As GEOGCS
    Public Projection As PROJECTION
    Public Parameters As List(Of PARAMETER)
    Public Linear_unit As UNIT
    Public Twin_axes1 As AXIS
    Public Twin_axes2 As AXIS
    Public Authority As AUTHORITY


    ''' <summary>
    ''' Reads the parts in a fixed order: name, GEOGCS, PROJECTION, any number of PARAMETER
    ''' elements, UNIT, then optionally two AXIS elements and AUTHORITY, and finally the closing
    ''' bracket.
    ''' </summary>
    Public Sub New(ctrl As GeoWKT)

        If ctrl.ReadKey() <> "PROJCS" Then
            ctrl.ErrIndx = ctrl.fIndx
            Exit Sub
        End If
        ctrl.fIndx = ctrl.fIndxNew

        Name = New NamePar(ctrl)
        If ctrl.ErrIndx >= 0 Then Exit Sub

        ctrl.ReadDelimiter()
        If ctrl.ErrIndx >= 0 Then Exit Sub

        Geographic_cs = New GEOGCS(ctrl)
        If ctrl.ErrIndx >= 0 Then Exit Sub

        ctrl.ReadDelimiter()
        If ctrl.ErrIndx >= 0 Then Exit Sub

        Projection = New PROJECTION(ctrl)
        If ctrl.ErrIndx >= 0 Then Exit Sub

        ctrl.ReadDelimiter()
        If ctrl.ErrIndx >= 0 Then Exit Sub

        Parameters = New List(Of PARAMETER)

        ' The loop peeks at each key, and the first key that is not PARAMETER ends it. UNIT is
        ' then read from that same cursor position, because ReadKey never advanced it.
        Dim kl = ctrl.ReadKey()

        While kl = "PARAMETER"
            Dim s As New PARAMETER(ctrl)
            If ctrl.ErrIndx >= 0 Then Exit Sub
            Parameters.Add(s)
            ctrl.ReadDelimiter()
            If ctrl.ErrIndx >= 0 Then Exit Sub
            kl = ctrl.ReadKey()
        End While

        Linear_unit = New UNIT(ctrl)
        If ctrl.ErrIndx >= 0 Then Exit Sub

        ' True here means the bracket closing PROJCS has already been consumed, so nothing
        ' optional follows.
        Dim eo = ctrl.ReadDelimiter(True)
        If ctrl.ErrIndx >= 0 Then Exit Sub

        If Not eo Then

            If ctrl.ReadKey() = "AXIS" Then
                Twin_axes1 = New AXIS(ctrl)
                If ctrl.ErrIndx >= 0 Then Exit Sub

                ctrl.ReadDelimiter()
                If ctrl.ErrIndx >= 0 Then Exit Sub

                Twin_axes2 = New AXIS(ctrl)
                If ctrl.ErrIndx >= 0 Then Exit Sub

                eo = ctrl.ReadDelimiter(True)
                If ctrl.ErrIndx >= 0 Then Exit Sub

                If Not eo Then
                    Authority = New AUTHORITY(ctrl)
                    If ctrl.ErrIndx >= 0 Then Exit Sub
                End If
            ElseIf ctrl.ReadKey() = "AUTHORITY" Then
                Authority = New AUTHORITY(ctrl)
                If ctrl.ErrIndx >= 0 Then Exit Sub
            Else
                ctrl.ErrIndx = ctrl.fIndx
                Exit Sub
            End If
        End If

        ' When the last delimiter read was a comma, the closing bracket is still due and another
        ' comma is not allowed.
        If Not eo Then
            ctrl.ReadDelimiter(True, False)
        End If

    End Sub

End Class
