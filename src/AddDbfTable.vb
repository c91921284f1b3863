' Keeps a collection of additional dbf tables, each paired with its own error list, table type and
' identifier, and passes batch operations on to each entry. Process hands each table its own
' Errors list and its own rigorous-type-check flag, so every entry needs a non-null TB before
' Process is called. NotRefErrors and CleanTB skip entries that have no table, and CleanTB closes
' any open table before dropping the reference.
Imports MapTools

Class AddDbfTables
    Public Els As List(Of AddDbfTable)
    Sub New()
        Els = New List(Of AddDbfTable)
    End Sub
    Sub Add(newEl As AddDbfTable)
        Els.Add(newEl)
    End Sub
    Sub Process(ByVal testLevel As myError.MyTestLevel)
        For i As Integer = 0 To Els.Count - 1
            Els(i).TB.Process(Els(i).Errors, testLevel, Els(i).TB.FlagRigorousTypeCheck)
        Next
    End Sub
    Friend Sub NotRefErrors(ByVal testLevel As myError.MyTestLevel)
        For Each el As AddDbfTable In Els
            el.NotRefErrors(testLevel)
        Next
    End Sub
    Sub CleanTB()
        For Each el As AddDbfTable In Els
            el.CleanTB()
        Next
    End Sub
End Class
Class AddDbfTable
    Public Id As Integer
    Public TabType As ModelDef.TbType
    Public TB As dbfTable
    Public Errors As MyErrors
    Sub New(_Id As Integer, _TabType As ModelDef.TbType, Optional _TB As dbfTable = Nothing)
        Id = _Id
        TabType = _TabType
        TB = _TB
    End Sub
    ''' <summary>
    ''' When no model definition is given, the entry gets Id 0 and the unique-ID table type.
    ''' </summary>
    Sub New(Optional ByVal ModelT_Def As ModelAddTable = Nothing, Optional _TB As dbfTable = Nothing)
        TB = _TB
        If ModelT_Def Is Nothing Then
            Id = 0
            TabType = ModelDef.TbType.AddTB_WithUniqueID
        Else
            Id = ModelT_Def.Id
            TabType = ModelT_Def.TabType
        End If
    End Sub
    Friend Sub NotRefErrors(ByVal testLevel As myError.MyTestLevel)
        If TB Is Nothing Then Return
        TB.NotRefErrors(Errors, testLevel)
    End Sub
    
    ''' <summary>
    ''' The table is closed only if it is open, then TB is cleared so later NotRefErrors calls
    ''' return early.
    ''' </summary>
    Friend Sub CleanTB()
        If TB Is Nothing Then Return
        If TB.IsOpened Then TB.Close()
        TB = Nothing
    End Sub
    
End Class
