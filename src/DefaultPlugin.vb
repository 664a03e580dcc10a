' Acts as the host-facing entry point for three XML export classes through the ISAFPluginNET
' interface. PluginTypes describes each exporter to the host: its class name, the class it
' replaces, the type it supports and descriptions in three languages. CreatePlugin then builds one
' exporter by short name. The constructor loads the UI strings before either method can be called,
' and CreatePlugin sets the shared language before constructing, so the new exporter sees the
' caller's language.
Option Compare Text

Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFTypeLibNET

Public Class DefaultPlugin
    Implements ISAFPluginNET

    Public Sub New()
        Class_Initialize()
    End Sub
    Private Sub Class_Initialize()
        Call UIStrings.LoadSAFStrings()
    End Sub
    ''' <summary>
    ''' The language is written to a module-wide field and stays set for all later code, not just
    ''' this instance.
    ''' </summary>
    Private Function CreatePlugin(ByVal Name As String, Optional ByVal Language As SAFLanguageEnum = SAFLanguageEnum.safLitVernac) As ISAFImportExportNET Implements ISAFPluginNET.CreatePlugin
        UIStrings.gSAFLanguage = Language

        Dim result As ISAFImportExportNET = Nothing
        ' Option Compare Text makes these matches case-insensitive, so "m4export" selects
        ' M4Export. Any other name leaves result as Nothing, which is returned to the caller.
        Select Case Name

            Case "M3Export"
                result = New M3Export
            Case "M4Export"
                result = New M4Export
            Case "M5Export"
                result = New M5Export

        End Select
        Return result

    End Function

    ''' <summary>
    ''' A new set is built on every call. M3Export and M4Export both support "VDBank", while
    ''' M5Export supports "WPReport".
    ''' </summary>
    Private Function PluginTypes() As HashSet(Of IPluginTypeInfoNET) Implements ISAFPluginNET.PluginTypes
        Dim types As New HashSet(Of IPluginTypeInfoNET)
        Dim typeInfo As IPluginTypeInfoNET = New PluginTypeInfoNET()
        With typeInfo
            .ClassName = "SAFM3M4M5XMLExpNET.M3Export"
            .ClassToReplace = "SAFM3M4Xml.M3Export"
            .PluginType = SAFPluginTypeEnum.safPluginExport
            .SupportedSAFTypes = New HashSet(Of String)
            .SupportedSAFTypes.Add("VDBank")
            .Description = New Dictionary(Of SAFLanguageEnum, String)
            .Description.Add(SAFLanguageEnum.safLitVernac, "E-riigikassa export (XML)")
            .Description.Add(SAFLanguageEnum.safLitEnglish, "E-riigikassa eksport (XML)")
            .Description.Add(SAFLanguageEnum.safLitRussian, "E-riigikassa export (XML)")
        End With
        types.Add(typeInfo)
        ' A fresh instance is assigned here so that the entry already added to the set is not
        ' overwritten by the next With block.
        typeInfo = New PluginTypeInfoNET()
        With typeInfo
            .ClassName = "SAFM3M4M5XMLExpNET.M4Export"
            .ClassToReplace = "SAFM3M4Xml.M4Export"
            .PluginType = SAFPluginTypeEnum.safPluginExport
            .SupportedSAFTypes = New HashSet(Of String)
            .SupportedSAFTypes.Add("VDBank")
            .Description = New Dictionary(Of SAFLanguageEnum, String)
            .Description.Add(SAFLanguageEnum.safLitVernac, "E-riigikassa export välismakse (XML)")
            .Description.Add(SAFLanguageEnum.safLitEnglish, "E-riigikassa eksport välismakse (XML)")
            .Description.Add(SAFLanguageEnum.safLitRussian, "E-riigikassa export välismakse (XML)")
        End With
        types.Add(typeInfo)
        typeInfo = New PluginTypeInfoNET()
        With typeInfo
            .ClassName = "SAFM3M4M5XMLExpNET.M5Export"
            .ClassToReplace = "SAFM3M4Xml.M5Export"
            .PluginType = SAFPluginTypeEnum.safPluginExport
            .SupportedSAFTypes = New HashSet(Of String)
            .SupportedSAFTypes.Add("WPReport")
            .Description = New Dictionary(Of SAFLanguageEnum, String)
            .Description.Add(SAFLanguageEnum.safLitVernac, "E-riigikassa massmaksete export (XML)")
            .Description.Add(SAFLanguageEnum.safLitEnglish, "E-riigikassa massmaksete eksport (XML)")
            .Description.Add(SAFLanguageEnum.safLitRussian, "E-riigikassa massmaksete export (XML)")
        End With
        types.Add(typeInfo)

        Return types
    End Function

End Class
