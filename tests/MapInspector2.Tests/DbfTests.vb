Imports NetTopologySuite.IO.Esri.Dbf.Fields

''' <summary>
''' Opens tables written by WriteDbf through the program's dBF class and checks what ReadAttr and
''' ReadFieldValue give back for each DBF field type, and for text stored in code page 866 when the
''' second constructor argument is True.
''' </summary>
Public Class DbfTests
    <Fact>
    Sub ReadsEveryFieldTypeOfAnAnsiTable()
        Dim FileName As String = Path.Combine(NewFolder(), "t.dbf")
        WriteDbf(FileName, {New DbfCharacterField("NAME", 30), New DbfNumericInt32Field("NUM"), New DbfNumericDoubleField("VAL", 12, 3),
                            New DbfLogicalField("FLAG", 1), New DbfDateField("DAT", 8)},
                 {New Object() {"Разлом", 42, 2.5, True, New Date(2020, 3, 15)}})
        Dim Table As New dBF(FileName, False, True)
        Assert.True(Table.Open())
        Assert.Equal(1, Table.kRows)
        ' The field is looked up as "name" although it was written as NAME, so FindAttr must
        ' ignore case.
        Assert.Equal("Разлом", Table.ReadAttr(Table.FindAttr("name"), 0))
        Assert.Equal(42, Table.ReadAttr(Table.FindAttr("NUM"), 0))
        Assert.Equal(2.5, Table.ReadAttr(Table.FindAttr("VAL"), 0))
        Assert.Equal(True, Table.ReadAttr(Table.FindAttr("FLAG"), 0))
        Assert.Equal(New Date(2020, 3, 15), Table.ReadAttr(Table.FindAttr("DAT"), 0))
        ' VAL holds 2.5, so asking for it as an integer attribute gives ErrorValue rather than a
        ' rounded number.
        Dim Num As RowField = Table.ReadFieldValue(Table.FindAttr("VAL"), 0, ModelAttrDef.ModelFieldType.AttrInt, False)
        Assert.Equal(RowField.FieldStatus.ErrorValue, Num.Status)
        Dim Text As RowField = Table.ReadFieldValue(Table.FindAttr("NAME"), 0, ModelAttrDef.ModelFieldType.AttrText, False)
        Assert.Equal("Разлом", Text.TagValue)
        Table.Close()
    End Sub

    <Fact>
    Sub DosFlagReadsTextStoredInCodePage866()
        Dim FileName As String = Path.Combine(NewFolder(), "t.dbf")
        WriteDbf(FileName, {New DbfCharacterField("NAME", 30)}, {New Object() {"Разлом"}}, Text.Encoding.GetEncoding(866))
        Dim Table As New dBF(FileName, True, True)
        Assert.True(Table.Open())
        Assert.Equal("Разлом", Table.ReadFieldValue(0, 0, ModelAttrDef.ModelFieldType.AttrText, False).TagValue)
        ' Only ReadFieldValue turns the 866 bytes back into the right letters; ReadAttr gives
        ' other characters for the same field.
        Assert.NotEqual("Разлом", Table.ReadAttr(0, 0))
        Table.Close()
    End Sub
End Class
