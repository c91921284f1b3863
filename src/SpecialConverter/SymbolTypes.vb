Namespace SpecialConverter
    ''' <summary>
    ''' Stored as Byte, so every value must stay below 256. Related kinds share a tens digit: 10 and
    ''' 11 are markers, 20 is a line, 30 and 31 are areas.
    ''' </summary>
    Public Enum SymbolType As Byte
        None = 1
        '1xx markers
        NonOrientedMarker = 10 'point has not a direction, geometric center is use for positioning
        OrientedMarker = 11 'point has a direction, two possible definitions:
        '1. first point of two-points arc (arc begins in the symbol reference point)
        '2. direction of x base axis of symbol
        '2xx lines, 3xx area filling
        Line = 20 'not closed polyline ( arc, circular arc,...)
        Area = 30 'closed polyline without outline: polygonal area filled with solid color, hatching or pattern
        AreaWithOutline = 31 'filled circle, rectangle,... : area is the first, outline (outer line) the second drawed part of the symbol 
    End Enum

    ''' <summary>
    ''' No member is 0, so a field left at its default holds a value outside the enum.
    ''' </summary>
    Public Enum LabelOrientation
        Horizontaly = 1
        Straight = 2
        Curved = 3
    End Enum

    Public Enum LabelValueType
        NoFormattedText = 0
        RestrictedFormattedText = 1
        FullFormattedText = 2
        LegendRefWithoutAttributes = 10
        LegendRefWithAttributesSubset = 11
        LegendRefWithAttributes = 12
    End Enum


    Public Enum LabelPosition
        RelUserPosition = 91
        AbsUserPosition = 92
        'automatically finded (on area or on line) internal or external labels (depentent on label height)
        AutoExternal = 40
        AutoMulti = 10

        TopLeft = 11
        TopCenter = 12
        TopRight = 13
        CenterLeft = 14
        CenterRight = 15
        BottomLeft = 16
        BottomCenter = 17
        BottomRight = 18
        Center = 19

        HorizontalOnLine = 21
        StraightOnLine = 122
        CurvedOnLine = 22
        OnLine = 27
        HorizontalLeft = 123
        StraightLeft = 124
        CurvedLeft = 23
        HorizontalRight = 125
        StraightRight = 126
        CurvedRight = 24
        HorizontalAbove = 127
        StraightAbove = 128
        CurvedAbove = 25
        HorizontalBelow = 129
        StraightBelow = 130
        CurvedBelow = 26

        Horizontal = 31
        Straight = 32
        CurvedOnPolygon = 131
        LeftOfPolygonHorisontal = 132
        RightOfPolygonHorisontal = 133
        TopOfPolygonHorisontal = 134
        BottomOfPolygonHorisontal = 135
    End Enum

    Public Enum LabelRelativePosition
        TopLeftPosition = 0
        TopCenterPosition = 1
        TopRightPosition = 2
        CenterLeftPosition = 3
        CenterRightPosition = 4
        BottomLeftPosition = 5
        BottomCenterPosition = 6
        BottomRightPosition = 7
        OnObjectPosition = 8
        LeftLinePosition = 9
        RightLinePosition = 10
        AboveLinePosition = 11
        BelowLinePosition = 12
        'automatically finded (on area or on line) internal or external labels (depentent on label height)
        AutoExternalPosition = 13
        AutoMultiPosition = 14
    End Enum

    Public Enum AreaPosition 'it can be defined onlu for polygon (area)
        ''' <summary>
        ''' Values are implicit, 0 to 8 in declaration order, so inserting or reordering members
        ''' changes the numbers.
        ''' </summary>
        UpperLeftCorner
        UpperRightCorner
        LowerLeftCorner
        LowerRightCorner
        UpperSideCenter
        LowerSideCenter
        LeftSideCenter
        RightSideCenter
        Center
    End Enum

    'component is a part of multivariant symbol as a compomsite point symbol
    Public Enum ComponentPosition
        ''' <summary>
        ''' These nine values equal TopLeft through Center in LabelPosition (11 to 19), so a numeric
        ''' cast between the two enums keeps their meaning.
        ''' </summary>
        TopLeft = 11
        TopCenter = 12
        TopRight = 13
        CenterLeft = 14
        CenterRight = 15
        BottomLeft = 16
        BottomCenter = 17
        BottomRight = 18
        Center = 19
    End Enum

    ''' <summary>
    ''' None, Line and Area use the same codes as in SymbolType (1, 20, 30).
    ''' </summary>
    Public Enum SymbolGeometricType
        None = 1
        Point = 10 '%SMBGT_PNT 
        Line = 20  '%SMBGT_LNE
        Area = 30  '%SMBGT_PLG
    End Enum

#Region "---Format---"
    ''' <summary>
    ''' Members take the implicit values 0, 1 and 2, so FullFormatting is 1 and RestrictedFormatting
    ''' is 2. LabelValueType has RestrictedFormattedText = 1 and FullFormattedText = 2, so a numeric
    ''' cast between the two enums swaps full and restricted formatting.
    ''' </summary>
    Public Enum splFormatType As Byte
        NoFormatted
        FullFormatting
        RestrictedFormatting
    End Enum
#End Region
End Namespace
