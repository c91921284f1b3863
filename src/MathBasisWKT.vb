'Simple construction
Class PARAMETER
    Inherits KeyPar
    Public Name As NamePar

    '  PARAMETER["name",value] 
    Public Value As NumberPar

    ''' <summary>
    ''' Parses PARAMETER["name",value] from ctrl at ctrl.fIndx; on any failure it leaves
    ''' ctrl.ErrIndx at a non-negative text position and returns with the remaining fields left as
    ''' Nothing.
    ''' </summary>
    Sub New(ctrl As GeoWKT)
        ' ReadKey is only compared here and does not move the position; the keyword is consumed
        ' only when fIndx is set to fIndxNew, so a mismatch reports the error at the keyword's own
        ' start.
        If ctrl.ReadKey <> "PARAMETER" Then
            ctrl.ErrIndx = ctrl.fIndx
            Exit Sub
        End If
        ctrl.fIndx = ctrl.fIndxNew
        Name = New NamePar(ctrl)
        ' A non-negative ErrIndx is the shared failure signal set by any nested reader, so each
        ' step is checked straight after it and parsing stops at the first error.
        If ctrl.ErrIndx >= 0 Then Exit Sub
        ' A delimiter call with (False, True) is used between two required items, and a call with
        ' (True, False) ends the element.
        ctrl.ReadDelimiter(False, True)
        If ctrl.ErrIndx >= 0 Then Exit Sub
        Value = New NumberPar(ctrl)
        If ctrl.ErrIndx >= 0 Then Exit Sub
        ctrl.ReadDelimiter(True, False)
    End Sub
End Class

Class PROJECTION
    Inherits KeyPar
    Public Name As NamePar
    'PROJECTION["name"] 
    Public authority As AUTHORITY

    Sub New(ctrl As GeoWKT)
        If ctrl.ReadKey <> "PROJECTION" Then
            ctrl.ErrIndx = ctrl.fIndx
            Exit Sub
        End If
        ctrl.fIndx = ctrl.fIndxNew
        Name = New NamePar(ctrl)
        If ctrl.ErrIndx >= 0 Then Exit Sub
        ' A closing result of True means the optional AUTHORITY is absent and the closing
        ' delimiter has been read; False means an AUTHORITY must follow, after which the element
        ' still has to be closed.
        Dim closed As Boolean = ctrl.ReadDelimiter(True, True)
        If ctrl.ErrIndx >= 0 Then Exit Sub
        If Not closed Then
            authority = New AUTHORITY(ctrl)
            If ctrl.ErrIndx >= 0 Then Exit Sub
            ctrl.ReadDelimiter(True, False)
        End If
    End Sub
End Class

Class AXIS
    Inherits KeyPar
    Public Name As NamePar
    '  AXIS["name",NORTH|SOUTH|EAST|WEST|UP|DOWN|OTHER]
    Public Spec As String

    Sub New(ctrl As GeoWKT)
        If ctrl.ReadKey <> "AXIS" Then
            ctrl.ErrIndx = ctrl.fIndx
            Exit Sub
        End If
        ctrl.fIndx = ctrl.fIndxNew
        Name = New NamePar(ctrl)
        If ctrl.ErrIndx >= 0 Then Exit Sub
        ctrl.ReadDelimiter(False, True)
        If ctrl.ErrIndx >= 0 Then Exit Sub
        ' The direction word is not quoted, so it is taken as the raw text up to the next "]"; for
        ' example, with AXIS["Lat",NORTH] Spec becomes "NORTH".
        Dim pos As Integer = ctrl.WKTString.IndexOf("]", ctrl.fIndx)
        If pos < 0 Then
            ctrl.ErrIndx = ctrl.fIndx : Exit Sub
        End If
        Spec = ctrl.WKTString.Substring(ctrl.fIndx, pos - ctrl.fIndx)
        ' The match is exact and case-sensitive, so "North" or " NORTH" with a leading space is
        ' rejected.
        Select Case Spec
            Case "NORTH", "SOUTH", "EAST", "WEST", "UP", "DOWN", "OTHER"
                ' This moves past the "]" directly, because no closing delimiter call follows for
                ' AXIS.
                ctrl.fIndx = pos + 1
            Case Else
                ' The error points at the start of the direction word, and fIndx is left there.
                ctrl.ErrIndx = ctrl.fIndx
        End Select
    End Sub
End Class

Class AUTHORITY
    Inherits KeyPar
    '  AUTHORITY["name","code"]
    Public Name As NamePar
    Public Code As NamePar

    Sub New(ctrl As GeoWKT)
        If ctrl.ReadKey <> "AUTHORITY" Then
            ctrl.ErrIndx = ctrl.fIndx
            Exit Sub
        End If
        ctrl.fIndx = ctrl.fIndxNew
        Name = New NamePar(ctrl)
        If ctrl.ErrIndx >= 0 Then Exit Sub
        ctrl.ReadDelimiter(False, True)
        If ctrl.ErrIndx >= 0 Then Exit Sub
        Code = New NamePar(ctrl)
        If ctrl.ErrIndx >= 0 Then Exit Sub
        ctrl.ReadDelimiter(True, False)
    End Sub
End Class

' Compound definitions =================================

Class DATUM
    Inherits KeyPar
    Public Name As NamePar
    Public Spheroid As SPHEROID
    Public To_wgs84 As TOWGS84
    Public Authority As AUTHORITY

    ' DATUM[
    '  "name", 
    ' 	str_spheroid
    '  {, str_to_wgs84} 
    ' {, str_aut}] 
    Sub New(ctrl As GeoWKT)
        ' The element order is fixed: name, SPHEROID, then an optional TOWGS84, then an optional
        ' AUTHORITY, and AUTHORITY may not come before TOWGS84.
        If ctrl.ReadKey <> "DATUM" Then
            ctrl.ErrIndx = ctrl.fIndx
            Exit Sub
        End If
        ctrl.fIndx = ctrl.fIndxNew
        Name = New NamePar(ctrl)
        If ctrl.ErrIndx >= 0 Then Exit Sub
        ctrl.ReadDelimiter(False, True)
        If ctrl.ErrIndx >= 0 Then Exit Sub
        Spheroid = New SPHEROID(ctrl)
        If ctrl.ErrIndx >= 0 Then Exit Sub
        Dim closed As Boolean = ctrl.ReadDelimiter(True, True)
        If ctrl.ErrIndx >= 0 Then Exit Sub
        If Not closed Then
            ' After a comma, the next keyword decides which optional element follows; the keyword
            ' is only checked here, and each constructor reads it again itself.
            If ctrl.ReadKey = "TOWGS84" Then
                To_wgs84 = New TOWGS84(ctrl)
                If ctrl.ErrIndx >= 0 Then Exit Sub
                closed = ctrl.ReadDelimiter(True, True)
                If ctrl.ErrIndx >= 0 Then Exit Sub
                If Not closed Then
                    ' No delimiter is read after this AUTHORITY; since closed is still False, the
                    ' shared call below closes the DATUM.
                    Authority = New AUTHORITY(ctrl)
                    If ctrl.ErrIndx >= 0 Then Exit Sub
                End If
            ElseIf ctrl.ReadKey = "AUTHORITY" Then
                Authority = New AUTHORITY(ctrl)
                If ctrl.ErrIndx >= 0 Then Exit Sub
            Else
                ' Any other keyword after the spheroid is an error at the current position.
                ctrl.ErrIndx = ctrl.fIndx
                Exit Sub
            End If
        End If
        ' The closing delimiter has already been read only when closed is True; every path that
        ' parsed an optional element reaches here with closed False.
        If Not closed Then
            ctrl.ReadDelimiter(True, False)
        End If
    End Sub
End Class

Class SPHEROID
    Inherits KeyPar
    Public Name As NamePar
    Public Semi_major_axis As NumberPar
    Public Inverse_flattening As NumberPar 'Inverse flattening = 1/(1- (1-flattening)^0.5)
    ' SPHEROID[<name>,<semi-major axis in meters>,<inverse flattening>]
    Public Authority As AUTHORITY

    Sub New(ctrl As GeoWKT)
        If ctrl.ReadKey <> "SPHEROID" Then
            ctrl.ErrIndx = ctrl.fIndx
            Exit Sub
        End If
        ctrl.fIndx = ctrl.fIndxNew
        Name = New NamePar(ctrl)
        If ctrl.ErrIndx >= 0 Then Exit Sub
        ctrl.ReadDelimiter(False, True)
        If ctrl.ErrIndx >= 0 Then Exit Sub
        ' Both numbers are required, semi-major axis first and inverse flattening second,
        ' separated by one delimiter.
        Semi_major_axis = New NumberPar(ctrl)
        If ctrl.ErrIndx >= 0 Then Exit Sub
        ctrl.ReadDelimiter(False, True)
        If ctrl.ErrIndx >= 0 Then Exit Sub
        Inverse_flattening = New NumberPar(ctrl)
        If ctrl.ErrIndx >= 0 Then Exit Sub
        Dim closed As Boolean = ctrl.ReadDelimiter(True, True)
        If ctrl.ErrIndx >= 0 Then Exit Sub
        If Not closed Then
            Authority = New AUTHORITY(ctrl)
            If ctrl.ErrIndx >= 0 Then Exit Sub
            ctrl.ReadDelimiter(True, False)
        End If
    End Sub
End Class

Class PRIMEM
    Inherits KeyPar
    ' PRIMEM["name",longitude] 
    Public Name As NamePar
    ' PRIMEM[<name>,<angle>{,<AUTHORITY>}]
    Public Longitude As NumberPar
    Public Authority As AUTHORITY

    Sub New(ctrl As GeoWKT)
        If ctrl.ReadKey <> "PRIMEM" Then
            ctrl.ErrIndx = ctrl.fIndx
            Exit Sub
        End If
        ctrl.fIndx = ctrl.fIndxNew
        Name = New NamePar(ctrl)
        If ctrl.ErrIndx >= 0 Then Exit Sub
        ctrl.ReadDelimiter(False, True)
        If ctrl.ErrIndx >= 0 Then Exit Sub
        Longitude = New NumberPar(ctrl)
        If ctrl.ErrIndx >= 0 Then Exit Sub
        ' As in UNIT and SPHEROID, a trailing AUTHORITY is optional and is detected from the
        ' delimiter result.
        Dim closed As Boolean = ctrl.ReadDelimiter(True, True)
        If ctrl.ErrIndx >= 0 Then Exit Sub
        If Not closed Then
            Authority = New AUTHORITY(ctrl)
            If ctrl.ErrIndx >= 0 Then Exit Sub
            ctrl.ReadDelimiter(True, False)
        End If
    End Sub
End Class

Class UNIT
    Inherits KeyPar
    ' UNIT["name",conversionfactor]
    Public Name As NamePar
    ' UNIT[<name>,<conversion factor>{,<AUTHORITY>}]
    Public ConversionFactor As NumberPar
    Public Authority As AUTHORITY

    Sub New(ctrl As GeoWKT)
        If ctrl.ReadKey <> "UNIT" Then
            ctrl.ErrIndx = ctrl.fIndx
            Exit Sub
        End If
        ctrl.fIndx = ctrl.fIndxNew
        Name = New NamePar(ctrl)
        If ctrl.ErrIndx >= 0 Then Exit Sub
        ctrl.ReadDelimiter(False, True)
        If ctrl.ErrIndx >= 0 Then Exit Sub
        ConversionFactor = New NumberPar(ctrl)
        If ctrl.ErrIndx >= 0 Then Exit Sub
        Dim closed As Boolean = ctrl.ReadDelimiter(True, True)
        If ctrl.ErrIndx >= 0 Then Exit Sub
        If Not closed Then
            Authority = New AUTHORITY(ctrl)
            If ctrl.ErrIndx >= 0 Then Exit Sub
            ctrl.ReadDelimiter(True, False)
        End If
    End Sub
End Class

Class GEOGCS
    Inherits KeyPar
    Public Name As NamePar
    Public Datum As DATUM
    Public Prime_meridian As PRIMEM
    Public Angular_unit As UNIT
    Public Twin_axes1 As AXIS
    Public Twin_axes2 As AXIS
    Public Authority As AUTHORITY

    ' GEOGCS[<name>,
    ' <datum>,
    ' <prime meridian>,
    ' <angular unit>
    ' {,<twin axes>}
    ' {,<AUTHORITY>}
    ' ] 
    Sub New(ctrl As GeoWKT)
        ' The name, DATUM, PRIMEM and UNIT are required in this order, and each is followed by a
        ' delimiter check; after the UNIT the element either closes or continues with optional
        ' parts.
        If ctrl.ReadKey <> "GEOGCS" Then
            ctrl.ErrIndx = ctrl.fIndx
            Exit Sub
        End If
        ctrl.fIndx = ctrl.fIndxNew
        Name = New NamePar(ctrl)
        If ctrl.ErrIndx >= 0 Then Exit Sub
        ctrl.ReadDelimiter(False, True)
        If ctrl.ErrIndx >= 0 Then Exit Sub
        Datum = New DATUM(ctrl)
        If ctrl.ErrIndx >= 0 Then Exit Sub
        ctrl.ReadDelimiter(False, True)
        If ctrl.ErrIndx >= 0 Then Exit Sub
        Prime_meridian = New PRIMEM(ctrl)
        If ctrl.ErrIndx >= 0 Then Exit Sub
        ctrl.ReadDelimiter(False, True)
        If ctrl.ErrIndx >= 0 Then Exit Sub
        Angular_unit = New UNIT(ctrl)
        If ctrl.ErrIndx >= 0 Then Exit Sub
        Dim closed As Boolean = ctrl.ReadDelimiter(True, True)
        If ctrl.ErrIndx >= 0 Then Exit Sub
        If Not closed Then
            ' AXIS elements only come as a pair: once the first is read, a delimiter and a second
            ' AXIS are required, and only then may an AUTHORITY follow.
            If ctrl.ReadKey = "AXIS" Then
                Twin_axes1 = New AXIS(ctrl)
                If ctrl.ErrIndx >= 0 Then Exit Sub
                ctrl.ReadDelimiter(False, True)
                If ctrl.ErrIndx >= 0 Then Exit Sub
                Twin_axes2 = New AXIS(ctrl)
                If ctrl.ErrIndx >= 0 Then Exit Sub
                closed = ctrl.ReadDelimiter(True, True)
                If ctrl.ErrIndx >= 0 Then Exit Sub
                If Not closed Then
                    Authority = New AUTHORITY(ctrl)
                    If ctrl.ErrIndx >= 0 Then Exit Sub
                End If
            ElseIf ctrl.ReadKey = "AUTHORITY" Then
                Authority = New AUTHORITY(ctrl)
                If ctrl.ErrIndx >= 0 Then Exit Sub
            Else
                ' After the angular unit, only AXIS or AUTHORITY may follow; anything else fails
                ' at the current position.
                ctrl.ErrIndx = ctrl.fIndx : Exit Sub
            End If
        End If
        ' As in DATUM, the element is closed here only when no earlier delimiter call already
        ' ended it.
        If Not closed Then ctrl.ReadDelimiter(True, False)
    End Sub
End Class

Class TOWGS84
    Inherits KeyPar
    ''' <summary>
    ''' Declared with an upper bound of 6, so the array holds exactly seven values, indexed 0 to 6.
    ''' </summary>
    Public par7(6) As NumberPar

    Sub New(ctrl As GeoWKT)
        If ctrl.ReadKey <> "TOWGS84" Then
            ctrl.ErrIndx = ctrl.fIndx
            Exit Sub
        End If
        ctrl.fIndx = ctrl.fIndxNew
        ' A delimiter is read only before each value after the first; for example, seven values
        ' need six delimiters.
        For ix As Integer = 0 To 6
            If ix > 0 Then
                ctrl.ReadDelimiter(False, True)
                If ctrl.ErrIndx >= 0 Then Exit Sub
            End If
            par7(ix) = New NumberPar(ctrl)
            If ctrl.ErrIndx >= 0 Then Exit Sub
        Next
        ' The element must close after the seventh value; if an eighth value or fewer than seven
        ' values are given, the parse fails at the delimiter or number step.
        ctrl.ReadDelimiter(True, False)
    End Sub
End Class
