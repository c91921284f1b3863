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
        Assert.True(File.Exists(Path.Combine(Root, "Res", "Результаты верификации ЦМ N37", "Протокол верификации ЦМ N37.doc")))
    End Sub
End Class
