' Stand-in for the host program's library Mellaria.SAF.SAFPluginNET: the contract between the host
' and a .NET plug-in.
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace SAFPluginNET

    Public Enum SAFPluginTypeEnum
        safPluginExport
    End Enum

    ''' <summary>The class that the host loads from a plug-in assembly.</summary>
    Public Interface ISAFPluginNET
        ''' <summary>Makes the plug-in class of the given name, or Nothing.</summary>
        Function CreatePlugin(Name As String, Optional Language As SAFLanguageEnum = SAFLanguageEnum.safLitVernac) As ISAFImportExportNET
        Function PluginTypes() As HashSet(Of IPluginTypeInfoNET)
    End Interface

    Public Interface ISAFImportExportNET
        WriteOnly Property Callback As ISAFCallback
        Property Properties As ISAFParams
        Function ExportData(SAFObject As ISAFObject, Selection As Object, FileName As String) As Object
        Function SetOptions(SAFObject As ISAFObject, Selection As Object) As Boolean
        Function ImportData(SAFConnect As ISAFConnect, FileName As String) As Object
        ReadOnly Property ImportFileMask As String
        ReadOnly Property IsNETPlugin As Boolean
        ReadOnly Property Mode As String
    End Interface

    ''' <summary>One entry of a plug-in's list of classes.</summary>
    Public Interface IPluginTypeInfoNET
        Property ClassName As String
        Property ClassToReplace As String
        Property PluginType As SAFPluginTypeEnum
        Property SupportedSAFTypes As HashSet(Of String)
        Property Description As Dictionary(Of SAFLanguageEnum, String)
    End Interface

    Public Class PluginTypeInfoNET
        Implements IPluginTypeInfoNET
        Public Property ClassName As String Implements IPluginTypeInfoNET.ClassName
        Public Property ClassToReplace As String Implements IPluginTypeInfoNET.ClassToReplace
        Public Property PluginType As SAFPluginTypeEnum Implements IPluginTypeInfoNET.PluginType
        Public Property SupportedSAFTypes As HashSet(Of String) Implements IPluginTypeInfoNET.SupportedSAFTypes
        Public Property Description As Dictionary(Of SAFLanguageEnum, String) Implements IPluginTypeInfoNET.Description
    End Class

End Namespace
