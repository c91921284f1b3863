''' <summary>
''' Runs a whole check on a model whose rules add a mandatory component Tect that WriteModel never
''' creates on disk. It expects one MissingComponent error, a fully processed status and an RTF
''' report that names Tect and counts one error.
''' </summary>
Public Class CheckTests
    <Fact>
    Sub CheckReportsMissingComponentAndWritesReport()
        Dim Root As String = NewFolder()
        Dim Missing = <component><scale>0</scale><mandatoryFlag>true</mandatoryFlag><topoFlag>false</topoFlag><baseName>Tect</baseName>
                          <legendType>LegendWithoutAddFields</legendType></component>
        Dim ModelPath As String = WriteModel(Root, {ThemeXml(1, "Geo", "Area"), ThemeXml(2, "Faults", "Line")}, {Missing})
        WriteShapes(PackPath(ModelPath), "Geo", 1, "POLYGON((0 0, 100 0, 100 100, 0 100, 0 0))")
        WriteShapes(PackPath(ModelPath), "Faults", 2, "LINESTRING(0 0, 100 100)")

        Dim Par = RunCheck(Root, ModelPath)

        Assert.Equal({"MissingComponent Tect"}, AllErrors(Par))
        Assert.Equal(1, Par.TestModels(0).kErrors)
        Assert.Equal(TestModelStatus.TstStatus.FullyProcessed, Par.TestModels(0).TestStatus)
        Dim Report As String = File.ReadAllText(Path.Combine(Root, "Res", "Результаты верификации ЦМ N37", "Протокол верификации ЦМ N37.doc"))
        Report = Text.RegularExpressions.Regex.Replace(Report, "\\u(-?\d+)\?", Function(m) ChrW(CInt(m.Groups(1).Value)))
        Assert.StartsWith("{\rtf1", Report)
        Assert.Contains("СОСТАВ ЦИФРОВОЙ МОДЕЛИ", Report)
        Assert.Matches("Общее число обнаруженных ошибок:}{[^}]* 1}", Report)
        Assert.Contains("Tect", Report)
    End Sub
End Class
