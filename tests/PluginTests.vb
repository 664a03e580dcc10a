Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFM3M4M5XMLExpNET

Public Class PluginTests

    <Fact>
    Public Sub HostListsTheThreeExporters()
        Dim plugin As ISAFPluginNET = New DefaultPlugin()
        Dim types = plugin.PluginTypes().ToList()

        ' Exporters are listed in M3, M4, M5 order, each naming the class it replaces, and M5
        ' alone works on WPReport.
        Assert.Equal({"SAFM3M4M5XMLExpNET.M3Export", "SAFM3M4M5XMLExpNET.M4Export", "SAFM3M4M5XMLExpNET.M5Export"}, types.Select(Function(t) t.ClassName))
        Assert.Equal({"SAFM3M4Xml.M3Export", "SAFM3M4Xml.M4Export", "SAFM3M4Xml.M5Export"}, types.Select(Function(t) t.ClassToReplace))
        Assert.Equal({"VDBank", "VDBank", "WPReport"}, types.Select(Function(t) t.SupportedSAFTypes.Single()))
        Assert.All(types, Sub(t)
                              Assert.Equal(SAFPluginTypeEnum.safPluginExport, t.PluginType)
                              Assert.Equal(3, t.Description.Count)
                          End Sub)
        Assert.Equal("E-riigikassa massmaksete export (XML)", types(2).Description(SAFLanguageEnum.safLitVernac))
    End Sub

    <Fact>
    Public Sub HostCreatesAnExporterByNameInALanguage()
        Dim plugin As ISAFPluginNET = New DefaultPlugin()

        ' Names are matched without regard to case, and English gives the English file mask.
        Dim exporter = plugin.CreatePlugin("m4export", SAFLanguageEnum.safLitEnglish)
        Assert.IsType(Of M4Export)(exporter)
        Assert.Equal("E-Riigikassa file (*.xml)|*.xml", SAFServFunctions.ParamsValue(exporter.Properties, "FileMask"))

        ' Without a language argument the exporter is still created, M5 gets a different mask, and
        ' an unknown name returns Nothing.
        Assert.IsType(Of M3Export)(plugin.CreatePlugin("M3Export"))
        Assert.Equal("E-Riigikassa andmevahetusfail (*.xml)|*.xml", SAFServFunctions.ParamsValue(plugin.CreatePlugin("M5EXPORT").Properties, "FileMask"))
        Assert.Null(plugin.CreatePlugin("M6Export"))
    End Sub

End Class
